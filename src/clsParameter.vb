''' <summary>
''' Holds a parameter's name, text value and column type. CopyTo creates the target when passed
''' Nothing, then copies all three fields.
''' </summary>
Public Class clsParameter
    
    Public Name As String
    Public Value As String
    Public Type As GlobDef.dbColumnType

    Public Sub CopyTo(ByRef Target As clsParameter)
        If TypeName(Target) = "Nothing" Then
            Target = New clsParameter
        End If
        Target.Name = Name
        Target.Value = Value
        Target.Type = Type
    End Sub

End Class
