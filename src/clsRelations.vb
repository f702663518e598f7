Option Explicit On
Imports VB = Microsoft.VisualBasic
<System.Runtime.InteropServices.ProgId("clsRelations_NET.clsRelations")> Public Class clsRelations

    ''' <summary>
    ''' Every query and command in this class goes through mRoot(1), so SetRootObj must be called
    ''' before any other method.
    ''' </summary>
    Private mRoot As clsDB

    Friend Sub SetRootObj(ByRef It As clsDB)
        mRoot = It
    End Sub

    Public Sub ChangeAndPackId(ByVal TableName As String, ByVal StartId As Integer, ByVal KeyName As String)
        'менять и упаковать Ид'шники

        On Error GoTo err_
        Dim crs1 As clsCursor
        Dim crs2 As clsCursor
        Dim StartCount As Integer

        TableName = LCase(Trim(TableName))
        ' StartCount is the next id to fill. It only grows, advancing past ids that are already in
        ' place and past each candidate that has been tried.
        StartCount = StartId

        crs1 = mRoot(1).OpenCursor("SELECT * from " & TableName & " ORDER BY " & IdField(TableName), dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)

        Do Until crs1.EOF
            ' A row counts as already packed when its id is at least StartId and either falls
            ' inside StartId plus the row count or is not above StartCount. Example: StartId 1
            ' with ids 1, 2 and 5 gives a row count of 3. Ids 1 and 2 pass and push StartCount to
            ' 3. Id 5 fails both tests, so it is moved to 3.
            If (crs1(IdField(TableName)).Value >= StartId _
                And (crs1(IdField(TableName)).Value < (StartId + crs1.RecordCount) Or crs1(IdField(TableName)).Value <= StartCount)) Then
                If crs1(IdField(TableName)).Value = StartCount Then
                    StartCount = StartCount + 1
                End If
                crs1.MoveNext()
            Else
                ' Checks whether the candidate id StartCount is free. If it is taken, crs1 is not
                ' advanced, so the same row is tried again with the next candidate.
                crs2 = mRoot.Item(1).OpenCursor("SELECT " & IdField(TableName) & " from " & TableName & " WHERE " & IdField(TableName) & "=" & StartCount, dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)
                If crs2.EOF And crs2.BOF Then
                    ' From here until the commit, an error jumps to err2_, which rolls back and
                    ' then falls through to the common cleanup at err_.
                    On Error GoTo err2_
                    mRoot(1).BeginTrans()
                    Dim fld As ADODB.Field
                    Dim s As String

                    s = ""

                    ' Builds a SELECT list with one entry per column. The id column gets the new
                    ' id literal, the KeyName column gets its current value as a quoted literal,
                    ' and every other column is copied by name.
                    For Each fld In crs1.GetNativeObject.Fields 'заполняем список полей таблицы в строку
                        If Len(s) > 0 Then s = s & ","
                        If fld.Name = IdField(TableName) Then
                            s = s & StartCount
                        ElseIf fld.Name = KeyName Then
                            s = s & "'" & fld.Value & "'"
                        Else
                            s = s & fld.Name
                        End If
                    Next

                    ' The key column of the old row is blanked before the copy is inserted. The
                    ' copy still carries the original key, because s was built from values read
                    ' earlier.
                    If Len(KeyName) > 0 Then
                        'обновляем, так как данные изменились
                        mRoot.Item(1).Execute("UPDATE " & TableName & " SET " & KeyName & "=' ' WHERE " & IdField(TableName) & "=" & crs1(IdField(TableName)).Value, 0, False)

                    End If

                    mRoot.Item(1).Execute("INSERT INTO " & TableName & " SELECT " & s & " FROM " & TableName & " WHERE " & IdField(TableName) & "=" & crs1(IdField(TableName)).Value, 0, False)

                    ' Repoints referencing rows to the new id. ReplaceID also deletes the old row,
                    ' so the delete that follows repeats that step.
                    ReplaceID(TableName, crs1(IdField(TableName)).Value, StartCount)

                    mRoot.Item(1).Execute("Delete FROM " & TableName & " WHERE " & IdField(TableName) & "=" & crs1(IdField(TableName)).Value, 0, False)
                    mRoot(1).CommitTrans()
                    On Error GoTo err_

                    crs1.MoveNext()

                End If

                ' DoEvents lets the Windows Forms message loop run during a long pass. StartCount
                ' then moves on whether or not the candidate was used.
                System.Windows.Forms.Application.DoEvents()
                StartCount = StartCount + 1
                crs2.CloseCursor()
            End If

            System.Windows.Forms.Application.DoEvents()

        Loop
        crs1.CloseCursor()
        Exit Sub
