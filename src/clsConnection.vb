' Wraps one ADO connection that belongs to the clsDB set in RootObj. It runs statements and
' transactions on that connection and hands out clsCursor objects that keep a reference back to
' this instance. SetNativeObj must supply the ADO connection before Execute, the transaction calls
' or OpenCursor are used. OpenCursor and OpenParamCursor translate the GlobDef cursor and lock
' enums to ADO values and open a recordset, while FillDataSet runs its query on a separate
' short-lived OleDb connection. CloseConnect closes the connection and removes this instance from
' the root's OpenConnections under the key made from Id.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices

<ProgId("clsConnection_NET.clsConnection")> Public Class clsConnection

    Private mvarSQLSTATE As String

	Private NativeObj As ADODB.Connection

    Private mvarIsolationLevel As Short

    ''' <summary>
    ''' Key of this instance in mRoot.OpenConnections, stored as a number and used as text;
    ''' CloseConnect resets it to 0.
    ''' </summary>
    Private m_Id As Short

    ''' <summary>
    ''' Owning clsDB. CloseConnect, OpenParamCursor and FillDataSet read its collection, timeout and
    ''' connection string.
    ''' </summary>
    Private mRoot As clsDB

	Public Property RootObj() As clsDB
		Get
            RootObj = mRoot
		End Get
		Set(ByVal Value As clsDB)
			mRoot = Value 
		End Set
	End Property

    Public ReadOnly Property GetNativeObject() As Object
        Get
            GetNativeObject = NativeObj
        End Get
    End Property

    Public Property Id() As Short
        Get
            Id = m_Id
        End Get
        Set(ByVal Value As Short)
            m_Id = Value
        End Set
    End Property

    Public ReadOnly Property SQLSTATE() As String
        Get
            SQLSTATE = mvarSQLSTATE
        End Get
    End Property

    Public Property IsolationLevel() As Short
        Get
            IsolationLevel = mvarIsolationLevel
        End Get
        Set(ByVal Value As Short)
            mvarIsolationLevel = Value
        End Set
    End Property

	Public ReadOnly Property SupportTransactions() As Boolean
		Get
            SupportTransactions = True
		End Get
	End Property

    Public Sub CloseConnect()
        ' Errors are ignored so that a connection that is already closed, or a missing collection
        ' entry, does not stop the remaining steps. The entry is removed before m_Id is cleared
        ' because the key is built from it; for example, Id 3 gives "3".
        On Error Resume Next


        NativeObj.Close()
        mRoot.OpenConnections.Remove(CStr(m_Id))

        m_Id = 0
        On Error GoTo 0
    End Sub

    Friend Sub SetNativeObj(ByRef iConnection As ADODB.Connection)

        ' A Nothing argument is ignored, leaving any previously set connection in place.
        If Not TypeName(iConnection) = "Nothing" Then
            NativeObj = iConnection
        End If

    End Sub

    Public Sub Cancel()

        NativeObj.Cancel()

    End Sub

    Public Sub RollbackTrans()

        NativeObj.RollbackTrans()

    End Sub

    Public Sub CommitTrans()

        NativeObj.CommitTrans()

    End Sub

    Public Sub BeginTrans()

        NativeObj.BeginTrans()
    End Sub

    Public Function Execute(ByVal SQLCode As String, Optional ByVal RecordsAffected As Integer = 0, _
                                Optional ByVal ExecAsync As Boolean = False) As Object
        Dim lOption As Integer

        ' Surrounding blanks and one trailing semicolon are removed, so " UPDATE t SET a=1; " is
        ' sent as "UPDATE t SET a=1"; a text ending in two semicolons keeps one.
        SQLCode = Trim(SQLCode)
        If Microsoft.VisualBasic.Right(SQLCode, 1) = ";" Then
            SQLCode = Microsoft.VisualBasic.Left(SQLCode, Len(SQLCode) - 1)
        End If

        If ExecAsync Then
            lOption = ADODB.ExecuteOptionEnum.adAsyncExecute
        Else
            lOption = ADODB.CommandTypeEnum.adCmdUnspecified
        End If

        ' Any nonzero RecordsAffected selects the call that passes it to ADO; zero omits the
        ' argument. Either way the result is the Fields collection of the returned recordset, not
        ' the recordset itself.
        If RecordsAffected Then
            Execute = NativeObj.Execute(SQLCode, RecordsAffected, lOption).Fields
        Else
            Execute = NativeObj.Execute(SQLCode, , lOption).Fields
        End If

    End Function

    Public Function OpenCursor(ByVal SQLCode As String, Optional ByVal CursorType As GlobDef.dbCursorType = GlobDef.dbCursorType.dbCursorTypeStatic, _
                             Optional ByVal LockType As GlobDef.dbLockType = GlobDef.dbLockType.dbLockTypeReadOnly, _
                                Optional ByVal ExecAsync As Boolean = False) As clsCursor

        Dim NewCursor As ADODB.Recordset
        Dim NativeCursorType, NativeLockType As Integer

        NewCursor = New ADODB.Recordset


        SQLCode = Trim(SQLCode)
        If Microsoft.VisualBasic.Right(SQLCode, 1) = ";" Then
            SQLCode = Microsoft.VisualBasic.Left(SQLCode, Len(SQLCode) - 1)
        End If


        ' A value outside the listed cases leaves the native cursor or lock value at 0, which goes
        ' to ADO unchanged.
        Select Case CursorType
            Case GlobDef.dbCursorType.dbCursorTypeDynamic
                NativeCursorType = ADODB.CursorTypeEnum.adOpenDynamic
            Case GlobDef.dbCursorType.dbCursorTypeForwardOnly
                NativeCursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            Case GlobDef.dbCursorType.dbCursorTypeKeyset
                NativeCursorType = ADODB.CursorTypeEnum.adOpenKeyset
            Case GlobDef.dbCursorType.dbCursorTypeStatic
                NativeCursorType = ADODB.CursorTypeEnum.adOpenStatic
        End Select
        Select Case LockType
            Case GlobDef.dbLockType.dbLockTypeBatchOptimistic
                NativeLockType = ADODB.LockTypeEnum.adLockBatchOptimistic
            Case GlobDef.dbLockType.dbLockTypeOptimistic
                NativeLockType = ADODB.LockTypeEnum.adLockOptimistic
            Case GlobDef.dbLockType.dbLockTypePessimistic
                NativeLockType = ADODB.LockTypeEnum.adLockPessimistic
            Case GlobDef.dbLockType.dbLockTypeReadOnly
                NativeLockType = ADODB.LockTypeEnum.adLockReadOnly
        End Select

        Dim Cursor As New clsCursor
        ' The recordset opens on this instance's ADO connection. With ExecAsync the call returns
        ' while ADO may still be executing, so the cursor's State can report executing or
        ' fetching.
        If ExecAsync Then
            NewCursor.Open(SQLCode, GetNativeObject, NativeCursorType, NativeLockType, ADODB.ExecuteOptionEnum.adAsyncExecute)
        Else
            NewCursor.Open(SQLCode, GetNativeObject, NativeCursorType, NativeLockType)
        End If


        Cursor.SetNativeObj(NewCursor)

        ' The back-reference lets the cursor reach this connection and, through RootObj, the
        ' connection string that clsCursor.ToDataSet uses.
        Cursor.SetRootObj(Me)
        On Error GoTo ErrorHandler
        OpenCursor = Cursor
        Exit Function
