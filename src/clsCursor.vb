' Wraps one ADO recordset opened by clsConnection, exposing navigation, editing and metadata while
' converting ADO cursor, lock and state values to the GlobDef enums. clsConnection calls
' SetNativeObj and SetRootObj before handing the cursor out; the root reference lets ToDataSet
' reach the connection string held by the connection's RootObj. RecordCount caches its result in
' mvarRecordCount. Delete, AddNew, Requery and CloseCursor reset that cache to 0, so the next read
' recounts.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

<ProgId("clsCursor_NET.clsCursor")> Public Class clsCursor

Private NativeObj As ADODB.Recordset

''' <summary>
''' Cached row count; 0 means not yet counted, so RecordCount computes it again.
''' </summary>
Private mvarRecordCount As Integer

Public ReadOnly Property FieldCount() As Short
    Get
        ' Fields is read only on an open recordset; any other state, including one still
        ' executing, gives 0.
        If State = GlobDef.dbCursorState.dbCursorStateOpen Then
            FieldCount = NativeObj.Fields.Count
        Else
            FieldCount = 0
        End If
    End Get
End Property

Public ReadOnly Property GetNativeObject() As Object
    Get
        GetNativeObject = NativeObj
    End Get
End Property

Private mRoot As clsConnection
Public ReadOnly Property ParentConnection() As clsConnection
    Get
        ParentConnection = mRoot
    End Get
End Property

''' <summary>
''' Index goes straight to the recordset's Fields.Item, so either a column name or a zero-based
''' ordinal works. Each read builds a fresh clsField whose ParentCursor is the raw recordset, not
''' this wrapper.
''' </summary>
Default Public ReadOnly Property Fields(ByVal Index As Object) As clsField
Get
Dim NewField As New clsField
NewField.SetNativeObj(NativeObj.Fields.Item(Index))
NewField.ParentCursor = NativeObj
Fields = NewField
End Get
End Property

Public ReadOnly Property State() As GlobDef.dbCursorState
    Get
        ' Any error while reading the recordset, including when none has been set, reports Closed.
        ' A state that matches none of the cases, such as combined ADO flags, returns the enum's
        ' zero value.
        On Error GoTo ErrorHandler

        Select Case NativeObj.State
            Case ADODB.ObjectStateEnum.adStateClosed
                State = GlobDef.dbCursorState.dbCursorStateClosed
                Exit Property
            Case ADODB.ObjectStateEnum.adStateConnecting
                State = GlobDef.dbCursorState.dbCursorStateConnecting
                Exit Property
            Case ADODB.ObjectStateEnum.adStateExecuting
                State = GlobDef.dbCursorState.dbCursorStateExecuting
                Exit Property
            Case ADODB.ObjectStateEnum.adStateFetching
                State = GlobDef.dbCursorState.dbCursorStateFetching
                Exit Property
            Case ADODB.ObjectStateEnum.adStateOpen
                State = GlobDef.dbCursorState.dbCursorStateOpen
                Exit Property
        End Select
        Exit Property
ErrorHandler:
        State = GlobDef.dbCursorState.dbCursorStateClosed
    End Get
End Property

Public ReadOnly Property RecordCount() As Integer
    Get
        Dim RecNumber, RowCount As Integer

        ' EOF and BOF together mean there are no rows, so the count and the cache become 0 without
        ' moving the cursor.
        If NativeObj.EOF And NativeObj.BOF Then
            mvarRecordCount = 0
            RecordCount = 0
            Exit Property
        End If

        ' A nonzero cache is returned as is. Because an empty result also stores 0, such a
        ' recordset is checked again on each read.
        If mvarRecordCount Then
            RecordCount = mvarRecordCount
            Exit Property
        End If

        ' When ADO reports no count (some cursors give -1) and the cursor can scroll, MoveLast
        ' lets it settle the count. The saved position is restored only if it was positive: row 5
        ' returns to 5, while an unknown position leaves the cursor on the last row.
        If NativeObj.RecordCount <= 0 And CursorType <> GlobDef.dbCursorType.dbCursorTypeForwardOnly Then
            RecNumber = AbsolutePosition
            NativeObj.MoveLast()

            If RecNumber > 0 Then
                AbsolutePosition = RecNumber
            End If
        End If
        RowCount = NativeObj.RecordCount
        ' If the count is still unknown, the rows are counted by walking from the first to
        ' EOF. For example, 3 rows take 3 MoveNext calls, so RowCount is 3. When no positive
        ' position was saved, the cursor is left at EOF.
        If RowCount < 0 Then
            RowCount = 0
            NativeObj.MoveFirst()
            While Not NativeObj.EOF
                NativeObj.MoveNext()
                RowCount = RowCount + 1
            End While
            If RecNumber > 0 Then
                AbsolutePosition = RecNumber
            End If
        End If
        mvarRecordCount = RowCount

        RecordCount = RowCount

    End Get
