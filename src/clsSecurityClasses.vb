Imports ADODB

''' <summary>
''' Catalogue of secured classes and their privileges, kept in database tables. Reads go through
''' cursors or a name-keyed cache, and writes need the current user to be in the administrator
''' group.
''' </summary>
<System.Runtime.InteropServices.ProgId("clsSecurityClasses_NET.clsSecurityClasses")> _
Public Class clsSecurityClasses
#Region "Приватные переменные"
    ''' <summary>
    ''' Holds clsSecurityClass items keyed by Name. It is Nothing until the first Retrieve or any
    ''' write, and every successful write rebuilds it through RefreshCache.
    ''' </summary>
    Dim cache                       As Collection
    
    ''' <summary>
    ''' Database wrapper set by Initialize. Every query and transaction in the class goes through
    ''' p_db(1).
    ''' </summary>
    Dim p_db As clsDB
    ''' <summary>
    ''' Security manager set by Initialize. It is read only for the current user's group status in
    ''' the administrator checks.
    ''' </summary>
    Dim p_sm As clsSecurityManager
#End Region

    ''' <summary>
    ''' Copied from the security manager in Initialize. While False, list methods return
    ''' EmptyResultset, Retrieve methods return blank objects, and writes return without doing
    ''' anything.
    ''' </summary>
    Public InUse As Boolean

    '-r  Коллекция объектов безопасности
    Public Function List() As clsCursor
        If Not InUse Then
            List = EmptyResultset
            Exit Function
        End If
        On Error GoTo err_
        Dim s As String

        s = "SELECT * FROM classes_list"

        ' Static read-only cursor, so the caller can scroll the whole list. Any error is raised
        ' again with its original number and a prefix added to the text.
        List = p_db(1).OpenCursor(s, dbCursorType.dbCursorTypeStatic, dbLockType.dbLockTypeReadOnly, False)
        Exit Function
err_:
         Err.Raise(Err.Number, , "Список Объектов Безопасности - " & Err.Description)
    End Function
    
    Public Function ListPrivileges(Optional ByVal IdSecure As Int16 = 0, Optional ByVal FilterString As String = Nothing) As clsCursor
        If Not InUse Then
            ListPrivileges = EmptyResultset
            Exit Function
        End If
        On Error GoTo err_
        
        Dim s As String

        s = "SELECT * FROM privileges_list"
        ' Zero or a negative IdSecure means no class filter. For example, IdSecure=3 with
        ' FilterString "base_privilege=2" gives "SELECT * FROM privileges_list WHERE id_secure=3
        ' AND base_privilege=2".
        If IdSecure > 0 Then
            s = s & " WHERE id_secure=" & IdSecure
            ' FilterString is pasted into the WHERE clause as raw SQL text. Len of Nothing is 0,
            ' so the default value adds no clause.
            If Len(FilterString) > 0 Then
                s = s & " AND " & FilterString
            End If
        ElseIf Len(FilterString) > 0 Then
            s = s & " WHERE " & FilterString
        End If

        ListPrivileges = p_db(1).OpenCursor(s, dbCursorType.dbCursorTypeStatic, dbLockType.dbLockTypeReadOnly, False)
        Exit Function
err_:
         Err.Raise(Err.Number, , "Список привилегий защищаемых класов - " & Err.Description)
    End Function

    Public Function ListFromSecure() As clsCursor
        If Not InUse Then
            ListFromSecure = EmptyResultset
            Exit Function
        End If
        On Error GoTo err_
        Dim s As String

        ' Reads the same view that RefreshCache loads into the cache, but returns it as a
        ' scrollable cursor.
        s = "SELECT * FROM secv_secure_classes_Attributes;"
        ListFromSecure = p_db(1).OpenCursor(s, dbCursorType.dbCursorTypeStatic, dbLockType.dbLockTypeReadOnly, False)
        Exit Function
