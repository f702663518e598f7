' Builds the text of a function call from an expression, a target data type and a format. Each
' goes into the argument slot named by its Position field (1 to 3; any other value omits it), and
' slots 2 and 3 are preceded by Delimiter1 and Delimiter2. An empty Name returns the trimmed
' expression alone.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

<ProgId("clsConvertFunction_NET.clsConvertFunction")> Public Class clsConvertFunction
	Public Name As String
	Public PositionForExp As Short
	Public PositionForDataType As Short
	Public PositionForFormat As Short
	Public Delimiter1 As String
	Public Delimiter2 As String
	Public DefDataType As String
	Public DefFormat As String
	
	''' <summary>
	''' The arguments are ByRef, so the trimmed and defaulted values are written back to the caller.
	''' Suppose Name is "F", PositionForDataType is 1, PositionForExp is 2, PositionForFormat is 0
	''' and both delimiters are ", ". Then Construct("x", "char", "(10)") appends the format to the
	''' type and yields "F(char(10), x)".
	''' </summary>
	Public Function Construct(ByRef Exp As String, Optional ByRef trgDataType As String = Nothing, Optional ByRef strFormat As String = Nothing) As String
		Dim I As Short
		Dim ArgArray(3) As String
		
		Exp = Trim(Exp)
        trgDataType = Trim(trgDataType)
        strFormat = Trim(strFormat)
		
		If Len(Name) = 0 Then
			Construct = Exp
		Else
			If Len(trgDataType) = 0 Then
                trgDataType = DefDataType
			End If
			If (PositionForFormat = 0 And Len(strFormat) > 0) Then
                trgDataType = trgDataType & strFormat
			End If
			If Len(strFormat) = 0 Then
                strFormat = DefFormat
			End If
			
			For I = 1 To 3
				Select Case I
					Case PositionForExp
						ArgArray(I - 1) = Exp
					Case PositionForDataType
						ArgArray(I - 1) = trgDataType
					Case PositionForFormat
						ArgArray(I - 1) = strFormat
				End Select
			Next 
			
			Construct = Name & "("
			
			For I = 0 To 2
				If Len(ArgArray(I)) > 0 Then
					If I = 1 Then
						Construct = Construct & Delimiter1
					ElseIf I = 2 Then 
                        Construct = Construct & Delimiter2
					End If
					Construct = Construct & ArgArray(I)
				End If
			Next 
			Construct = Construct & ")"
		End If
		
	End Function
End Class
