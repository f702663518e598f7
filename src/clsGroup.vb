''' <summary>
''' Plain data holder for a group record. CopyTo copies all six fields into an existing target and
''' does not create one when it is given Nothing.
''' </summary>
<System.Runtime.InteropServices.ProgId("clsGroup_NET.clsGroup")> Public Class clsGroup

    Public Id As Integer
    Public KeyName As String = ""
    Public Name As String
    Public IdParent As Integer
    Public Status As String
    Public AddKey As String

    Public Sub CopyTo(ByRef Target As clsGroup)
        With Target
            .IdParent = IdParent
            .Id = Id
            .KeyName = KeyName
            .Name = Name
            .Status = Status
            .AddKey = AddKey
        End With
    End Sub

End Class