ErrorHandler:
        Err.Raise(Err.Number, , Err.Description & " При попытке добавить курсор в Connection # " & CStr(Id))
    End Function

    Public Function OpenParamCursor(ByVal SQLCode As String, ByRef Params As colParameters, Optional ByVal CursorType As GlobDef.dbCursorType = GlobDef.dbCursorType.dbCursorTypeStatic, _
                             Optional ByVal LockType As GlobDef.dbLockType = GlobDef.dbLockType.dbLockTypeReadOnly) As clsCursor

        Dim NewCursor As ADODB.Recordset
        Dim NativeCursorType, NativeLockType As Integer
        Dim Command As ADODB.Command
        Dim NativeParameter As ADODB.Parameter


        NewCursor = New ADODB.Recordset
        ' The handler covers every ADO call below. A failure in building the command or opening
        ' the recordset is re-raised with its number, and this connection's Id is appended to the
        ' description.
        On Error GoTo ErrorHandler

        ' Only blanks are trimmed here; a trailing semicolon is sent as written.
        SQLCode = Trim(SQLCode)

        Command = New ADODB.Command
        ' The command is bound to the native object returned by mRoot(1), not to this instance's
        ' NativeObj, and its timeout comes from the root's ConnectionTimeout.
        Command.ActiveConnection = mRoot(1).GetNativeObject
        Command.CommandText = SQLCode
        Command.CommandType = ADODB.CommandTypeEnum.adCmdText
        Command.CommandTimeout = mRoot.ConnectionTimeout

        ' Every parameter is declared as a 64-bit integer input (direction 1) of size 0 and
        ' appended in collection order, so parameters match the statement's placeholders by
        ' position. The value is assigned after Append.
        For Each Param As clsParameter In Params

            NativeParameter = Command.CreateParameter(Param.Name, ADODB.DataTypeEnum.adBigInt, 1, 0)
            Command.Parameters.Append(NativeParameter)
            NativeParameter.Value = Param.Value
        Next


        Select Case CursorType
            Case GlobDef.dbCursorType.dbCursorTypeDynamic
                NativeCursorType = ADODB.CursorTypeEnum.adOpenDynamic
            Case GlobDef.dbCursorType.dbCursorTypeForwardOnly
                NativeCursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            Case GlobDef.dbCursorType.dbCursorTypeKeyset
                NativeCursorType = ADODB.CursorTypeEnum.adOpenKeyset
            Case GlobDef.dbCursorType.dbCursorTypeStatic
                NativeCursorType = ADODB.CursorTypeEnum.adOpenStatic
        End Select
        Select Case LockType
            Case GlobDef.dbLockType.dbLockTypeBatchOptimistic
                NativeLockType = ADODB.LockTypeEnum.adLockBatchOptimistic
            Case GlobDef.dbLockType.dbLockTypeOptimistic
                NativeLockType = ADODB.LockTypeEnum.adLockOptimistic
            Case GlobDef.dbLockType.dbLockTypePessimistic
                NativeLockType = ADODB.LockTypeEnum.adLockPessimistic
            Case GlobDef.dbLockType.dbLockTypeReadOnly
                NativeLockType = ADODB.LockTypeEnum.adLockReadOnly
        End Select

        Dim Cursor As New clsCursor

        NewCursor.Open(Command, , NativeCursorType, NativeLockType)

        Cursor.SetNativeObj(NewCursor)

        Cursor.SetRootObj(Me)
        OpenParamCursor = Cursor
        Exit Function