err_:
         Err.Raise(Err.Number, , "Защищаемые классы - " & Err.Description)
    End Function

    Public Function Retrieve(ByVal id_or_name As Object) As clsSecurityClass
        Dim i                       As Int16
        Dim found                   As Boolean
        Dim item                    As clsSecurityClass

        ' The blank object is what callers get while InUse is False. Otherwise it is replaced by a
        ' cached item or the call raises.
        Retrieve = New clsSecurityClass
        If Not InUse Then Exit Function
        On Error GoTo err_

        ' Loads the cache lazily on the first lookup. Later writes keep it current by calling
        ' RefreshCache.
        If TypeName(cache) = "Nothing" Then
            RefreshCache()
        End If

        If VarType(id_or_name) = vbString Then

            ' The cache is keyed by Name, so a string is looked up by name. An unknown name makes
            ' the Collection raise, and err_ passes that on with the prefix.
            Retrieve = cache(CStr(id_or_name))

        ElseIf TypeName(id_or_name) = "Short" Or TypeName(id_or_name) = "Integer" Or TypeName(id_or_name) = "Long" Then
            
            found = False
            ' i is Int16, so a numeric argument above 32767 raises an overflow here before any
            ' search happens.
            i = id_or_name

            ' Ids are not cache keys, so a lookup by id is a linear scan that stops at the first
            ' match.
            For Each item In cache
                If item.Id = i Then
                    found = True
                    Retrieve = item
                    Exit For
                End If
            Next

            If Not found Then
                Err.Raise(vbObjectError + 1, , "Класс с идентификатором " & id_or_name & " не описан в таблице Secure_Classes")
                Exit Function
            End If

        Else

            Err.Raise(vbObjectError + 1, , "Неверный тип параметра id_or_name")
            Exit Function

        End If

        Exit Function
err_:
        ' The explicit raises above also land here because the handler is active. Their messages
        ' therefore reach the caller with the "Защищаемые классы - " prefix.
        Err.Raise(Err.Number, , "Защищаемые классы - " & Err.Description)
    End Function

    ''' <summary>
    ''' Builds a privilege from two queries. The first fills the scalar fields from privileges_list,
    ''' and the second fills IdsList from objects_lists.
    ''' </summary>
    Public Function RetrievePrivilege(ByVal Id As Integer) As clsPrivilege
        Dim rs As clsCursor
        Dim s As String
        RetrievePrivilege = New clsPrivilege
        If Not InUse Then Exit Function

On Error GoTo err_

        s = "SELECT * FROM privileges_list WHERE id_privilege=" & Id
On Error GoTo err_

        rs = p_db(1).OpenCursor(s, dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)
        ' If no row matches Id, the returned object keeps its defaults, but the objects_lists
        ' query below still runs.
        If (Not rs.EOF) And (Not rs.BOF) Then
            With RetrievePrivilege
                .Id = rs!id_privilege.Value
                .IdSecure = rs!id_secure.Value
                .AccessCharacter = rs!access_character.Value
                .BasePrivilege = rs!base_privilege.Value
                .Name = rs!name.Value
            End With
        End If
        rs.CloseCursor()

        s = "SELECT id_object FROM objects_lists WHERE id_privilege=" & Id
        rs = p_db(1).OpenCursor(s, dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)
        Do While Not rs.EOF
            ' Each id_object is added with itself as both value and key.
            RetrievePrivilege.IdsList.Add(rs!id_object.Value, rs!id_object.Value)
            rs.MoveNext()
        Loop
        rs.CloseCursor()

        Exit Function
