' Stand-in for ADO, the ADODB COM library, which cannot be had here (no COM, no package): only
' the members that src/ calls, handing the work on to System.Data.Odbc (unixODBC and psqlODBC).
' A recordset reads all its rows on open, as a client-side ADO cursor does; an updatable one
' writes its changes through a DataAdapter with a CommandBuilder.
Imports System.Data.Odbc
Imports System.Reflection

Namespace ADODB

    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Enum CursorTypeEnum
        adOpenUnspecified = -1
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockUnspecified = -1
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum

    Public Enum CommandTypeEnum
        adCmdUnspecified = -1
        adCmdText = 1
    End Enum

    Public Enum ExecuteOptionEnum
        adAsyncExecute = 16
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
        adStateConnecting = 2
        adStateExecuting = 4
        adStateFetching = 8
    End Enum

    Public Enum CursorOptionEnum
        adUpdate = &H1008000
    End Enum

    Public Enum FieldAttributeEnum
        adFldUpdatable = 4
        adFldKeyColumn = &H8000
    End Enum

    Public Enum DataTypeEnum
        adEmpty = 0
        adSmallInt = 2
        adInteger = 3
        adSingle = 4
        adDouble = 5
        adDate = 7
        adBoolean = 11
        adDecimal = 14
        adTinyInt = 16
        adBigInt = 20
        adGUID = 72
        adBinary = 128
        adChar = 129
        adWChar = 130
        adNumeric = 131
        adDBTime = 134
        adDBTimeStamp = 135
        adVarChar = 200
        adLongVarChar = 201
        adVarWChar = 202
        adLongVarWChar = 203
        adVarBinary = 204
        adLongVarBinary = 205
    End Enum

    Public Class [Property]
        Public Name As String
        Public Value As Object
    End Class

    Public Class Properties
        Private ReadOnly mItems As New Dictionary(Of String, [Property])(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal Index As Object) As [Property]
            Get
                ' An ordinal is turned into text and looked up as a name, so Properties(0) raises
                ' here, unlike ADO's Properties collection, which also takes an ordinal position.
                If Not mItems.ContainsKey(CStr(Index)) Then
                    Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
                End If
                Return mItems(CStr(Index))
            End Get
        End Property

        Friend Sub SetValue(ByVal Name As String, ByVal Value As Object)
            mItems(Name) = New [Property] With {.Name = Name, .Value = Value}
        End Sub
    End Class

    Public Class Connection
        Friend Native As OdbcConnection
        Friend Transaction As OdbcTransaction
        Public CommandTimeout As Integer = 30
        Public ConnectionTimeout As Integer = 15
        Public CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
        Public ReadOnly Properties As New Properties

        Public Sub New()
            Properties.SetValue("Prompt", 4)
        End Sub

        ''' <summary>The ODBC connection string as it was given, so that it opens again.</summary>
        Public ConnectionString As String

        Public ReadOnly Property Provider() As String
            Get
                Return Native.Driver
            End Get
        End Property

        Public ReadOnly Property Version() As String
            Get
                Return Info(7)
            End Get
        End Property

        Public Sub Open(Optional ByVal ConnectionString As String = Nothing)
            If Len(ConnectionString) > 0 Then Me.ConnectionString = ConnectionString
            Native = New OdbcConnection(Me.ConnectionString)
            Native.ConnectionTimeout = ConnectionTimeout
            Native.Open()
            Properties.SetValue("DBMS Name", Info(17))
            Properties.SetValue("DBMS Version", Native.ServerVersion)
            Properties.SetValue("Data Source Name", Info(2))
            Properties.SetValue("Current Catalog", Native.Database)
        End Sub

        ''' <summary>SQLGetInfo on this connection, asked through System.Data.Odbc's own call.</summary>
        Private Function Info(ByVal InfoType As Integer) As String
            Dim Method As MethodInfo = GetType(OdbcConnection).GetMethods(BindingFlags.NonPublic Or BindingFlags.Instance).First( _
                Function(m) m.Name = "GetInfoStringUnhandled" AndAlso m.GetParameters().Length = 1)
            Return Method.Invoke(Native, New Object() {[Enum].ToObject(Method.GetParameters()(0).ParameterType, InfoType)})
        End Function

        Public Sub Close()
            Native.Close()
        End Sub

        ''' <summary>Statements run synchronously, so there is nothing to cancel.</summary>
        Public Sub Cancel()
        End Sub

        ''' <summary>
        ''' This returns 1 however many transactions are open, unlike ADO, which returns the nesting
        ''' level of the transaction just begun.
        ''' </summary>
        Public Function BeginTrans() As Integer
            Transaction = Native.BeginTransaction()
            Return 1
        End Function

        Public Sub CommitTrans()
            ActiveTransaction.Commit()
            Transaction = Nothing
        End Sub

        Public Sub RollbackTrans()
            ActiveTransaction.Rollback()
            Transaction = Nothing
        End Sub

        Private Function ActiveTransaction() As OdbcTransaction
            If Transaction Is Nothing Then Throw New InvalidOperationException("No transaction is active.")
            Return Transaction
        End Function

        ''' <summary>A statement that returns no rows gives a closed recordset without fields.</summary>
        Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, _
                                Optional ByVal Options As Integer = -1) As Recordset
            ' Options is ignored, so adAsyncExecute still runs the statement to the end before
            ' returning, unlike ADO, which returns at once and leaves the statement executing.
            Dim Result As New Recordset
            Result.Load(Me, NewCommand(CommandText), CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
            RecordsAffected = Result.RecordsAffected
            Return Result
        End Function

        Friend Function NewCommand(ByVal CommandText As String) As OdbcCommand
            Return New OdbcCommand(CommandText, Native, Transaction) With {.CommandTimeout = CommandTimeout}
        End Function
    End Class

    Public Class Recordset
        Private mConnection As Connection
        Private mCommand As OdbcCommand
        Private mLocation As CursorLocationEnum
        Private mCursorType As CursorTypeEnum = CursorTypeEnum.adOpenForwardOnly
        Private mState As ObjectStateEnum = ObjectStateEnum.adStateClosed
        Private mPosition As Integer
        Friend Table As DataTable
        Friend RecordsAffected As Integer
        Public Source As Object
        Public LockType As LockTypeEnum = LockTypeEnum.adLockReadOnly
        Public ReadOnly Fields As New Fields

        ''' <summary>With the client cursor location a recordset is static, whatever was asked.</summary>
        Public Property CursorType() As CursorTypeEnum
            Get
                Return If(mLocation = CursorLocationEnum.adUseClient, CursorTypeEnum.adOpenStatic, mCursorType)
            End Get
            Set(ByVal Value As CursorTypeEnum)
                mCursorType = Value
            End Set
        End Property

        Public ReadOnly Property State() As ObjectStateEnum
            Get
                Return mState
            End Get
        End Property

        ''' <summary>Open() with no arguments opens again with the settings the recordset holds; Source may be a Command.</summary>
        Public Sub Open(Optional ByVal Source As Object = Nothing, Optional ByVal ActiveConnection As Object = Nothing, _
                        Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, _
                        Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, _
                        Optional ByVal Options As Integer = -1)
            Dim Command As Command = TryCast(Source, Command)
            If Command IsNot Nothing Then Source = Command.CommandText : ActiveConnection = Command.ActiveConnection
            If Source IsNot Nothing Then Me.Source = Source
            If ActiveConnection IsNot Nothing Then mConnection = ActiveConnection
            If CursorType = CursorTypeEnum.adOpenUnspecified Then CursorType = mCursorType
            If LockType = LockTypeEnum.adLockUnspecified Then LockType = Me.LockType
            Load(mConnection, If(Command Is Nothing, mConnection.NewCommand(CStr(Me.Source)), Command.NewCommand()), CursorType, LockType)
        End Sub

        Friend Sub Load(ByVal Connection As Connection, ByVal Command As OdbcCommand, _
                        ByVal CursorType As CursorTypeEnum, ByVal LockType As LockTypeEnum)
            mConnection = Connection
            mCommand = Command
            mLocation = Connection.CursorLocation
            mCursorType = CursorType
            Me.LockType = LockType
            Source = Command.CommandText
            Requery()
        End Sub

        Public Sub Requery(Optional ByVal Options As Integer = -1)
            mCommand.Transaction = mConnection.Transaction
            Table = New DataTable
            Using Reader As OdbcDataReader = mCommand.ExecuteReader(CommandBehavior.KeyInfo)
                RecordsAffected = Reader.RecordsAffected
                If Reader.FieldCount = 0 Then
                    Fields.Load(Me, Nothing)
                    mState = ObjectStateEnum.adStateClosed
                    Exit Sub
                End If
                Dim Schema As DataTable = Reader.GetSchemaTable()
                For i As Integer = 0 To Reader.FieldCount - 1
                    Dim Name As String = Reader.GetName(i)
                    If Table.Columns.Contains(Name) Then Name = Name & "_" & i
                    Table.Columns.Add(Name, Reader.GetFieldType(i))
                Next
                Dim Values(Reader.FieldCount - 1) As Object
                Do While Reader.Read()
                    Reader.GetValues(Values)
                    Table.Rows.Add(Values)
                Loop
                Table.AcceptChanges()
                Fields.Load(Me, Schema)
            End Using
            mState = ObjectStateEnum.adStateOpen
            mPosition = 0
        End Sub

        Public Sub Close()
            If mState = ObjectStateEnum.adStateClosed Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            mState = ObjectStateEnum.adStateClosed
            Table = Nothing
        End Sub

        Private ReadOnly Property Rows() As DataRowCollection
            Get
                If mState <> ObjectStateEnum.adStateOpen Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
                Return Table.Rows
            End Get
        End Property

        Public ReadOnly Property BOF() As Boolean
            Get
                Return mPosition < 0 OrElse Rows.Count = 0
            End Get
        End Property

        Public ReadOnly Property EOF() As Boolean
            Get
                Return mPosition >= Rows.Count
            End Get
        End Property

        Public ReadOnly Property RecordCount() As Integer
            Get
                ' This gives the row count for every cursor type, unlike ADO, which gives -1 for a
                ' forward-only cursor such as the one Execute opens.
                Return Rows.Count
            End Get
        End Property

        ''' <summary>1 for the first row; -2 at BOF and -3 at EOF, as ADO's PositionEnum.</summary>
        Public Property AbsolutePosition() As Integer
            Get
                Return If(BOF, -2, If(EOF, -3, mPosition + 1))
            End Get
            Set(ByVal Value As Integer)
                If Value < 1 OrElse Value > Rows.Count Then Throw New ArgumentOutOfRangeException("AbsolutePosition")
                mPosition = Value - 1
            End Set
        End Property

        Friend ReadOnly Property CurrentRow() As DataRow
            Get
                If BOF OrElse EOF Then Throw New InvalidOperationException( _
                    "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
                Return Rows(mPosition)
            End Get
        End Property

        ''' <summary>Start is a bookmark: 1 counts from the first row, 2 from the last.</summary>
        Public Sub Move(ByVal NumRecords As Integer, Optional ByVal Start As Object = 0)
            Dim From As Integer = If(CInt(Start) = 1, 0, If(CInt(Start) = 2, Rows.Count - 1, mPosition))
            ' A move past either end is clamped to -1 (BOF) or Rows.Count (EOF) and never raises,
            ' unlike ADO, which raises when MoveNext is called at EOF or MovePrevious at BOF.
            mPosition = Math.Max(-1, Math.Min(Rows.Count, From + NumRecords))
        End Sub

        Public Sub MoveFirst()
            Move(0, 1)
        End Sub

        Public Sub MoveLast()
            Move(0, 2)
        End Sub

        Public Sub MoveNext()
            Move(1)
        End Sub

        Public Sub MovePrevious()
            Move(-1)
        End Sub

        Public Function Supports(ByVal CursorOptions As CursorOptionEnum) As Boolean
            ' The option asked for is ignored, so every option reads as supported unless the lock
            ' is read-only, unlike ADO, which answers for the option given.
            Return LockType <> LockTypeEnum.adLockReadOnly
        End Function

        Friend Sub CheckUpdatable()
            If Not Supports(CursorOptionEnum.adUpdate) Then Throw New InvalidOperationException( _
                "Current Recordset does not support updating. This may be a limitation of the provider, or of the selected locktype.")
        End Sub

        Public Sub AddNew(Optional ByVal FieldList As Object = Nothing, Optional ByVal Values As Object = Nothing)
            CheckUpdatable()
            Rows.Add(Table.NewRow())
            mPosition = Rows.Count - 1
            If FieldList IsNot Nothing Then Update(FieldList, Values)
        End Sub

        ''' <summary>FieldList and Values are one name and value, or arrays of them.</summary>
        Public Sub Update(Optional ByVal FieldList As Object = Nothing, Optional ByVal Values As Object = Nothing)
            CheckUpdatable()
            If FieldList IsNot Nothing Then
                If Not IsArray(FieldList) Then FieldList = New Object() {FieldList} : Values = New Object() {Values}
                For i As Integer = 0 To UBound(FieldList)
                    Fields(FieldList(i)).Value = Values(i)
                Next
            End If
            Save(CurrentRow)
        End Sub

        ''' <summary>The row is gone at once; the position stands before the next row, so MoveNext reaches it.</summary>
        Public Sub Delete(Optional ByVal AffectRecords As Integer = 1)
            CheckUpdatable()
            Dim Row As DataRow = CurrentRow
            Row.Delete()
            Save(Row)
            ' Deleting the first row leaves BOF True here, unlike ADO, where the deleted record
            ' stays current until the next move.
            mPosition -= 1
        End Sub

        Private Sub Save(ByVal Row As DataRow)
            If Row.RowState = DataRowState.Unchanged Then Exit Sub
            Dim Adapter As New OdbcDataAdapter(mCommand)
            Dim Builder As New OdbcCommandBuilder(Adapter)
            Adapter.InsertCommand = Builder.GetInsertCommand()
            Adapter.UpdateCommand = Builder.GetUpdateCommand()
            Adapter.DeleteCommand = Builder.GetDeleteCommand()
            For Each Command As OdbcCommand In {Adapter.InsertCommand, Adapter.UpdateCommand, Adapter.DeleteCommand}
                Command.Transaction = mConnection.Transaction
            Next
            Adapter.Update(New DataRow() {Row})
        End Sub

        ''' <summary>Rows are read synchronously, so there is nothing to cancel.</summary>
        Public Sub Cancel()
        End Sub
    End Class

    Public Class Fields
        Implements IEnumerable
        Private ReadOnly mItems As New List(Of Field)

        Friend Sub Load(ByVal Recordset As Recordset, ByVal Schema As DataTable)
            mItems.Clear()
            If Schema Is Nothing Then Exit Sub
            For Each Row As DataRow In Schema.Rows
                mItems.Add(New Field(Recordset, mItems.Count, Row))
            Next
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        ''' <summary>By ordinal, or by name whatever its case.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                If Not TypeOf Index Is String Then Return mItems(CInt(Index))
                For Each Candidate As Field In mItems
                    If String.Equals(Candidate.Name, Index, StringComparison.OrdinalIgnoreCase) Then Return Candidate
                Next
                Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

    Public Class Field
        Private ReadOnly mRecordset As Recordset
        Private ReadOnly mOrdinal As Integer
        Private ReadOnly mSchema As DataRow

        Friend Sub New(ByVal Recordset As Recordset, ByVal Ordinal As Integer, ByVal Schema As DataRow)
            mRecordset = Recordset
            mOrdinal = Ordinal
            mSchema = Schema
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return mSchema("ColumnName")
            End Get
        End Property

        ''' <summary>Null reads as DBNull; reading at BOF or EOF raises.</summary>
        Public Property Value() As Object
            Get
                Return mRecordset.CurrentRow(mOrdinal)
            End Get
            Set(ByVal Value As Object)
                mRecordset.CheckUpdatable()
                mRecordset.CurrentRow(mOrdinal) = If(Value Is Nothing, DBNull.Value, Value)
            End Set
        End Property

        ''' <summary>The ADO type of the column's ODBC SQL type (System.Data.Odbc.OdbcType).</summary>
        Public ReadOnly Property Type() As DataTypeEnum
            Get
                Select Case CType(mSchema("ProviderType"), OdbcType)
                    Case OdbcType.BigInt : Return DataTypeEnum.adBigInt
                    Case OdbcType.Binary : Return DataTypeEnum.adBinary
                    Case OdbcType.Bit : Return DataTypeEnum.adBoolean
                    Case OdbcType.Char : Return DataTypeEnum.adChar
                    Case OdbcType.Date : Return DataTypeEnum.adDate
                    Case OdbcType.DateTime, OdbcType.SmallDateTime, OdbcType.Timestamp : Return DataTypeEnum.adDBTimeStamp
                    Case OdbcType.Decimal : Return DataTypeEnum.adDecimal
                    Case OdbcType.Numeric : Return DataTypeEnum.adNumeric
                    Case OdbcType.Double : Return DataTypeEnum.adDouble
                    Case OdbcType.Image : Return DataTypeEnum.adLongVarBinary
                    Case OdbcType.Int : Return DataTypeEnum.adInteger
                    Case OdbcType.NChar : Return DataTypeEnum.adWChar
                    Case OdbcType.NText : Return DataTypeEnum.adLongVarWChar
                    Case OdbcType.NVarChar : Return DataTypeEnum.adVarWChar
                    Case OdbcType.Real : Return DataTypeEnum.adSingle
                    Case OdbcType.SmallInt : Return DataTypeEnum.adSmallInt
                    Case OdbcType.Text : Return DataTypeEnum.adLongVarChar
                    Case OdbcType.Time : Return DataTypeEnum.adDBTime
                    Case OdbcType.TinyInt : Return DataTypeEnum.adTinyInt
                    Case OdbcType.UniqueIdentifier : Return DataTypeEnum.adGUID
                    Case OdbcType.VarBinary : Return DataTypeEnum.adVarBinary
                    Case Else : Return DataTypeEnum.adVarChar
                End Select
            End Get
        End Property

        Public ReadOnly Property DefinedSize() As Integer
            Get
                Return mSchema("ColumnSize")
            End Get
        End Property

        ''' <summary>The length of a text value; the defined size of any other value; 0 for Null.</summary>
        Public ReadOnly Property ActualSize() As Integer
            Get
                Dim Current As Object = Value
                Return If(IsDBNull(Current), 0, If(TypeOf Current Is String, Len(Current), DefinedSize))
            End Get
        End Property

        Public ReadOnly Property Precision() As Byte
            Get
                Return If(IsDBNull(mSchema("NumericPrecision")), 255, mSchema("NumericPrecision"))
            End Get
        End Property

        Public ReadOnly Property NumericScale() As Byte
            Get
                Return If(IsDBNull(mSchema("NumericScale")), 255, mSchema("NumericScale"))
            End Get
        End Property

        ''' <summary>A sum of FieldAttributeEnum flags.</summary>
        Public ReadOnly Property Attributes() As Integer
            Get
                Attributes = 0
                If mRecordset.Supports(CursorOptionEnum.adUpdate) AndAlso Not True.Equals(mSchema("IsReadOnly")) Then
                    Attributes += FieldAttributeEnum.adFldUpdatable
                End If
                If True.Equals(mSchema("IsKey")) Then Attributes += FieldAttributeEnum.adFldKeyColumn
            End Get
        End Property
    End Class

    Public Class Parameter
        Public Name As String
        Public Type As DataTypeEnum
        Public Direction As Integer
        Public Size As Integer
        Public Value As Object
    End Class

    Public Class Parameters
        Inherits List(Of Parameter)

        Public Sub Append(ByVal Item As Parameter)
            Add(Item)
        End Sub
    End Class

    ''' <summary>CommandText takes "?" for each parameter, in the order they were appended.</summary>
    Public Class Command
        Public ActiveConnection As Object
        Public CommandText As String
        Public CommandType As CommandTypeEnum = CommandTypeEnum.adCmdUnspecified
        Public CommandTimeout As Integer = 30
        Public ReadOnly Parameters As New Parameters

        Public Function CreateParameter(Optional ByVal Name As String = Nothing, Optional ByVal Type As DataTypeEnum = DataTypeEnum.adEmpty, _
                                        Optional ByVal Direction As Integer = 1, Optional ByVal Size As Integer = 0, _
                                        Optional ByVal Value As Object = Nothing) As Parameter
            Return New Parameter With {.Name = Name, .Type = Type, .Direction = Direction, .Size = Size, .Value = Value}
        End Function

        Friend Function NewCommand() As OdbcCommand
            NewCommand = CType(ActiveConnection, Connection).NewCommand(CommandText)
            NewCommand.CommandTimeout = CommandTimeout
            For Each Item As Parameter In Parameters
                ' Only the value is bound, in append order. Direction and Size are ignored, and
                ' Type only turns an adBigInt value into Long, unlike ADO, which uses all of them
                ' and can return output parameters.
                NewCommand.Parameters.AddWithValue(Item.Name, If(Item.Type = DataTypeEnum.adBigInt, CLng(Item.Value), Item.Value))
            Next
        End Function
    End Class

End Namespace
