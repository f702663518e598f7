Option Strict On
Option Explicit On
Imports VB = Microsoft.VisualBasic
<System.Runtime.InteropServices.ProgId("clsPrivilege_NET.clsPrivilege")> Public Class clsPrivilege

    Public Id As Short
    Public Name As String
    Public IdSecure As Integer
    Public BasePrivilege As GlobDef.BasePrivilege
    ''' <summary>
    ''' New instances start with an empty collection, so IdsList is never Nothing unless a caller
    ''' assigns Nothing to it.
    ''' </summary>
    Public IdsList As New Collection
    Public AccessCharacter As GlobDef.AccessCharacter

    Public Sub CopyTo(ByRef Target As clsPrivilege)

        ' TypeName returns "Nothing" for a null reference, so a new object is created here, and
        ' because Target is ByRef it reaches the caller.
        If TypeName(Target) = "Nothing" Then
            Target = New clsPrivilege
        End If

        Dim i As Object

        With Target
            .Id = Id
            .Name = Name
            .IdSecure = IdSecure
            .BasePrivilege = BasePrivilege
            ' A fresh collection is made so the target does not share the source's list. The items
            ' are added as they are, so object items are shared by both.
            .IdsList = New Collection
            For Each i In IdsList
                .IdsList.Add(i)
            Next
            .AccessCharacter = AccessCharacter
        End With

    End Sub


End Class