err_:
        ' The error number and text are saved before CloseCursor runs, so the close call cannot
        ' replace them before they are raised again.
        GlobDef.lngErrNumber = Err.Number
        GlobDef.strErrDesc = Err.Description
        If Not TypeName(rs) = "Nothing" Then
            rs.CloseCursor()
        End If
        Err.Raise(GlobDef.lngErrNumber, , "Привилегии - " & GlobDef.strErrDesc)

    End Function

    Private Sub RefreshCache()
        If Not InUse Then Exit Sub
        On Error GoTo err_

        Dim rs As clsCursor
        Dim s As String
        Dim item As clsSecurityClass

        ' The old cache is dropped before the read. If the read fails, the cache holds only the
        ' rows loaded so far.
        cache = New Collection

        s = "SELECT * FROM secv_secure_classes_Attributes;"

        rs = p_db(1).OpenCursor(s, dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)
        Do While Not rs.EOF
            item = New clsSecurityClass
            With item
                .Id = rs!id_class.Value
                .Name = rs!name.Value
                .Description = NullToString(rs!description.Value)
                .TableName = rs!table_name.Value
                .IdFieldName = rs!id_field_name.Value
            End With

            ' Rows are keyed by Name, so a second row with the same name makes Collection.Add
            ' raise.
            cache.Add(item, item.Name)
            rs.MoveNext()
        Loop
        rs.CloseCursor()

        Exit Sub
err_:
         Err.Raise(Err.Number, , "Защищаемые классы - " & Err.Description)
    End Sub

    Public Sub AddNew(ByRef It As clsSecurityClass)
        If Not InUse Then Exit Sub
        ' The group status is compared with the administrator enum value converted to a string.
        ' This same check opens every public write method.
        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If
        Dim S As String, rs As clsCursor
        ' Test trims the fields of the caller's object in place. A failure is raised before any
        ' handler is set, so that message reaches the caller without a prefix.
        S = Test(It)
        If S <> "OK" Then
            Err.Raise(vbObjectError + 1, , S)
        End If

On Error GoTo err_
        S = "SELECT id_class FROM classes_list " & _
                "WHERE id_class=(SELECT max(id_class) FROM classes_list)"

        rs = p_db(1).OpenCursor(S, dbCursorType.dbCursorTypeKeyset, dbLockType.dbLockTypeOptimistic, False)
        rs.Edit()
        ' The new id is the current maximum plus one. An empty table gives 0+1=1, and a maximum of
        ' 7 gives 8. The value is written back into the caller's It.Id.
        It.Id = If(rs.EOF, 0, NullToNumeric(rs!id_class.Value)) + 1
        ' Single quotes in the text fields are doubled for SQL. current_id always starts as Null.
        S = "INSERT INTO classes_list (id_class,name,description,table_name, id_field_name, current_id)" & _
            " VALUES (" & It.Id & ",'" & Replace(It.Name, "'", "''") & "','" & Replace(It.Description, "'", "''") & "','" & Replace(It.TableName, "'", "''") & _
            "','" & Replace(It.IdFieldName, "'", "''") & "',Null)"

        p_db(1).Execute(S, 0, False)
        rs.CloseCursor()

        ' Registers the new class in secure_classes. This needs It.Id to be a Short, Integer or
        ' Long, or AddNewInSecure raises. The cache is then reloaded again.
        AddNewInSecure(It.Id)
        RefreshCache()

        Exit Sub
err_:
        If Not TypeName(rs) = "Nothing" Then
            rs.CloseCursor()
        End If
        Err.Raise(Err.Number, , "Добавление Объекта безопасности - " & Err.Description)

    End Sub

    Public Sub AddNewPrivilege(ByRef It As clsPrivilege)
        If Not InUse Then Exit Sub
        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If
        Dim S As String, rs As clsCursor, Id As Object
        S = TestPrivilege(It)
        If S <> "OK" Then
            Err.Raise(vbObjectError + 1, , S)
        End If
        
