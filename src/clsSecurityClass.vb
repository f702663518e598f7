''' <summary>
''' Plain record of a security class: its id, name, description, table name and id field name.
''' CopyTo copies all five fields into an existing target and does not create one when it is given
''' Nothing.
''' </summary>
<System.Runtime.InteropServices.ProgId("clsSecurityClass_NET.clsSecurityClass")> Public Class clsSecurityClass

    Public Id As Short
    Public Name As String
    Public Description As String
    Public TableName As String
    Public IdFieldName As String

    Public Sub CopyTo(ByRef Target As clsSecurityClass)
        With Target
            .Id = Id
            .Name = Name
            .Description = Description
            .IdFieldName = IdFieldName
            .TableName = TableName
        End With
    End Sub

End Class
