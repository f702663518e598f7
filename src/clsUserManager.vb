Option Strict Off
Option Explicit On

''' <summary>
''' Keeps users (sys_user), their roles (sys_user_roles), groups (user_group) and per-user
''' privileges (user_rights) in the database reached through p_db.Item(1). Every public member
''' except Retrieve returns early, or returns an empty result, while InUse is false. The write
''' methods compare the current profile's group Status string with CStr of the administrator group
''' type. MoveUserBetweenGroups has no check of its own and relies on the two methods it calls.
''' </summary>
<System.Runtime.InteropServices.ProgId("clsUserManager_NET.clsUserManager")> Public Class clsUserManager
    ''' <summary>
    ''' Set only by Initialize. All SQL runs on its Item(1) connection, and its IdDepart decides
    ''' which role row Retrieve reads.
    ''' </summary>
    Private p_db As clsDB
    ''' <summary>
    ''' Supplies CurrentUserProfile. Its group Status gates the writes and the role and group
    ''' listings, and its group Id blocks exclusions in ExcludeUserFromGroup.
    ''' </summary>
    Private p_sm As clsSecurityManager
    ''' <summary>
    ''' False after New and copied from the security manager by Initialize, so nothing touches the
    ''' database until Initialize has run with a manager whose InUse is true.
    ''' </summary>
    Public InUse As Boolean

    ''' <summary>
    ''' User is ByRef, so the caller sees the trimmed names, the clamped id_group and the Id
    ''' assigned here after a successful insert.
    ''' </summary>
    Public Sub AddNew(ByRef User As clsUser)
        If Not InUse Then Exit Sub
        Dim sql_query As String
        Dim cursor As clsCursor

        ' The rights check runs before On Error is set, so this error and the validation errors
        ' below reach the caller without the prefix that ErrHandler adds.
        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If

        'проверка данных пользователя
        With User
            ' The trimmed value is written back into the caller's object and is also what gets
            ' inserted.
            .user_name = Trim(.user_name)
            If Len(.user_name) = 0 Then
                Err.Raise(vbObjectError + 1, , "Не указано системное имя пользователя")
                Exit Sub
            End If

            .full_name = Trim(.full_name)
            If Len(.full_name) = 0 Then
                Err.Raise(vbObjectError + 1, , "Не указано имя пользователя")
                Exit Sub
            End If
            If .id_group < 0 Then .id_group = 0
        End With

        On Error GoTo ErrHandler

        'генерация идентификатора записи
        sql_query = "SELECT MAX(id) AS max_id FROM sys_user;"
        ' The new Id is one more than the largest stored id. For example, with a stored maximum of
        ' 7 the user gets Id 8. The Else branch only runs for a cursor with no current row.
        cursor = p_db.Item(1).OpenCursor(sql_query, dbCursorType.dbCursorTypeStatic, dbLockType.dbLockTypeReadOnly, False)
        If Not cursor.EOF And Not cursor.BOF Then
            User.Id = NullToNumeric(cursor("max_id").Value) + 1
        Else
            User.Id = 1
        End If
        ' The cursor is closed before the INSERT, so only one cursor from this method is open on
        ' the connection at a time.
        cursor.CloseCursor()

        'добавление записи в основную БД
        sql_query = "INSERT INTO sys_user (id, user_name, full_name, id_group) VALUES ("
        sql_query = sql_query & User.Id & ", "
        ' Single quotes are doubled so that an apostrophe stays inside the SQL literal: O'Neil is
        ' written as 'O''Neil'.
        sql_query = sql_query & "'" & Replace(User.user_name, "'", "''") & "', "
        sql_query = sql_query & "'" & Replace(User.full_name, "'", "''") & "', "

        If User.id_group <> 0 Then sql_query = sql_query & User.id_group Else sql_query = sql_query & "NULL"
        sql_query = sql_query & ");"
        p_db.Item(1).Execute(sql_query, 0, False)
        Exit Sub

ErrHandler:
        Err.Raise(Err.Number, , "Диспетчер пользователей - " & Err.Description)
    End Sub 'AddNew

    '% AddNewRole: добавление новой роли пользователя
    Public Sub AddNewRole(ByRef UserRole As clsUserRole)
        If Not InUse Then Exit Sub
        Dim sql_query As String


        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на создание новой роли!")
            Exit Sub
        End If

        'проверка
        With UserRole
            ' A department of 0 is allowed. Only the user and the group must be non-zero.
            If .IdUser = 0 Then
                Err.Raise(vbObjectError + 1, , "Не задан пользователь!")
                Exit Sub
            ElseIf .IdGroup = 0 Then
                Err.Raise(vbObjectError + 1, , "Не задана группа!")
                Exit Sub
            End If

        End With


        On Error GoTo ErrHandler
        sql_query = "INSERT INTO sys_user_roles (id_user, id_depart, id_group) VALUES ("
        sql_query = sql_query & UserRole.IdUser & ", "

        ' The department goes through NumericToNull rather than being written as a number.
        ' UpdateRole and DeleteRole later match an IdDepart of 0 with IS NULL.
        sql_query = sql_query & NumericToNull(UserRole.IdDepart) & ", "

        sql_query = sql_query & UserRole.IdGroup & ")"

        p_db.Item(1).Execute(sql_query, 0, False)
        Exit Sub

ErrHandler:
        Err.Raise(Err.Number, , "Диспетчер пользователей - Добавление роли - " & Err.Description)

    End Sub

    '% Update: изменяет запись справочника для i_user
    Public Sub Update(ByRef i_user As clsUser)
        If Not InUse Then Exit Sub
        Dim sql_prefix As String, sql_suffix As String, sql_query As String

        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If

        'проверка данных пользователя
        With i_user
            ' Id is the only key for the WHERE clause, so it must be positive.
            If .Id <= 0 Then
                Err.Raise(vbObjectError + 1, , "Не указан код пользователя")
                Exit Sub
            End If
        End With
        'подготовка частей SQL-преложения
        'для случая, когда меняется системное имя пользователя
        sql_prefix = "UPDATE sys_user SET "
        'если опечатка была исправлена, то меняем системное имя 
        With i_user
            .user_name = Trim(.user_name)
            ' A name that is blank after trimming is left out of the SET list, so the stored value
            ' stays as it was.
            If Len(.user_name) > 0 Then sql_suffix = sql_suffix & ", user_name = '" & Replace(.user_name, "'", "''") & "'"
            .full_name = Trim(.full_name)
            If Len(.full_name) > 0 Then sql_suffix = sql_suffix & ", full_name = '" & Replace(.full_name, "'", "''") & "'"

            ' The group clause is always added. Any id_group of 0 or less clears the stored group
            ' to NULL, so callers must pass the current group to keep it.
            If .id_group > 0 Then sql_suffix = sql_suffix & ", id_group = " & .id_group Else sql_suffix = sql_suffix & ", id_group = NULL"
        End With
        If Len(sql_suffix) = 0 Then Exit Sub

        ' Mid(sql_suffix, 2) drops the leading comma. For example, ", full_name = 'Ann', id_group
        ' = NULL" with Id 5 gives "UPDATE sys_user SET  full_name = 'Ann', id_group = NULL WHERE
        ' id = 5;".
        sql_query = sql_prefix & " " & Mid(sql_suffix, 2) & " WHERE id = " & i_user.Id & ";"

        On Error GoTo ErrHandler
        'теперь собственно изменение записи
        p_db.Item(1).Execute(sql_query, 0, False)
        Exit Sub
ErrHandler:
        Err.Raise(Err.Number, , "Пользователи - " & Err.Description)
    End Sub 'Update

    '% UpdateRole: изменение существующей роли пользователя
    Public Sub UpdateRole(ByRef NewUserRole As clsUserRole, ByRef OldUserRole As clsUserRole)
        Dim sql_query As String


        If Not InUse Then Exit Sub

        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на изменение роли!")
            Exit Sub
        End If

        'проверка
        With NewUserRole
            If .IdUser = 0 Then
                Err.Raise(vbObjectError + 1, , "Не задан пользователь!")
                Exit Sub
            ElseIf .IdGroup = 0 Then
                Err.Raise(vbObjectError + 1, , "Не задана группа!")
                Exit Sub
            End If

        End With

        ' The old role is checked as strictly as the new one because its fields build the WHERE
        ' clause.
        With OldUserRole
            If .IdUser = 0 Then
                Err.Raise(vbObjectError + 1, , "Не задан пользователь!")
                Exit Sub
            ElseIf .IdGroup = 0 Then
                Err.Raise(vbObjectError + 1, , "Не задана группа!")
                Exit Sub
            End If

        End With


        sql_query = "UPDATE sys_user_roles SET "
        With NewUserRole
            sql_query = sql_query & "id_user = " & .IdUser
            sql_query = sql_query & ", id_group = " & .IdGroup
            sql_query = sql_query & ", id_depart=" & NumericToNull(.IdDepart)
        End With

        With OldUserRole
            ' An old department of 0 is matched with IS NULL, since "= NULL" never matches in SQL.
            ' If no row matches, the UPDATE changes nothing and no error is raised here.
            sql_query = sql_query & " Where id_user = " & .IdUser & " And id_group = " & .IdGroup
            If .IdDepart = 0 Then
                sql_query = sql_query & " AND id_depart IS NULL"
            Else
                sql_query = sql_query & " AND id_depart=" & .IdDepart
            End If
        End With


        On Error GoTo ErrHandler
        'теперь собственно изменение записи
        p_db.Item(1).Execute(sql_query, 0, False)

        Exit Sub
ErrHandler:
        Err.Raise(Err.Number, , "Диспетчер пользователей - Изменение роли - " & Err.Description)


    End Sub

    '% Delete: исключение из БД записи с идентификатором Id
    Public Sub Delete(ByVal Id As Short, Optional ByVal without_transaction As Boolean = False)
        If Not InUse Then Exit Sub
        Dim sql_query As String

        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If

        ' Id is a Short, so valid values run from 1 to 32767.
        If Id <= 0 Then
            Err.Raise(vbObjectError + 1, , "Не указан идентификатор пользователя")
            Exit Sub
        End If

        On Error GoTo ErrHandler
        ' A transaction opened here covers all three deletes, so a failure in any of them undoes
        ' the others through ErrHandler.
        If Not without_transaction Then p_db.Item(1).BeginTrans()
        'удаление по коду группы
        sql_query = "DELETE FROM user_rights WHERE id_user = " & CStr(Id) & ";"
        p_db.Item(1).Execute(sql_query, 0, False)
        Dim Params As New colParameters
        Params.Add(New clsParameter With {.Value = Id})
        ' The roles are deleted by binding Id to the ? placeholder. The cursor this call returns
        ' is not stored.
        p_db.Item(1).OpenParamCursor("DELETE FROM sys_user_roles WHERE id_user = ?", Params)
        sql_query = "DELETE FROM sys_user WHERE id = " & CStr(Id) & ";"
        p_db.Item(1).Execute(sql_query, 0, False)
        If Not without_transaction Then p_db.Item(1).CommitTrans()
        Exit Sub
ErrHandler:
        ' Rolls back only when this method opened the transaction. Otherwise it only re-raises the
        ' error with a prefix.
        If Not without_transaction Then p_db.Item(1).RollbackTrans()
        Err.Raise(Err.Number, , "Пользователи - " & Err.Description)
    End Sub 'Delete

    '% DeleteRole: удаление существующей роли пользователя
    Public Sub DeleteRole(ByRef UserRole As clsUserRole)
        If Not InUse Then Exit Sub
        Dim sql_query As String

        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на удаление роли!")
            Exit Sub
        End If


        'проверка
        With UserRole
            If .IdUser = 0 Then
                Err.Raise(vbObjectError + 1, , "Не задан пользователь!")
                Exit Sub
            ElseIf .IdGroup = 0 Then
                Err.Raise(vbObjectError + 1, , "Не задана группа!")
                Exit Sub
            End If
        End With

        On Error GoTo ErrHandler
        'удаление по коду пользователя и коду группы
        sql_query = "DELETE FROM sys_user_roles WHERE id_user = " & CStr(UserRole.IdUser) & " AND id_group = " & CStr(UserRole.IdGroup)

        With UserRole
            If .IdDepart = 0 Then
                sql_query = sql_query & " AND id_depart IS NULL"
            Else
                sql_query = sql_query & " AND id_depart=" & .IdDepart
            End If

        End With


        p_db.Item(1).Execute(sql_query, 0, False)

        Exit Sub
ErrHandler:
        Err.Raise(Err.Number, , "Диспетчер пользователей - Удаление роли " & Err.Description)
    End Sub 'DeleteRole


    '% AddNewGroup: заносит в БД информацию о новой группе
    Public Sub AddNewGroup(ByRef i_group As clsGroup)
        If Not InUse Then Exit Sub
        Dim sql_query As String
        Dim cursor As clsCursor

        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If

        'проверка данных группы
        With i_group
            .Name = Trim(.Name)
            If Len(.Name) = 0 Then
                Err.Raise(vbObjectError + 1, , "Не указано название группы")
                Exit Sub
            End If
        End With

        On Error GoTo ErrHandler

        'генерация идентификатора записи
        sql_query = "SELECT MAX(id) AS max_id FROM user_group;"
        cursor = p_db.Item(1).OpenCursor(sql_query, dbCursorType.dbCursorTypeStatic, dbLockType.dbLockTypeReadOnly, False)
        ' The Else branch is taken only when the cursor is at both EOF and BOF, meaning it has no
        ' rows.
        If Not (cursor.EOF And cursor.BOF) Then
            i_group.Id = NullToNumeric(cursor("max_id").Value) + 1
        Else
            i_group.Id = 1
        End If
        cursor.CloseCursor()

        'добавление записи в основную БД
        sql_query = "INSERT INTO user_group (id, i_name, status) VALUES ("
        sql_query = sql_query & i_group.Id & ", "
        sql_query = sql_query & "'" & Replace(i_group.Name, "'", "''") & "', "
        sql_query = sql_query & CStr(UserGroupType.secUserDefinedGroup) & ");"
        p_db.Item(1).Execute(sql_query, 0, False)
        Exit Sub

ErrHandler:
        Err.Raise(Err.Number, , "Группы пользователей - " & Err.Description)
    End Sub 'AddNewGroup

    '% UpdateGroup: изменяет существующую в БД информацию о группе
    Public Sub UpdateGroup(ByRef i_group As clsGroup)
        If Not InUse Then Exit Sub
        Dim sql_query As String

        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If

        'проверка данных пользователя
        With i_group
            .Name = Trim(.Name)
            If Len(.Name) = 0 Then
                Err.Raise(vbObjectError + 1, , "Не указано новое название группы")
                Exit Sub
            End If
            ' Any Status other than the user-defined type is refused, including the administrator
            ' type, before any SQL runs.
            If .Status <> CStr(UserGroupType.secUserDefinedGroup) Then
                Err.Raise(vbObjectError + 1, , "Новый тип группы указан неверно или попытка предоставить группе административные привилегии")
                Exit Sub
            End If

        End With

        sql_query = "UPDATE user_group SET "
        sql_query = sql_query & "i_name = '" & Replace(i_group.Name, "'", "''") & "' "
        sql_query = sql_query & " WHERE id = " & CStr(i_group.Id) & ";"

        On Error GoTo ErrHandler
        'теперь собственно изменение записи
        p_db.Item(1).Execute(sql_query, 0, False)

        Exit Sub
ErrHandler:
        Err.Raise(Err.Number, , "Группы пользователей - " & Err.Description)
    End Sub 'UpdateGroup

    '% DeleteGroup: исключение из БД записи о группе
    Public Sub DeleteGroup(ByVal Id As Short)
        If Not InUse Then Exit Sub
        Dim sql_query As String

        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If


        If Id <= 0 Then
            Err.Raise(vbObjectError + 1, , "Не указан код группы пользователей")
            Exit Sub
        End If

        'при удалении группа не очищается
        'удаление по коду группы
        sql_query = "DELETE FROM user_group WHERE id = " & CStr(Id) & ";"
        On Error GoTo ErrHandler
        p_db.Item(1).Execute(sql_query, 0, False)

        Exit Sub
ErrHandler:
        Err.Raise(Err.Number, , "Группы пользователей - " & Err.Description)
    End Sub 'DeleteGroup


    '% List: возвращает набор пользователей, имеющих идентификатор группы id_group
    ' Для id_group со значениями больше 0 -- выбираются только пользователи, входящие в
    'группу с идентификатором id_group. Для id_group == 0 -- выбираются только те
    'пользователи, которые не входят ни в одну группу.
    'Замечание: если id_group не указано, то выбираются все пользователи.
    'Замечание: для задания id_group = 0 следует задать eid_NoGroup.
    Public Function List(Optional ByVal id_group As Short = -1, Optional ByVal FilterString As String = vbNullString, Optional ByVal Orderby As String = vbNullString) As clsCursor
        If Not InUse Then
            List = EmptyResultset
            Exit Function
        End If
        Dim sql_query As String
        sql_query = "SELECT id, user_name AS key_name, full_name AS name, id_group FROM sys_user "

        If id_group = -1 Then
            ' With id_group = -1 there is no WHERE yet, so the filter becomes the whole WHERE
            ' clause instead of being joined with AND.
            If Len(FilterString) > 0 Then sql_query = sql_query & " WHERE " & FilterString
        Else
            If id_group = 0 Then
                sql_query = sql_query & "WHERE  id_group IS NULL"
            Else
                sql_query = sql_query & "WHERE id_group = " & id_group
            End If
            If Len(FilterString) > 0 Then sql_query = sql_query & " AND " & FilterString
        End If
        If Len(Orderby) > 0 Then
            sql_query = sql_query & " order by " & Trim(Orderby)
        Else
            ' The default sort uses the user_name column, because the key_name alias is only an
            ' output name.
            sql_query = sql_query & " ORDER BY user_name;"
        End If

        On Error GoTo ErrHandler
        List = p_db.Item(1).OpenCursor(sql_query, dbCursorType.dbCursorTypeStatic, dbLockType.dbLockTypeReadOnly, False)
        Exit Function
ErrHandler:
        Err.Raise(Err.Number, , "Пользователи - " & Err.Description)
    End Function 'List


    '% ListRoles: возвращает роли, причем поля id и key_name принимают одно значение, 
    'параметры id_group,id_user
    Public Function ListRoles(Optional ByVal IdUser As Short = 0, Optional ByVal IdGroup As Short = 0, Optional ByVal IdDepart As Short = -1, _
    Optional ByVal FilterString As String = vbNullString) As clsCursor
        If Not InUse Then
            ListRoles = EmptyResultset
            Exit Function
        End If
        Dim sql_query As String

        ' EmptyResultset is assigned before the error is raised, but since no handler is active
        ' yet, the error goes straight to the caller.
        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            ListRoles = EmptyResultset
            Err.Raise(vbObjectError + 1, , "Нет прав на доступ к справочнику ролей!")
            Exit Function
        End If

        Dim add_where As String, Params As New colParameters
        sql_query = "SELECT id_user AS id, id_user AS key_name, id_group, id_depart FROM sys_user_roles "

        ' A zero IdUser or IdGroup and an IdDepart of -1 filter nothing; IdDepart 0 means no department.
        If IdUser > 0 Then
            add_where = add_where & " AND id_user = ?"
            Params.Add(New clsParameter With {.Value = IdUser})
        End If
        If IdGroup > 0 Then
            add_where = add_where & " AND id_group = ?"
            Params.Add(New clsParameter With {.Value = IdGroup})
        End If
        If IdDepart = 0 Then
            add_where = add_where & " AND id_depart IS NULL"
        ElseIf IdDepart > 0 Then
            add_where = add_where & " AND id_depart = ?"
            Params.Add(New clsParameter With {.Value = IdDepart})
        End If
        If Len(FilterString) > 0 Then add_where = add_where & " AND " & FilterString
        ' Mid(add_where, 5) drops the leading " AND". For example, IdUser = 2 and IdDepart = 0
        ' give "WHERE  id_user = ? AND id_depart IS NULL" with parameters [2].
        If Len(add_where) > 0 Then sql_query = sql_query & " WHERE " & Mid(add_where, 5)
        sql_query = sql_query & " ORDER BY id_user;"

        On Error GoTo ErrHandler
        ListRoles = p_db.Item(1).OpenParamCursor(sql_query, Params)
        Exit Function
ErrHandler:
        Err.Raise(Err.Number, , "Пользователи - " & Err.Description)
    End Function 'ListRoles


    '% ListGroup: возвращает перечень групп пользователей
    Public Function ListGroups(Optional ByVal Status As Short = 0, Optional ByVal FilterString As String = vbNullString) As clsCursor
        If Not InUse Then
            ListGroups = EmptyResultset
            Exit Function
        End If

        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на доступ к справочнику!")
            ' On refusal, this method returns a new clsCursor rather than EmptyResultset.
            ListGroups = New clsCursor
            Exit Function
        End If
        Dim sql_query As String, add_where As String

        sql_query = "SELECT id, id as id_group, i_name AS name, status as key_name, 0 as id_parent " _
                & "FROM user_group "

        If Status > 0 Then add_where = add_where & " AND status = " & Status
        If Len(FilterString) > 0 Then add_where = add_where & " AND " & FilterString
        If Len(add_where) > 0 Then
            ' Strips the first " AND" (four characters) so the WHERE clause starts with the first
            ' condition.
            add_where = Mid(add_where, 5)
            add_where = " WHERE " & add_where
        End If
        sql_query = sql_query & add_where & " ORDER BY i_name;"

        On Error GoTo ErrHandler
        ListGroups = p_db.Item(1).OpenCursor(sql_query, dbCursorType.dbCursorTypeStatic, dbLockType.dbLockTypeReadOnly, False)
        Exit Function
ErrHandler:
        Err.Raise(Err.Number, , "Пользователи - " & Err.Description)
    End Function 'ListGroup


    '% Retrieve: получает запись справочника с кодом i_id
    Public Function Retrieve(ByVal user_def As Object) As clsUser
        ' The handler is active from the first line, so the "not registered" and "more than one
        ' role" errors raised below also pass through ErrHandler and come back with the prefix it
        ' adds.
        On Error GoTo ErrHandler
        Dim c As clsCursor, sql_query As String

        If TypeName(user_def) = "Short" Or TypeName(user_def) = "Integer" Or TypeName(user_def) = "Long" Then
            sql_query = "SELECT * FROM sys_user WHERE id = " & CStr(user_def) & ";"
        Else
            sql_query = "SELECT * FROM sys_user WHERE user_name = '" & Replace(CStr(user_def), "'", "''") & "';"
        End If
        c = p_db.Item(1).OpenCursor(sql_query, dbCursorType.dbCursorTypeStatic, dbLockType.dbLockTypeReadOnly, False)
        If c.EOF Then
            c.CloseCursor()

            Err.Raise(vbObjectError + 1, , "Пользователь с именем или идентификатором " & user_def.ToString & " не зарегистрирован!")
            Retrieve = New clsUser
            Exit Function
        End If

        Retrieve = New clsUser
        With Retrieve
            .Id = CType(c("id").Value, Short)
            .user_name = CType(c("user_name").Value, String)
            .full_name = CType(c("full_name").Value, String)
        End With
        c.CloseCursor()

        ' The group comes from the role row for p_db's current department, not from
        ' sys_user.id_group. A department of 0 or less means the role with a NULL department.
        If p_db.IdDepart > 0 Then
            c = p_db.Item(1).OpenCursor("SELECT * FROM sys_user_roles WHERE id_user=" & CStr(Retrieve.Id) & " AND id_depart=" & CStr(p_db.IdDepart), _
                    dbCursorType.dbCursorTypeStatic, dbLockType.dbLockTypeReadOnly, False)

        Else
            c = p_db.Item(1).OpenCursor("SELECT * FROM sys_user_roles WHERE id_user=" & CStr(Retrieve.Id) & " AND id_depart IS NULL", _
                    dbCursorType.dbCursorTypeStatic, dbLockType.dbLockTypeReadOnly, False)
        End If

        ' No role gives id_group 0. More than one matching role is an error, counted with
        ' RecordCount on the static cursor.
        If c.EOF Then
            c.CloseCursor()
            Retrieve.id_group = 0
            Exit Function
        ElseIf c.RecordCount > 1 Then
            c.CloseCursor()
            Err.Raise(vbObjectError + 1, , "Пользователю с именем или идентификатором " & user_def.ToString & " в БД назначено более одной роли!")
            Exit Function
        End If
        Retrieve.id_group = CType(NullToNumeric(c("id_group").Value), Short)

        c.CloseCursor()
        Exit Function

ErrHandler:
        Err.Raise(Err.Number, , "Пользователи - " & Err.Description)
    End Function 'Retrieve

    '% RetrieveGroup: получает информацию о группе с кодом id_group и возвращает ее в
    'виде структуры
    Public Function RetrieveGroup(ByVal id_group As Short, Optional ByVal Deep As Boolean = True) As clsGroup
        If Not InUse Then
            RetrieveGroup = New clsGroup
            Exit Function
        End If
        Dim c As clsCursor, sql_query As String

        If Not Deep Then
            RetrieveGroup = New clsGroup
            RetrieveGroup.Id = id_group
            Exit Function
        End If

        On Error GoTo ErrHandler
        sql_query = "SELECT i_name, status FROM user_group WHERE id = " & CStr(id_group) & ";"
        c = p_db.Item(1).OpenCursor(sql_query, dbCursorType.dbCursorTypeStatic, dbLockType.dbLockTypeReadOnly, False)
        ' A missing group raises an error. Because the handler is active, the caller gets it with
        ' the group prefix.
        If c.EOF Then
            c.CloseCursor()

            Err.Raise(vbObjectError + 1, , "Не существует группы пользователей с идентификатором " & Str(id_group))
            RetrieveGroup = New clsGroup
        Else
            RetrieveGroup = New clsGroup
            RetrieveGroup.Id = id_group
            RetrieveGroup.Name = CType(c("i_name").Value, String)
            RetrieveGroup.Status = CType(c("status").Value, String)
        End If
        c.CloseCursor()
        Exit Function
ErrHandler:
        Err.Raise(Err.Number, , "Группы пользователей - " & Err.Description)
    End Function 'RetrieveGroup

    '% MoveUserBetweenGroups: переносит пользователя из одной группы в другие. Изменяет
    'права пользователя и запись в справочнике.
    Public Sub MoveUserBetweenGroups(ByVal id_user As Short, ByVal id_initial_group As Short, _
        ByVal id_target_group As Short)
        If Not InUse Then Exit Sub
        On Error GoTo ErrHandler

        p_db.Item(1).BeginTrans()
        ' True tells IncludeUserInGroup not to open its own transaction, so its work joins the one
        ' opened above.
        IncludeUserInGroup(id_user, id_target_group, True)
        ' This runs after the include has already set id_group to the target. Its UPDATE only
        ' matches a row whose id_group still equals id_initial_group, and it refuses when that
        ' group is the current profile's own group.
        ExcludeUserFromGroup(id_user, id_initial_group)
        p_db.Item(1).CommitTrans()
        Exit Sub
ErrHandler:
        p_db.Item(1).RollbackTrans()
        Err.Raise(Err.Number, , "Группы пользователей - " & Err.Description)
    End Sub

    '% IncludeUserInGroup: включает пользователя в группу. Модифицирует права
    'пользователя и запись в справочнике.
    Public Sub IncludeUserInGroup(ByVal id_user As Short, ByVal id_group As Short, _
            Optional ByVal without_transaction As Boolean = False)
        If Not InUse Then Exit Sub
        Dim sql_query As String
        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If

        If id_user <= 0 Or id_group <= 0 Then
            Err.Raise(vbObjectError + 1, , "Не указан идентификатор пользователя и/или группы")
            Exit Sub
        End If

        On Error GoTo ErrHandler
        'здесь возможны проблемы, т.к. для большого числа не пользователей,
        'а команд права получаются неоднозначными
        If Not without_transaction Then p_db.Item(1).BeginTrans()
        ' Str puts a leading space before positive numbers, such as " 4", which SQL ignores.
        sql_query = "UPDATE sys_user SET id_group = " + Str(id_group) + " WHERE id = " + Str(id_user) + ";"
        p_db.Item(1).Execute(sql_query, 0, False)
        ' The old rights are removed first, so the user ends up with exactly the privileges of the
        ' new group instead of a mix of old and new.
        sql_query = "DELETE FROM user_rights WHERE id_user = " & CStr(id_user) & ";"
        p_db.Item(1).Execute(sql_query, 0, False)
        ' This INSERT has no column list, so it depends on user_rights taking id_user and
        ' id_privilege in that order.
        sql_query = "INSERT INTO user_rights SELECT " & id_user & " as id_user, id_privilege as id_privilege FROM group_rights WHERE id_group=" & CStr(id_group) & ";"
        p_db.Item(1).Execute(sql_query, 0, False)
        If Not without_transaction Then p_db.Item(1).CommitTrans()
        Exit Sub
ErrHandler:
        If Not without_transaction Then p_db.Item(1).RollbackTrans()
        Call Err.Raise(Err.Number, , "Группы пользователей - " & Err.Description)
    End Sub 'IncludeUserInGroup

    '% ExcludeUserFromGroup: исключает пользователя из группы. Модифицирует права
    'пользователя и запись в справочнике.
    Public Sub ExcludeUserFromGroup(ByVal id_user As Short, ByVal id_group As Short)
        If Not InUse Then Exit Sub
        Dim sql_query As String
        If p_sm.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If

        If id_user <= 0 Or id_group <= 0 Then
            Err.Raise(vbObjectError + 1, , "Не указан идентификатор пользователя и/или группы")
            Exit Sub
        End If

        ' The current profile's own group Id is compared with id_group, so no user can be excluded
        ' from the administrator's own group through this method.
        If p_sm.CurrentUserProfile.Group.Id = id_group Then
            Err.Raise(vbObjectError + 1, , "Запрещается исключать самого себя из группы")
            Exit Sub
        End If

        On Error GoTo ErrHandler
        sql_query = "UPDATE sys_user SET id_group = NULL  WHERE id = " + Str(id_user) + " AND id_group = " + Str(id_group) + ";"
        p_db.Item(1).Execute(sql_query, 0, False)

        Exit Sub
ErrHandler:
        Err.Raise(Err.Number, , "Группы пользователей - " & Err.Description)
    End Sub

    ''' <summary>
    ''' Friend limits creation to this assembly. InUse stays False until Initialize is called.
    ''' </summary>
    Friend Sub New()
        InUse = False
    End Sub

    ''' <summary>
    ''' InUse copies SM.InUse at the time of this call and does not follow later changes. The
    ''' function returns True on every path that completes.
    ''' </summary>
    Friend Function Initialize(ByRef DB As clsDB, ByRef SM As clsSecurityManager) As Boolean
        p_db = DB
        p_sm = SM
        InUse = SM.InUse
        Initialize = True
    End Function

End Class