On Error GoTo err_
        S = "SELECT id_privilege FROM privileges_list " & _
                "WHERE id_privilege=(SELECT max(id_privilege) FROM privileges_list)"
        rs = p_db(1).OpenCursor(S, dbCursorType.dbCursorTypeKeyset, dbLockType.dbLockTypeOptimistic, False)
        rs.Edit()
        ' The id is chosen the same way as in AddNew: max(id_privilege)+1, or 1 for an empty
        ' table. The value is written back into the caller's object.
        It.Id = If(rs.EOF, 0, NullToNumeric(rs!id_privilege.Value)) + 1
        S = "INSERT INTO privileges_list (id_privilege, id_secure, base_privilege, name, access_character)" & _
            " VALUES (" & It.Id & "," & It.IdSecure & "," & It.BasePrivilege & ",'" & Replace(It.Name, "'", "''") & _
                "'," & It.AccessCharacter & ")"
        p_db(1).Execute(S, 0, False)
        rs.CloseCursor()
        ' Object-id rows are written only for list privileges. TestPrivilege has already ensured
        ' that a list privilege has a non-empty IdsList and that other privileges have none.
        If It.BasePrivilege = BasePrivilege.secObjectList Then
            For Each Id In It.IdsList
                S = "INSERT INTO objects_lists (id_privilege, id_object) VALUES (" & It.Id & ", " & Id & ");"
                p_db(1).Execute(S, 0, False)
            Next
        End If

        Exit Sub
err_:
        If Not TypeName(rs) = "Nothing" Then
            rs.CloseCursor()
        End If
        Err.Raise(Err.Number, , "Добавление привилегии - " & Err.Description)

    End Sub

    Public Sub Delete(ByVal Id As Integer)
        If Not InUse Then Exit Sub
        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If
        Dim S$
        
On Error GoTo err_
        
        ' Removes the class's privileges, their rights and object lists, and its secure_classes
        ' row in a transaction of its own. This happens before the classes_list row is deleted,
        ' which runs outside that transaction.
        DeleteIdSecure(Id, True)

        S = "DELETE FROM classes_list WHERE id_class=" & Id
        p_db(1).Execute(S, 0, False)
        RefreshCache()

        Exit Sub
err_:
        Err.Raise(Err.Number, , "Добавление Объекта безопасности - " & Err.Description)

    End Sub

    Public Sub Update(ByRef It As clsSecurityClass)
        If Not InUse Then Exit Sub
        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If
        Dim S$
        S = Test(It)
        If S <> "OK" Then
            Err.Raise(vbObjectError + 1, , S)
        End If

On Error GoTo err_
        ' The description is inserted through StringToNull, while the other text fields are quoted
        ' here with their quotes doubled.
        S = "UPDATE classes_list SET name='" & Replace(It.Name, "'", "''") & "', description=" & StringToNull(It.Description) & _
             ", table_name='" & Replace(It.TableName, "'", "''") & "', id_field_name='" & Replace(It.IdFieldName, "'", "''") & "' WHERE id_class=" & It.Id
        p_db(1).Execute(S, 0, False)
        RefreshCache()

        Exit Sub
err_:
        Err.Raise(Err.Number, , "Изменение Объекта безопасности - " & Err.Description)

    End Sub

    Public Sub UpdatePrivilege(ByRef It As clsPrivilege)
        If Not InUse Then Exit Sub
        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If
        Dim S$, Value
        S = TestPrivilege(It)
        If S <> "OK" Then
            Err.Raise(vbObjectError + 1, , S)
        End If

On Error GoTo err_
        ' The update, the removal of the old object list and the insert of the new list succeed or
        ' roll back together.
        p_db(1).BeginTrans()
        S = "UPDATE privileges_list SET name='" & Replace(It.Name, "'", "''") & "', id_secure=" & It.IdSecure & _
             ", base_privilege=" & It.BasePrivilege & ", access_character=" & It.AccessCharacter & " WHERE id_privilege=" & It.Id
        p_db(1).Execute(S, 0, False)
        ' The object list is replaced rather than merged. Every old row is deleted, and rows are
        ' inserted again only when the privilege is a list privilege.
        S = "DELETE FROM objects_lists WHERE id_privilege = " & It.Id & ";"
        p_db(1).Execute(S, 0, False)
        If It.BasePrivilege = BasePrivilege.secObjectList Then
            For Each Value In It.IdsList
                S = "INSERT INTO objects_lists (id_privilege, id_object) VALUES (" & It.Id & ", " & Value & ");"
                p_db(1).Execute(S, 0, False)
            Next
        End If
        p_db(1).CommitTrans()

        Exit Sub