End Property

Public Property AbsolutePosition() As Integer
    Get
        AbsolutePosition = NativeObj.AbsolutePosition
    End Get
    Set(ByVal Index As Integer)
        NativeObj.AbsolutePosition = Index
    End Set
End Property

''' <summary>
''' In the getters here and in CursorType, an ADO value that none of the cases lists leaves the
''' enum's zero value. The setters map back and write straight to the recordset.
''' </summary>
Public Property LockType() As GlobDef.dbLockType
    Get
        Select Case NativeObj.LockType
            Case ADODB.LockTypeEnum.adLockPessimistic
                LockType = GlobDef.dbLockType.dbLockTypePessimistic
            Case ADODB.LockTypeEnum.adLockReadOnly
                LockType = GlobDef.dbLockType.dbLockTypeReadOnly
            Case ADODB.LockTypeEnum.adLockBatchOptimistic
                LockType = GlobDef.dbLockType.dbLockTypeBatchOptimistic
            Case ADODB.LockTypeEnum.adLockOptimistic
                LockType = GlobDef.dbLockType.dbLockTypeOptimistic
        End Select
    End Get
    Set(ByVal Index As GlobDef.dbLockType)
        Select Case Index
            Case GlobDef.dbLockType.dbLockTypePessimistic
                NativeObj.LockType = ADODB.LockTypeEnum.adLockPessimistic
            Case GlobDef.dbLockType.dbLockTypeReadOnly
                NativeObj.LockType = ADODB.LockTypeEnum.adLockReadOnly
            Case GlobDef.dbLockType.dbLockTypeOptimistic
                NativeObj.LockType = ADODB.LockTypeEnum.adLockOptimistic
            Case GlobDef.dbLockType.dbLockTypeBatchOptimistic
                NativeObj.LockType = ADODB.LockTypeEnum.adLockBatchOptimistic
        End Select
    End Set
End Property

Public Property CursorType() As GlobDef.dbCursorType
    Get
        Select Case NativeObj.CursorType
            Case ADODB.CursorTypeEnum.adOpenDynamic
                CursorType = GlobDef.dbCursorType.dbCursorTypeDynamic
            Case ADODB.CursorTypeEnum.adOpenForwardOnly
                CursorType = GlobDef.dbCursorType.dbCursorTypeForwardOnly
            Case ADODB.CursorTypeEnum.adOpenKeyset
                CursorType = GlobDef.dbCursorType.dbCursorTypeKeyset
            Case ADODB.CursorTypeEnum.adOpenStatic
                CursorType = GlobDef.dbCursorType.dbCursorTypeStatic
        End Select
    End Get
    Set(ByVal Index As GlobDef.dbCursorType)
        Select Case Index
            Case GlobDef.dbCursorType.dbCursorTypeDynamic
                NativeObj.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            Case GlobDef.dbCursorType.dbCursorTypeForwardOnly
                NativeObj.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            Case GlobDef.dbCursorType.dbCursorTypeKeyset
                NativeObj.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
            Case GlobDef.dbCursorType.dbCursorTypeStatic
                NativeObj.CursorType = ADODB.CursorTypeEnum.adOpenStatic
        End Select
    End Set
End Property

''' <summary>
''' The statement text is the recordset's Source. ToDataSet runs this text again, so changing it
''' changes what that method queries.
''' </summary>
Public Property SQLCode() As String
    Get
        SQLCode = NativeObj.Source
    End Get
    Set(ByVal Value As String)
        NativeObj.Source = Value
    End Set
End Property

Public ReadOnly Property EOF() As Boolean
    Get
        EOF = NativeObj.EOF
    End Get
End Property

Public ReadOnly Property BOF() As Boolean
    Get
        BOF = NativeObj.BOF
    End Get
