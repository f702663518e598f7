Imports DbServicesAdo
Imports Xunit

Public Class DataAccessTests
    Private ReadOnly db As clsDB

    ''' <summary>
    ''' xUnit builds a new instance for each test, so items is dropped and refilled before every
    ''' test: ids 1 to 3, with made set only on id 1, which the date comparison in
    ''' SqlTextFollowsTheDbmsDefinitions depends on.
    ''' </summary>
    Public Sub New()
        ResetSecurity()
        Sql("DROP TABLE IF EXISTS items",
            "CREATE TABLE items (id integer PRIMARY KEY, code varchar(10), name varchar(50), price numeric(10,2), made date)",
            "INSERT INTO items VALUES (1, '1', 'one', 1.50, '2024-01-31'), (2, '2', 'two', 2.00, NULL), (3, '3', 'three', 3.25, NULL)")
        db = Connect()
    End Sub

    <Fact>
    Public Sub InitializeConnectsAndReportsTheDatabase()
        ' The name and version checks tie the suite to a PostgreSQL 15 server reached through the
        ' psqlODBC driver.
        Assert.Equal("PostgreSQL", db.DBMS_Name)
        Assert.StartsWith("15.", db.DBMS_Version)
        Assert.Equal("dbservices", db.DBName)
        Assert.Equal(Dsn, db.DSN)
        Assert.Contains("psqlodbc", db.DriverName)
        Assert.NotEmpty(db.DriverVersion)
        Assert.Equal(dbTypeLib.dbTypeLibADO, db.TypeLib)
        Assert.Equal(UserName, db.SecurityManager.CurrentUserProfile.User.user_name)
    End Sub

    <Fact>
    Public Sub InitializeRefusesAConnectionThatCannotBeMade()
        Dim Failed As New clsDB
        Dim Ex = Assert.ThrowsAny(Of Exception)(Sub() Failed.Initialize(Dsn, UserName, "wrong password"))
        ' Only the library's fixed prefix is checked, since the rest of the message comes from the
        ' driver.
        Assert.Contains("Соединение с Базой Данных - ", Ex.Message)
    End Sub

    <Fact>
    Public Sub InitializeByCmdLineTakesTheUserFromTheSystem()
        Assert.Equal(Environment.UserName, GetUserName())
        ' The command line below names no user, so the profile is looked up for the
        ' operating-system user; the two inserted rows are what the profile asserted below is
        ' expected to come from.
        Sql("INSERT INTO sys_user VALUES (2, '" & GetUserName() & "', 'OS user', NULL)", "INSERT INTO sys_user_roles VALUES (2, 3, 1)")
        Dim ByCmdLine As New clsDB
        ' The doubled quotes become literal ones, so the line reads
        ' ConnectionString="DSN=...;UID=...;PWD=..." IdDepart="3".
        ByCmdLine.InitializeByCmdLine("ConnectionString=""DSN=" & Dsn & ";UID=" & UserName & ";PWD=" & Password & """ IdDepart=""3""")
        Assert.Equal(3, ByCmdLine.IdDepart)
        Assert.Equal(Dsn, ByCmdLine.DSN)
        Assert.Equal(GetUserName(), ByCmdLine.SecurityManager.CurrentUserProfile.User.user_name)
        Assert.Equal(1, ByCmdLine.SecurityManager.CurrentUserProfile.Group.Id)
    End Sub

    <Fact>
    Public Sub MoreConnectionsOpenAndClose()
        db.CommandTimeout = 40
        Dim Second As clsConnection = db.OpenConnect()
        ' The connection Initialize opens is db(1), so the first extra one is db(2); once it is
        ' closed that slot reads as Nothing.
        Assert.Same(Second, db(2))
        ' A CommandTimeout set on db before OpenConnect is carried into the new connection's
        ' native object.
        Assert.Equal(40, Second.GetNativeObject.CommandTimeout)
        Assert.Equal(dbCursorLocation.dbCursorLocationClientSide, db.CursorLocation)
        Assert.Equal(1, Second.OpenCursor("SELECT count(*) FROM items WHERE id = 1")(0).Value)
        Second.CloseConnect()
        Assert.Null(db(2))
        db.CloseDB()
        Assert.Equal(0, db.OpenConnections.Count)
    End Sub

    <Fact>
    Public Sub ExecuteRunsAStatement()
        db(1).Execute("UPDATE items SET name = 'uno' WHERE id = 1;")
        Assert.Equal("uno", Scalar("SELECT name FROM items WHERE id = 1"))
    End Sub

    <Fact>
    Public Sub CursorWalksTheRowsAndDescribesTheFields()
        ' The trace runs as follows. MoveLast goes to id 3. MovePrevious gives position 2.
        ' Move(-1) reaches the first row, where ordinal 2 is name, "one". A further MovePrevious
        ' gives BOF. From MoveFirst, three MoveNext calls over three rows give EOF.
        Dim c As clsCursor = db(1).OpenCursor("SELECT * FROM items ORDER BY id")
        Assert.Equal(dbCursorState.dbCursorStateOpen, c.State)
        Assert.Equal(3, c.RecordCount)
        Assert.Equal(5, c.FieldCount)
        ' No cursor type was asked for; static is expected because the connection uses the
        ' client-side cursor location.
        Assert.Equal(dbCursorType.dbCursorTypeStatic, c.CursorType)
        Assert.Equal(dbLockType.dbLockTypeReadOnly, c.LockType)
        c.MoveLast()
        Assert.Equal(3, c("id").Value)
        c.MovePrevious()
        Assert.Equal(2, c.AbsolutePosition)
        c.Move(-1)
        Assert.Equal("one", c(2).Value)
        c.MovePrevious()
        Assert.True(c.BOF)
        c.MoveFirst()
        c.MoveNext() : c.MoveNext() : c.MoveNext()
        Assert.True(c.EOF)
        Dim Id As clsField = c("id")
        Assert.True(Id.KeyColumn)
        Assert.Equal(dbColumnType.dbColumnTypeSmallInt, Id.ColumnType)
        Assert.Equal("name", c(2).ColumnName)
        Assert.Equal(2, c("name").OrdinalPosition)
        Assert.False(c("name").KeyColumn)
        Assert.Equal(50, c("name").ColumnSize)
        Assert.Equal(dbColumnType.dbColumnTypeNumeric, c("price").ColumnType)
        Assert.Equal(10, c("price").Precision)
        Assert.Equal(2, c("price").NumericScale)
        Assert.Equal(dbColumnType.dbColumnTypeDate, c("made").ColumnType)
        Assert.Equal("SELECT * FROM items ORDER BY id", c.SQLCode)
        c.CloseCursor()
        Assert.Equal(dbCursorState.dbCursorStateClosed, c.State)
        ' A closed cursor reports no fields as well as the closed state.
        Assert.Equal(0, c.FieldCount)
    End Sub

    <Fact>
    Public Sub CursorEditsItsTable()
        ' The trace runs as follows. Row 4 is added. MoveFirst then renames id 1. MoveNext reaches
        ' id 2, which is deleted. A plain Requery then holds 3 rows, still headed by "first". A
        ' reopen re-sorts, so MoveLast lands on id 4.
        Dim c As clsCursor = db(1).OpenCursor("SELECT id, name FROM items ORDER BY id", dbCursorType.dbCursorTypeKeyset, dbLockType.dbLockTypeOptimistic)
        Assert.True(c.Updatable)
        Assert.True(c("id").KeyColumn And c("id").Updatable)
        c.AddNew()
        c("id").Value = 4
        c("name").Value = "four"
        c.Update()
        c.MoveFirst()
        c("name").Value = "first"
        c.Update()
        c.MoveNext()
        c.Delete()
        c.Requery()
        Assert.Equal(3, c.RecordCount)
        Assert.Equal("first", c("name").Value)
        c.Requery(WithReopen:=True)
        c.MoveLast()
        Assert.Equal("four", c("name").Value)
        ' PostgreSQL's count(*) is bigint, so it arrives as Long and the literal needs the L
        ' suffix.
        Assert.Equal(0L, Scalar("SELECT count(*) FROM items WHERE id = 2"))
    End Sub

    <Fact>
    Public Sub ReadOnlyCursorRefusesAnEdit()
        Dim c As clsCursor = db(1).OpenCursor("SELECT id, name FROM items")
        Assert.False(c.Updatable)
        ' The default lock is read-only, so both adding a row and assigning a value must raise.
        Assert.ThrowsAny(Of Exception)(Sub() c.AddNew())
        Assert.ThrowsAny(Of Exception)(Sub() c("name").Value = "x")
    End Sub

    <Fact>
    Public Sub ParamCursorTakesItsValues()
        Dim Params As New colParameters
        Params.Add(New clsParameter With {.Name = "low", .Value = "2"})
        Params.Add(New clsParameter With {.Name = "high", .Value = "9"})
        ' Remove(2) drops the pair whose high is 9, and Copy(2) below holds the replacement, so
        ' the collection counts from 1. Ids 2 to 3 then match two rows, the first "two".
        Params.Remove(2)
        Params.Add(New clsParameter With {.Name = "high", .Value = "3"})
        Dim Copy As colParameters = Nothing
        Params.CopyTo(Copy)
        Assert.Equal(2, Copy.Count)
        Assert.Equal("3", Copy(2).Value)
        Dim c As clsCursor = db(1).OpenParamCursor("SELECT name FROM items WHERE id >= ? AND id <= ? ORDER BY id", Copy)
        Assert.Equal(2, c.RecordCount)
        Assert.Equal("two", c(0).Value)
        Copy.Clear()
        Assert.Equal(0, Copy.Count)
        Sql("DROP SEQUENCE IF EXISTS once", "CREATE SEQUENCE once")
        c = db(1).OpenParamCursor("SELECT nextval('once')", Copy, dbCursorType.dbCursorTypeKeyset, dbLockType.dbLockTypeOptimistic)
        ' A freshly created sequence yields 1 on its first nextval, so 1L shows the statement ran
        ' exactly once when the cursor opened.
        Assert.Equal(1L, c(0).Value)
        Assert.Equal(dbLockType.dbLockTypeOptimistic, c.LockType)
    End Sub

    <Fact>
    Public Sub TransactionsCommitAndRollBack()
        Assert.True(db(1).SupportTransactions)
        db(1).BeginTrans()
        db(1).Execute("UPDATE items SET name = 'kept' WHERE id = 1")
        db(1).CommitTrans()
        db(1).BeginTrans()
        db(1).Execute("DELETE FROM items")
        Dim c As clsCursor = db(1).OpenCursor("SELECT id, name FROM items", dbCursorType.dbCursorTypeKeyset, dbLockType.dbLockTypeOptimistic)
        c.AddNew("id", 7)
        ' The count runs inside the open transaction and sees only the row added by AddNew, so
        ' that insert joined the transaction. The rollback below then restores all three rows and
        ' keeps the committed 'kept'.
        Assert.Equal(1L, db(1).OpenCursor("SELECT count(*) FROM items")(0).Value)
        db(1).RollbackTrans()
        Assert.Equal("kept", Scalar("SELECT name FROM items WHERE id = 1"))
        Assert.Equal(3L, Scalar("SELECT count(*) FROM items"))
    End Sub

    <Fact>
    Public Sub DataSetsHoldTheRows()
        ' FillDataSet and ToDataSet both put their rows in a table named "Main".
        Dim Ds As DataSet = db(1).FillDataSet("SELECT * FROM items ORDER BY id")
        Assert.Equal(3, Ds.Tables("Main").Rows.Count)
        Dim c As clsCursor = db(1).OpenCursor("SELECT name FROM items WHERE id > 1")
        Assert.Equal("two", c.ToDataSet().Tables("Main").Rows(0)("name"))
    End Sub

    <Fact>
    Public Sub KeyNamesAreGeneratedAndTested()
        Sql("DROP TABLE IF EXISTS keyed", "CREATE TABLE keyed (id integer PRIMARY KEY, key_name varchar(10))")
        ' An empty table yields "1". With key names '2' and 'x' present, the next expected value
        ' is "3".
        Assert.Equal("1", db.GenerateKeyName("key_name", "id", "keyed"))
        Sql("INSERT INTO keyed VALUES (1, '2'), (2, 'x')")
        Assert.Equal("3", db.GenerateKeyName("key_name", "id", "keyed"))
        ' The spaces and the quote around x are dropped. An empty name gets a generated one. A
        ' name held by another id raises, as does an id that is not a plain value.
        Assert.Equal("x", db.TestKeyName(" x' ", "key_name", "id", "keyed", 10, "2"))
        Assert.Equal("3", db.TestKeyName("", "key_name", "id", "keyed", 10, "2"))
        Assert.Contains("Такой код уже существует!", Assert.ThrowsAny(Of Exception)(Function() db.TestKeyName("x", "key_name", "id", "keyed", 10, "1")).Message)
        Assert.Contains("Некорректный идентификатор записи!", Assert.ThrowsAny(Of Exception)(Function() db.TestKeyName("x", "key_name", "id", "keyed", 10, "1 or 1=1")).Message)
    End Sub

    <Fact>
    Public Sub SqlTextFollowsTheDbmsDefinitions()
        ' From 2024-03-05 14:07:09, the date forms drop the time and the timestamp forms keep it
        ' to the second.
        Dim Day As New Date(2024, 3, 5, 14, 7, 9)
        Assert.Equal("DATE '2024-03-05'", DateToInsert(Day, db))
        Assert.Equal("DATE '2024-03-05'", DateToWhere("2024-03-05", db))
        Assert.Equal("TIMESTAMP '2024-03-05 14:07:09'", DateTimeToInsert(Day, db))
        Assert.Equal("TIMESTAMP '2024-03-05 14:07:09'", DateTimeToWhere(Day, db))
        Assert.Equal("Null", DateToInsert(EmptyDate, db))
        Assert.Equal("TO_DATE(code, 'YYYY-MM-DD')", SqlConvertFunction("code", dbColumnType.dbColumnTypeVarChar, dbColumnType.dbColumnTypeDate, db))
        Assert.Equal("TO_CHAR(made, 'YYYY-MM-DD')", SqlConvertFunction("made", dbColumnType.dbColumnTypeDate, dbColumnType.dbColumnTypeChar, db))
        Assert.Equal("CAST(code AS INTEGER)", SqlConvertFunction("code", dbColumnType.dbColumnTypeVarChar, dbColumnType.dbColumnTypeInteger, db))
        Dim Sql As String = "SELECT " & SqlConvertFunction("made", dbColumnType.dbColumnTypeDate, dbColumnType.dbColumnTypeChar, db) &
            " " & db.ConcatOperator & " name FROM items WHERE made = " & DateToWhere(New Date(2024, 1, 31), db)
        ' made for id 1 is 2024-01-31, so TO_CHAR gives "2024-01-31" and the concatenation with
        ' name gives "2024-01-31one".
        Assert.Equal("2024-01-31one", db(1).OpenCursor(Sql)(0).Value)
    End Sub

    <Fact>
    Public Sub HelpersFindRowsAndTables()
        Dim c As clsCursor = db(1).OpenCursor("SELECT * FROM items ORDER BY id")
        ' A hit leaves the cursor on the matching row, here id 2.
        Assert.True(FindInResultset(c, "name", "two"))
        Assert.Equal(2, c("id").Value)
        Assert.False(FindInResultset(c, 1, "none"))
        ' A miss searched by ordinal leaves the cursor on the last row, position 3, not EOF, which
        ' would read -3.
        Assert.Equal(3, c.AbsolutePosition)
        Assert.ThrowsAny(Of Exception)(Function() FindInResultset(c, 1.5, "x"))
        Assert.True(IsTableExist("items", db))
        Assert.False(IsTableExist("no_such_table", db))
        ' The text is trimmed, its quote doubled and the result quoted; the decimal comma becomes
        ' a point; 2024 is a leap year, so February ends on the 29th.
        Assert.Equal("'it''s'", StringToNull(" it's "))
        Assert.Equal("12.5", NumericToNull("12,5"))
        Assert.Equal(29, LastDayOfTheMonth(New Date(2024, 2, 10)))
        ' RoundToTop takes 2.341 up to 2.35, and RoundToBottom takes -2.341 down to -2.35, both to
        ' two decimals.
        Assert.Equal(2.35, RoundToTop(2.341, 2))
        Assert.Equal(-2.35, RoundToBottom(-2.341, 2))
    End Sub
End Class