err2_:
        mRoot(1).RollbackTrans()
err_:
        If TypeName(crs1) <> "Nothing" Then
            crs1.CloseCursor()
        End If
        If TypeName(crs2) <> "Nothing" Then
            crs2.CloseCursor()
        End If
        ' Whatever error occurred, the caller receives this one generic error, and the original
        ' description is dropped.
        Err.Raise(vbObjectError + 1, , "Ошибка при упаковке таблиц!")

    End Sub

    ''' <summary>
    ''' KeyFieldValue is inserted into the UPDATE as raw SQL text, which is why its default already
    ''' carries its own quotes.
    ''' </summary>
    Public Sub ChangeId(ByVal TableName As String, ByVal OldId As Object, ByVal NewId As Object, Optional ByVal KeyField As String = "key_name", Optional ByVal KeyFieldValue As String = "' '")
        On Error GoTo err_
        Dim crs As clsCursor
        Dim s As String
        Dim fld As ADODB.Field

        TableName = LCase(Trim(TableName))


        crs = mRoot.Item(1).OpenCursor("SELECT " & IdField(TableName) & " from " & TableName & " WHERE " & IdField(TableName) & "=" & NewId, dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)

        ' The change goes ahead only when no row already has NewId. The row is copied under NewId,
        ' references are moved, and then the old row is removed, all in one transaction.
        If crs.EOF And crs.BOF Then
            crs.CloseCursor()
            crs = mRoot.Item(1).OpenCursor("SELECT * from " & TableName & " WHERE " & IdField(TableName) & "=" & OldId, dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)

            On Error GoTo err2_
            mRoot(1).BeginTrans()

            s = ""

            ' The copy keeps the original key value, because the values are read from this cursor
            ' before the UPDATE below blanks the key on the old row.
            For Each fld In crs.GetNativeObject.Fields 'заполняем список полей таблицы в строку
                If Len(s) > 0 Then s = s & ","

                If fld.Name = IdField(TableName) Then
                    s = s & NewId
                ElseIf fld.Name = KeyField Then
                    s = s & "'" & fld.Value & "'"
                Else
                    s = s & fld.Name
                End If
            Next

            mRoot.Item(1).Execute("UPDATE " & TableName & " SET " & KeyField & "=" & KeyFieldValue & " WHERE " & IdField(TableName) & "=" & OldId, 0, False)
            mRoot.Item(1).Execute("INSERT INTO " & TableName & " SELECT " & s & " FROM " & TableName & " WHERE " & IdField(TableName) & "=" & OldId, 0, False)

            ReplaceID(TableName, OldId, NewId)

            mRoot.Item(1).Execute("Delete FROM " & TableName & " WHERE " & IdField(TableName) & "=" & OldId, 0, False)

            mRoot(1).CommitTrans()
        Else
            crs.CloseCursor()
            ' While On Error GoTo err_ is active, this raise is caught by err_, so the caller sees
            ' the generic change-id message with this text appended.
            Err.Raise(vbObjectError + 1, , "Строка с таким ИДом уже существует!")
        End If
        crs.CloseCursor()
        Exit Sub
err2_:
        mRoot(1).RollbackTrans()
