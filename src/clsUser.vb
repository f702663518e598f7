''' <summary>
''' Data holder for one sys_user record, with the id, login name, full name and group id stored in
''' private fields behind properties. KeyName exposes the login name and Name the full name, both
''' read-only. CopyTo copies all four fields onto another instance.
''' </summary>
<System.Runtime.InteropServices.ProgId("clsUser_NET.clsUser")> _
Public Class clsUser
    Private i_Id As Short
    Private i_user_name As String
    Private i_full_name As String
    Private i_id_group As Short
    Public Property Id() As Short
        Get
            Return (i_Id)
        End Get
        Set(ByVal Value As Short)
            i_Id = Value
        End Set
    End Property
    Public Property user_name() As String
        Get
            Return i_user_name
        End Get
        Set(ByVal Value As String)
            i_user_name = Value
        End Set
    End Property
    Public ReadOnly Property KeyName() As String
        Get
            Return (i_user_name)
        End Get
    End Property
    Public Property full_name() As String
        Get
            Return i_full_name
        End Get
        Set(ByVal Value As String)
            i_full_name = Value
        End Set
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return (i_full_name)
        End Get
    End Property
    Public Property id_group() As Short
        Get
            Return i_id_group
        End Get
        Set(ByVal Value As Short)
            i_id_group = Value
        End Set
    End Property
    ''' <summary>
    ''' Target must already be an instance, because the fields are assigned onto it rather than a
    ''' new object being created.
    ''' </summary>
    Public Sub CopyTo(ByRef Target As clsUser)
        With Target
            .full_name = full_name
            .Id = Id
            .id_group = id_group
            .user_name = user_name
        End With
    End Sub
End Class
