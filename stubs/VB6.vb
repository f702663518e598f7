' Stand-in for Format of the VB6 compatibility library (Microsoft.VisualBasic.Compatibility), which
' is not on this machine: a date, or text that is a date, formatted with VB6's date tokens.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support
        ''' <summary>
        ''' Tokens, whatever their case: yyyy, yy, mm (the month, or minutes right after h or hh), nn
        ''' (minutes), dd, hh, ss. Any other character stands as it is.
        ''' </summary>
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            Dim Value As Date = CDate(Expression)
            Dim Result As New System.Text.StringBuilder
            Dim AfterHour As Boolean = False
            Dim i As Integer = 0
            Do While i < Len(Style)
                Dim Rest As String = Style.Substring(i).ToLowerInvariant()
                Dim Token As String = Nothing
                For Each Candidate As String In {"yyyy", "yy", "mm", "nn", "dd", "hh", "ss", "h"}
                    If Rest.StartsWith(Candidate) Then Token = Candidate : Exit For
                Next
                Select Case Token
                    Case Nothing : Result.Append(Style(i))
                    Case "yyyy" : Result.Append(Value.ToString("yyyy"))
                    Case "yy" : Result.Append(Value.ToString("yy"))
                    Case "mm" : Result.Append(Value.ToString(If(AfterHour, "mm", "MM")))
                    Case "nn" : Result.Append(Value.ToString("mm"))
                    Case "dd" : Result.Append(Value.ToString("dd"))
                    Case "hh" : Result.Append(Value.ToString("HH"))
                    Case "h" : Result.Append(Value.Hour)
                    Case "ss" : Result.Append(Value.ToString("ss"))
                End Select
                If Token IsNot Nothing Then AfterHour = Token.StartsWith("h")
                i += If(Token Is Nothing, 1, Len(Token))
            Loop
            Return Result.ToString()
        End Function
    End Module

End Namespace