End Property

Public ReadOnly Property Updatable() As Boolean
    Get
        ' Asks the provider whether the current cursor and lock type allow updates.
        Updatable = NativeObj.Supports(ADODB.CursorOptionEnum.adUpdate)
    End Get
End Property

Public Sub Edit()

End Sub

Friend Sub SetRootObj(ByRef it As clsConnection)

    mRoot = it

End Sub

Friend Sub SetNativeObj(ByRef iCursor As ADODB.Recordset)

    ' A Nothing argument is ignored, keeping any recordset that was set before.
    If Not TypeName(iCursor) = "Nothing" Then
        NativeObj = iCursor
    End If

End Sub

Public Sub Delete()

    NativeObj.Delete()
    mvarRecordCount = 0

End Sub

''' <summary>
''' The field list and values are passed to ADO only when ListFields is given; Values alone is
''' ignored.
''' </summary>
Public Sub AddNew(Optional ByVal ListFields As Object = Nothing, Optional ByVal Values As Object = Nothing)

    If Not IsNothing(ListFields) Then
        NativeObj.AddNew(ListFields, Values)
    Else
        NativeObj.AddNew()
    End If

    mvarRecordCount = 0

End Sub

Public Sub Update(Optional ByVal ListFields As Object = Nothing, Optional ByVal Values As Object = Nothing)

    If Not IsNothing(ListFields) Then
        NativeObj.Update(ListFields, Values)
    Else
        NativeObj.Update()
    End If

End Sub

''' <summary>
''' WithReopen closes the recordset and opens it again from its stored source and connection,
''' ignoring ExecuteAsync. Otherwise ADO's Requery runs, asynchronously if asked.
''' </summary>
Public Sub Requery(Optional ByVal ExecuteAsync As Boolean = False, Optional ByRef WithReopen As Boolean = False)

    mvarRecordCount = 0
    If WithReopen Then
        NativeObj.Close()

        NativeObj.Open()
    Else
        If ExecuteAsync Then
            NativeObj.Requery(ADODB.ExecuteOptionEnum.adAsyncExecute)
        Else
            NativeObj.Requery()
        End If
    End If
End Sub

Public Sub Move(ByVal NumRecords As Integer, Optional ByVal Start As Integer = 0)

    ' A positive Start is passed as ADO's start argument; zero or less moves relative to the
    ' current record.
    If Start > 0 Then
        NativeObj.Move(NumRecords, Start)
    Else
        NativeObj.Move(NumRecords)
    End If
End Sub

Public Sub MoveFirst()

    NativeObj.MoveFirst()

End Sub

Public Sub MoveLast()

    NativeObj.MoveLast()
End Sub

Public Sub MoveNext()

    NativeObj.MoveNext()

End Sub

Public Sub MovePrevious()
    NativeObj.MovePrevious()

End Sub

Public Sub CloseCursor()
    ' Errors are ignored, so closing a recordset that is already closed still clears the cache.
    On Error Resume Next
    NativeObj.Close()
    mvarRecordCount = 0
    On Error GoTo 0
End Sub


''' <summary>
''' Instead of copying the recordset's rows, a new OleDb connection from the owning connection's
''' RootObj re-executes SQLCode, so edits not yet saved in this recordset are absent. The DataSet
''' and its single table are both named "Main", and the connection is closed in Finally.
''' </summary>
Public Function ToDataSet() As System.Data.DataSet

    Dim NetConn As New OleDb.OleDbConnection
    Dim NetCmd As OleDb.OleDbCommand
    Dim NetAdapter As OleDb.OleDbDataAdapter
    Dim NetDs As System.Data.DataSet

    NetConn.ConnectionString = mRoot.RootObj.OriginalConnectionString

    NetCmd = New OleDb.OleDbCommand()

    NetCmd.CommandText = SQLCode
    NetCmd.Connection = NetConn
    NetConn.Open()

    NetAdapter = New OleDb.OleDbDataAdapter
    NetAdapter.SelectCommand = NetCmd
    NetDs = New System.Data.DataSet("Main")
    Try
        NetAdapter.Fill(NetDs, "Main")

        ToDataSet = NetDs
    Finally
        NetConn.Close()
    End Try
End Function

Public Sub Cancel()
    NativeObj.Cancel()

End Sub

End Class