err_:
        ' The description is saved before the cursor is closed, so the re-raised message carries
        ' the underlying cause.
        GlobDef.strErrDesc = Err.Description
        If TypeName(crs) <> "Nothing" Then
            crs.CloseCursor()
        End If
        Err.Raise(vbObjectError + 1, , "Ошибка при смене ида!" & GlobDef.strErrDesc)
    End Sub

    Public Function FillRelations(ByVal TableName As String, Optional ByVal ForChange As Boolean = True, Optional ByVal ForChangeId As Boolean = False) As colRelations
        'Вернуть список таблиц со связями и ключевым полем таблицы

        Dim rs As clsCursor
        Dim col As colRelations
        Dim rel As clsRelation

        col = New colRelations
        TableName = LCase(Trim(TableName))

        ' related_tables links a referencing table (tables2, through id_table) to the referenced
        ' table (tables, through id_rel_table). With ForChangeId true there is no for_change
        ' filter. With only ForChange true, for_change must be 0 or 1. With both false, only
        ' for_change 0 rows are used.
        rs = mRoot(1).OpenCursor("SELECT related_tables.field_name, related_tables.is_field_numeric, tables2.table_name, related_tables.sql_code FROM related_tables, tables as tables,tables as tables2 WHERE tables.table_name = '" & Replace(TableName, "'", "''") & "' AND tables.id = related_tables.id_rel_table AND tables2.id = related_tables.id_table " & IIf(ForChange Or ForChangeId, IIf(ForChangeId, "", " AND ((related_tables.for_change = 0) OR (related_tables.for_change = 1)) "), " AND related_tables.for_change = 0 "), dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)

        Do Until rs.EOF
            rel = New clsRelation

            rel.RelationTableName = rs("table_name").Value
            rel.RelationField = rs("field_name").Value
            ' is_field_numeric is turned into a number with Val, so any nonzero value marks the
            ' column as numeric.
            rel.IsFieldNumeric = (Val(rs("is_field_numeric").Value) <> 0)
            rel.SQL = NullToString(rs("sql_code").Value)

            col.Add(rel)

            rs.MoveNext()
        Loop
        rs.CloseCursor()
        FillRelations = col
    End Function

    ''' <summary>
    ''' Returns True as soon as any related table has at least one row whose link column equals id.
    ''' It stops at the first match.
    ''' </summary>
    Public Function FindRelations(ByVal TableName As String, ByVal id As Object, Optional ByVal ForChange As Boolean = True, Optional ByVal ForChangeId As Boolean = False) As Boolean
        'поиск связей

        On Error GoTo err_
        Dim rs As clsCursor
        Dim rel As clsRelation
        Dim fRel As Boolean
        Dim col As colRelations

        TableName = LCase(Trim(TableName))
        fRel = False

        col = FillRelations(TableName, ForChange, ForChangeId)

        For Each rel In col

            If rel.IsFieldNumeric Then
                ' Numeric link columns get the id bare. Text columns get it quoted, with
                ' apostrophes doubled.
                rs = mRoot.Item(1).OpenCursor("select count(*) as cnt from " & rel.RelationTableName & " where " & rel.RelationField & "=" & id & ";", dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)
            Else
                rs = mRoot.Item(1).OpenCursor("select count(*) as cnt from " & rel.RelationTableName & " where " & rel.RelationField & "='" & Replace(id & "", "'", "''") & "';", dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)
            End If

            ' The count is used as a Boolean, so any nonzero count means a reference exists.
            If NullToNumeric(rs("cnt").Value) Then
                rs.CloseCursor()
                fRel = True
                Exit For
            End If
            rs.CloseCursor()
            System.Windows.Forms.Application.DoEvents()
        Next
        FindRelations = fRel
        Exit Function
err_:
        If TypeName(rs) <> "Nothing" Then
            rs.CloseCursor()
        End If
        Err.Raise(vbObjectError + 1, , "Ошибка при поиске связей!")
    End Function

    ''' <summary>
    ''' Each call runs its own lookup query, and the callers above call it many times per row. It
    ''' returns Nothing when the table is not registered in tables.
    ''' </summary>
    Public Overloads Function IdField(ByVal TableName As String) As String
        'ид'шник таблицы

        Dim rs As clsCursor

        IdField = Nothing
        TableName = LCase(Trim(TableName))

        rs = mRoot.Item(1).OpenCursor("SELECT tables.id_field_name FROM tables WHERE tables.table_name = '" & Replace(TableName, "'", "''") & "'", dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)
        If Not rs.EOF Then
            IdField = rs("id_field_name").Value
        End If
        rs.CloseCursor()

    End Function

    Public Sub ReplaceID(ByVal TableName As String, ByVal OldId As Object, ByVal NewId As Object, Optional ByVal ForChange As Boolean = True)
        'заменяем старый ид на новые

        Dim col As colRelations
        Dim rel As clsRelation

        ' ForChangeId is passed as True, so every relation row for the table is used whatever
        ' ForChange is.
        col = FillRelations(TableName, ForChange, True)
        For Each rel In col
            If rel.IsFieldNumeric Then
                mRoot.Item(1).Execute("Update " & rel.RelationTableName & " SET " & rel.RelationField & "=" & NewId & " WHERE " & rel.RelationField & "=" & OldId, 0, False)
            Else
                mRoot.Item(1).Execute("Update " & rel.RelationTableName & " SET " & rel.RelationField & "='" & Replace(NewId & "", "'", "''") & "' WHERE " & rel.RelationField & "='" & Replace(OldId & "", "'", "''") & "'", 0, False)
            End If
            System.Windows.Forms.Application.DoEvents()
        Next

        ' Deletes the row with OldId from the table itself after its references are moved, so a
        ' caller does not need a separate delete.
        mRoot.Item(1).Execute("DELETE FROM " & TableName & " WHERE " & IdField(TableName) & "=" & OldId, 0, False)

    End Sub

    ''' <summary>
    ''' Only code in this assembly can create the object, and it must then call SetRootObj.
    ''' </summary>
    Friend Sub New()
    End Sub

End Class