err_:
        p_db(1).RollbackTrans()
        Err.Raise(Err.Number, , "Изменение привилегии - " & Err.Description)

    End Sub

    Public Sub DeletePrivilege(ByVal id_privilege As Int32)
        If Not InUse Then Exit Sub
        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If

        ' Zero and negative ids are rejected before any transaction starts.
        If id_privilege <= 0 Then
            Err.Raise(vbObjectError + 1, , "Не указан идентификатор привилегии")
            Exit Sub
        End If
        Dim S As String
On Error GoTo err_
        p_db(1).BeginTrans()

        ' Rows that point at the privilege are deleted before the privileges_list row itself, all
        ' inside one transaction.
        S = "DELETE FROM group_rights WHERE id_privilege = " & id_privilege & ";"
        p_db(1).Execute(S, 0, False)

        S = "DELETE FROM user_rights WHERE id_privilege = " & id_privilege & ";"
        p_db(1).Execute(S, 0, False)

        S = "DELETE FROM objects_lists WHERE id_privilege = " & id_privilege & ";"
        p_db(1).Execute(S, 0, False)

        S = "DELETE FROM privileges_list WHERE id_privilege = " & id_privilege & ";"
        p_db(1).Execute(S, 0, False)
        p_db(1).CommitTrans()

        Exit Sub
err_:
        p_db(1).RollbackTrans()
        Err.Raise(Err.Number, , "Удаление привилегии - " & Err.Description)

    End Sub

    ''' <summary>
    ''' Returns "OK" or the message for the first empty field, checking Name, then TableName, then
    ''' IdFieldName. It trims the caller's fields in place, and an empty Description is accepted.
    ''' </summary>
    Private Function Test(ByRef It As clsSecurityClass) As String
        Test = "OK"
        
        With It
            .Description = Trim(.Description)

            .Name = Trim(.Name)
            If Len(.Name) = 0 Then
                Test = "Некорректное название Объекта безопасности!"
                Exit Function
            End If

            .TableName = Trim(.TableName)
            If Len(.TableName) = 0 Then
                Test = "Некорректное название таблицы Объекта безопасности!"
                Exit Function
            End If

            .IdFieldName = Trim(.IdFieldName)
            If Len(.IdFieldName) = 0 Then
                Test = "Некорректное название ключевого поля Объекта безопасности!"
                Exit Function
            End If

        End With
    End Function
    ''' <summary>
    ''' Returns "OK" or the first broken rule. On success it may also change the caller's object, by
    ''' forcing AccessCharacter or filling in a generated Name.
    ''' </summary>
    Friend Function TestPrivilege(ByRef It As clsPrivilege) As String
        TestPrivilege = "OK"
        
        With It
            ' Every privilege must belong to a secured class with a positive id.
            If .IdSecure <= 0 Then
                TestPrivilege = "Не указан идентификатор защищаемого класса"
                Exit Function
            End If
            If TypeName(.IdsList) = "Nothing" And .BasePrivilege = BasePrivilege.secObjectList Then
                TestPrivilege = "Недопустимая комбинация атрибутов IdsList и BasePrivilege"
                Exit Function
            End If
            ' A list privilege needs at least one object id, and any other base privilege must
            ' have an empty IdsList.
            If .IdsList.Count = 0 And .BasePrivilege = BasePrivilege.secObjectList Then
                TestPrivilege = "Недопустимая комбинация атрибутов IdsList и BasePrivilege"
                Exit Function
            End If
            If .IdsList.Count > 0 And .BasePrivilege <> BasePrivilege.secObjectList Then
                TestPrivilege = "Недопустимая комбинация атрибутов IdsList и BasePrivilege"
                Exit Function
            End If
            
            ' Only list privileges keep their own AccessCharacter. All others are set to
            ' secAccessAllowed.
            If .BasePrivilege <> BasePrivilege.secObjectList Then
                .AccessCharacter = AccessCharacter.secAccessAllowed
            End If

            .Name = Trim(.Name)
            If Len(.Name) = 0 Then
                ' An empty name is replaced by a generated one. This looks up the class through
                ' Retrieve, which raises if IdSecure is not in the cache.
                .Name = GeneratePrivilegeName(It)
            End If
        End With
    End Function
    Public Function GeneratePrivilegeName(ByRef Privilege As clsPrivilege) As String
        ' Produces "<base privilege text> для <class Description>". For secReadObject this begins
        ' "Чтение объектов для ".
        GeneratePrivilegeName = GetBasePrivilegeDescription(Privilege.BasePrivilege)
        GeneratePrivilegeName = GeneratePrivilegeName & " для " & Retrieve(Privilege.IdSecure).Description
    End Function
    Public Function GetBasePrivilegeDescription(ByVal BasePrivilege As GlobDef.BasePrivilege) As String
        Dim Result As String = Nothing
        ' Returns Nothing when InUse is False or when the value matches none of the cases.
        If Not InUse Then Exit Function
        Select Case BasePrivilege
            Case GlobDef.BasePrivilege.secCreateNewObject
                Result = "Создание новых объектов"
            Case GlobDef.BasePrivilege.secDeleteObject
                Result = "Удаление объектов"
            Case GlobDef.BasePrivilege.secReadObject
                Result = "Чтение объектов"
            Case GlobDef.BasePrivilege.secUpdateObject
                Result = "Редактирование атрибутов"
            Case GlobDef.BasePrivilege.secObjectList
                Result = "Список Объектов"
            Case Else
                Result = Nothing
        End Select
        Return Result
    End Function
    ''r  Изменение таблицы защищаемых классов
    Public Sub AddNewInSecure(ByVal id_or_name As Object)
        ' Accepts a class id, or a class name that is resolved through classes_list, and inserts
        ' that id into secure_classes.
        If Not InUse Then Exit Sub
        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If

