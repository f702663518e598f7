''' <summary>
''' Holds a user id, a group id and a department id as public fields.
''' </summary>
<System.Runtime.InteropServices.ProgId("clsUserRole_NET.clsUserRole")> _
    Public Class clsUserRole

        Public IdUser As Short
        Public IdGroup As Short
        Public IdDepart As Integer

        Public Sub New()

        End Sub

    End Class