ErrorHandler:
        Err.Raise(Err.Number, , Err.Description & " При попытке добавить курсор в Connection # " & CStr(Id))
    End Function

    ''' <summary>
    ''' Runs on a new OleDb connection built from the root's OriginalConnectionString rather than on
    ''' the ADO connection, so it executes outside any transaction begun with BeginTrans.
    ''' </summary>
    Public Function FillDataSet(ByVal SQLCode As String) As System.Data.DataSet

        Dim NetConn As New OleDb.OleDbConnection
        Dim NetCmd As New OleDb.OleDbCommand
        Dim NetAdapter As OleDb.OleDbDataAdapter
        Dim NetDs As System.Data.DataSet

        NetConn.ConnectionString = RootObj.OriginalConnectionString
        NetCmd.CommandText = SQLCode
        NetCmd.Connection = NetConn
        NetConn.Open()

        NetAdapter = New OleDb.OleDbDataAdapter
        NetAdapter.SelectCommand = NetCmd
        ' The result is a DataSet named "Main" holding one table, also named "Main". The Finally
        ' block closes the OleDb connection whether or not Fill throws.
        NetDs = New System.Data.DataSet("Main")
        Try
            NetAdapter.Fill(NetDs, "Main")

            FillDataSet = NetDs
        Finally
            NetConn.Close()
        End Try
    End Function
End Class