On Error GoTo err_

        Dim rs As clsCursor
        Dim id As Short
        Dim s As String

        ' Numeric ids are stored in a Short, so a value above 32767 overflows and goes to err_.
        If TypeName(id_or_name) = "Short" Or TypeName(id_or_name) = "Integer" Or TypeName(id_or_name) = "Long" Then
            id = id_or_name
        ElseIf VarType(id_or_name) = vbString Then
            s = "SELECT id_class AS id_secure FROM classes_list WHERE name = '" & Replace(CStr(id_or_name), "'", "''") & "';"
            rs = p_db(1).OpenCursor(s, dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)

            ' Forward-only cursor, so BOF is False only when the name matched a row.
            If Not rs.BOF Then
                id = rs!id_secure.Value
            Else
                rs.CloseCursor()
                Err.Raise(vbObjectError + 1, , "Класс с именем " & id_or_name & " не описан в таблице Classes")
                Exit Sub
            End If

            rs.CloseCursor()

        Else

            Err.Raise(vbObjectError + 1, , "Неверный тип параметра id_or_name")
            Exit Sub

        End If

        s = "INSERT INTO secure_classes (id_secure) VALUES (" & id & ")"
        p_db(1).Execute(s, 0, False)
        RefreshCache()

        Exit Sub
err_:
         Err.Raise(Err.Number, , "Защищаемые классы - " & Err.Description)
    End Sub
    ''' <summary>
    ''' Resolves the class the same way as AddNewInSecure. With DeleteAll it also removes every
    ''' privilege of the class and the rows that point at them.
    ''' </summary>
    Public Sub DeleteIdSecure(ByVal id_or_name As Object, Optional ByVal DeleteAll As Boolean = False)

        If Not InUse Then Exit Sub
        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If

