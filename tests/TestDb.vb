Imports System.Data.Odbc

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The database run.sh makes: its DSN and role come from the environment.</summary>
Public Module TestDb
    ''' <summary>
    ''' Connection settings are read from the environment once, when the module is first used.
    ''' </summary>
    Public ReadOnly Dsn As String = Environ("DBSERVICES_DSN")
    Public ReadOnly UserName As String = Environ("DBSERVICES_USER")
    Public ReadOnly Password As String = Environ("DBSERVICES_PASSWORD")

    ''' <summary>
    ''' Each call opens a new library connection; IdDepart 0 is passed when a test names no
    ''' department.
    ''' </summary>
    Public Function Connect(Optional ByVal IdDepart As Integer = 0) As DbServicesAdo.clsDB
        Connect = New DbServicesAdo.clsDB
        Connect.Initialize(Dsn, UserName, Password, p_IdDepart:=IdDepart)
    End Function

    ''' <summary>A connection of the tests' own, outside the library.</summary>
    Private Function Open() As OdbcConnection
        ' Built from the same DSN and credentials as the library's connection, so the tests' SQL
        ' and the library see one database.
        Open = New OdbcConnection("DSN=" & Dsn & ";UID=" & UserName & ";PWD=" & Password)
        Open.Open()
    End Function

    ''' <summary>
    ''' Statements run in the given order on one connection, each as its own command; one that fails
    ''' throws and the rest are not run.
    ''' </summary>
    Public Sub Sql(ByVal ParamArray Statements() As String)
        Using Conn As OdbcConnection = Open()
            For Each Statement As String In Statements
                Using Cmd As New OdbcCommand(Statement, Conn)
                    Cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Only the first column of the first row comes back; a NULL arrives as DBNull.Value, which
    ''' tests compare against.
    ''' </summary>
    Public Function Scalar(ByVal Statement As String) As Object
        Using Conn As OdbcConnection = Open(), Cmd As New OdbcCommand(Statement, Conn)
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The first column of every row, joined with commas.</summary>
    Public Function Column(ByVal Statement As String) As String
        Dim Found As New List(Of String)
        Using Conn As OdbcConnection = Open(), Reader As OdbcDataReader = New OdbcCommand(Statement, Conn).ExecuteReader()
            Do While Reader.Read()
                ' Values are turned into text, so tests compare ids as strings such as 1,2,20.
                Found.Add(Reader(0).ToString())
            Loop
        End Using
        Return String.Join(",", Found)
    End Function

    ''' <summary>Empties the security tables and registers the test role as an administrator (id 1).</summary>
    Public Sub ResetSecurity()
        ' The deletes come first; the inserts then add group 1 with status 1, user 1 under the
        ' test login, and a role for user 1 with no department in group 1.
        Sql("DELETE FROM sys_user", "DELETE FROM user_group", "DELETE FROM sys_user_roles", "DELETE FROM user_rights",
            "DELETE FROM group_rights", "DELETE FROM privileges_list", "DELETE FROM objects_lists",
            "DELETE FROM classes_list", "DELETE FROM secure_classes",
            "INSERT INTO user_group VALUES (1, 'Admins', 1)",
            "INSERT INTO sys_user VALUES (1, '" & UserName & "', 'Test Admin', 1)",
            "INSERT INTO sys_user_roles VALUES (1, NULL, 1)")
    End Sub
End Module