On Error GoTo err_

        Dim rs As clsCursor
        Dim id As Short
        Dim s As String

        If TypeName(id_or_name) = "Short" Or TypeName(id_or_name) = "Integer" Or TypeName(id_or_name) = "Long" Then
            id = id_or_name
        ElseIf VarType(id_or_name) = vbString Then
            s = "SELECT id_class AS id_secure FROM classes_list WHERE name = '" & Replace(CStr(id_or_name), "'", "''") & "';"
            rs = p_db(1).OpenCursor(s, dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)

            If Not rs.BOF Then
                id = rs!id_secure.Value
            Else
                rs.CloseCursor()
                Err.Raise(vbObjectError + 1, , "Класс с именем " & id_or_name & " не описан в таблице Classes")
                Exit Sub
            End If

            rs.CloseCursor()

        Else

            Err.Raise(vbObjectError + 1, , "Неверный тип параметра id_or_name")
            Exit Sub

        End If

        ' Errors from here on go to err2_, which rolls back and then falls through to err_. Errors
        ' raised earlier skip the rollback because no transaction has started yet.
        On Error GoTo err2_
        p_db(1).BeginTrans()
        ' DeleteAllPrivileges runs inside this transaction, so its deletes roll back together with
        ' the secure_classes delete.
        If DeleteAll Then
            DeleteAllPrivileges(id)
        End If
        s = "DELETE FROM secure_classes WHERE id_secure = "
        s = s & id & ";"
        p_db(1).Execute(s, 0, False)
        p_db(1).CommitTrans()
        RefreshCache()

        Exit Sub
err2_:
        p_db(1).RollbackTrans()
err_:
        Err.Raise(Err.Number, , "Защищаемые классы - " & Err.Description)
    End Sub
    ''' <summary>
    ''' Deletes the class's object lists, user rights and group rights before its privileges. The
    ''' subqueries find those rows through privileges_list, so they would match nothing once
    ''' privileges_list is cleared.
    ''' </summary>
    Private Sub DeleteAllPrivileges(ByVal id_class As Short)
        Dim s As String
On Error GoTo err_
        s = "DELETE FROM objects_lists WHERE id_privilege IN " & _
            "(SELECT id_privilege FROM privileges_list WHERE id_secure = " & id_class & ");"
        p_db(1).Execute(s, 0, False)
        
        s = "DELETE FROM user_rights WHERE id_privilege IN " & _
            "(SELECT id_privilege FROM privileges_list WHERE id_secure = " & id_class & ");"
        p_db(1).Execute(s, 0, False)
        
        s = "DELETE FROM group_rights WHERE id_privilege IN " & _
            "(SELECT id_privilege FROM privileges_list WHERE id_secure = " & id_class & ");"
        p_db(1).Execute(s, 0, False)
        
        ' Str adds a leading space for non-negative numbers, which does not change the SQL.
        s = "DELETE FROM privileges_list WHERE id_secure = " & Str(id_class) & ";"
        p_db(1).Execute(s, 0, False)
        Exit Sub
err_:
        ' When this runs inside DeleteIdSecure, that method adds the same prefix again before
        ' raising.
        Err.Raise(Err.Number, , "Защищаемые классы - " & Err.Description)
    End Sub
    
    ''' <summary>
    ''' Friend, so only this assembly can create the class. It stays inert, with InUse False, until
    ''' Initialize is called.
    ''' </summary>
    Friend Sub New()
        cache = Nothing
        InUse = False
    End Sub
    Friend Function Initialize(ByRef DB As clsDB, ByRef SM As clsSecurityManager) As Boolean
        p_db = DB
        p_sm = SM
        ' InUse is copied from the security manager at this call and does not follow later
        ' changes. Initialize always returns True.
        InUse = SM.InUse
        Initialize = True
    End Function
End Class
