Option Explicit On

Imports DbServicesAdo.GlobDef
''' <summary>
''' Holds the database, user profile, user manager and security-class helpers created by Initialize,
''' and writes privilege rows to privileges_list, user_rights, group_rights and objects_lists. Every
''' write is allowed only when the current profile's group status equals the administrator group
''' type.
''' </summary>
<System.Runtime.InteropServices.ProgId("clsSecurityManager_NET.clsSecurityManager")> _
Public Class clsSecurityManager
    ''' <summary>
    ''' Profile of the user resolved in Initialize. It is set to Nothing when that user is not
    ''' found, so CurrentUserProfile and the administrator checks that read it fail afterwards.
    ''' </summary>
    Private p_user_profile As clsUserProfile
    Private p_user_manager As clsUserManager
    Private p_security_classes As clsSecurityClasses
    ''' <summary>
    ''' Set once by Initialize. Every query and transaction call in this class goes through p_db(1).
    ''' </summary>
    Private p_db As clsDB
    ''' <summary>
    ''' Written only by GenerateErrorMessage and read through LastErrorDescription.
    ''' </summary>
    Private p_err_message As String
    ''' <summary>
    ''' True only when Initialize finds the secure_classes, privileges_list and sys_user tables.
    ''' When False, the Add/Delete methods return without doing anything, and the two properties
    ''' below return their empty values.
    ''' </summary>
    Public InUse As Boolean
    Public ReadOnly Property UserManager() As clsUserManager
        Get
            Return p_user_manager
        End Get
    End Property
    Public ReadOnly Property CurrentUserProfile() As clsUserProfile
        Get
            Return p_user_profile
        End Get
    End Property
    Public ReadOnly Property SecurityClasses() As clsSecurityClasses
        Get
            Return p_security_classes
        End Get
    End Property
    Public ReadOnly Property LastErrorDescription() As String
        Get
            If Not InUse Then
                Return Nothing
            End If
            Return p_err_message
        End Get
    End Property
    ''' <summary>
    ''' When the subsystem is not in use, Exit Property leaves the default value 0. Otherwise the
    ''' same fixed constant is always returned, whoever the current user is.
    ''' </summary>
    Public ReadOnly Property AllObjectsAccessibilitySign() As Integer
        Get
            If Not InUse Then
                Exit Property
            End If
            'Проверка соответствия текущего пользователя группе Администраторы при старых правах доступа не проводится!
            AllObjectsAccessibilitySign = -1982365
        End Get
    End Property
    ''' <summary>
    ''' Returns the id_privilege of the first privilege granted to group IdGroup whose secure class
    ''' and base privilege match. For example, (3, 5, 2) selects rows with GR.id_group=3,
    ''' P.id_secure=5 and P.base_privilege=2. The result is 0 when any argument is zero or negative,
    ''' or when no row matches.
    ''' </summary>
    Public Function GroupPrivelegesAccessible(ByVal IdGroup As Short, ByVal id_Secure As Short, ByVal basePrivelege As Short) As Short
        On Error GoTo Err_Handler
        ' The handler is already armed at this point, so a non-administrator gets this error
        ' re-raised with the dispatcher prefix added to its description.
        If Me.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на получение доступности привелегии группы!")
            Exit Function
        End If

        GroupPrivelegesAccessible = 0

        Dim rstUserPrivilegesList As clsCursor
        If IdGroup > 0 And id_Secure > 0 And basePrivelege > 0 Then
            Dim strSQLs As String
            strSQLs = "SELECT GR.id_privilege from group_rights GR, privileges_list P  where GR.id_privilege=P.id_privilege AND GR.id_group=" & IdGroup & " AND P.id_secure=" & id_Secure & " AND P.base_privilege=" & basePrivelege
            rstUserPrivilegesList = p_db(1).OpenCursor(strSQLs, GlobDef.dbCursorType.dbCursorTypeStatic, GlobDef.dbLockType.dbLockTypeReadOnly, False)
            ' A cursor that is at both BOF and EOF is empty, which leaves the result at 0.
            If Not (rstUserPrivilegesList.BOF And rstUserPrivilegesList.EOF) Then
                GroupPrivelegesAccessible = rstUserPrivilegesList(0).Value
            End If
            rstUserPrivilegesList.CloseCursor()
        End If
        rstUserPrivilegesList = Nothing

        Exit Function
Err_Handler:
        Err.Raise(Err.Number, , "Диспечер безопастности - " & Err.Description)

    End Function

    ''' <summary>
    ''' Same lookup as GroupPrivelegesAccessible, but against the rights granted directly to user Id
    ''' in user_rights.
    ''' </summary>
    Public Function UserPrivelegesAccessible(ByVal Id As Short, ByVal id_Secure As Short, ByVal basePrivelege As Short) As Short
        On Error GoTo Err_Handler
        If Me.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на получение доступности привелегии группы!")
            Exit Function
        End If

        UserPrivelegesAccessible = 0
        If Id > 0 And id_Secure > 0 And basePrivelege > 0 Then
            Dim strSQLs As String
            Dim rstUserPrivilegesList As clsCursor
            strSQLs = "SELECT UR.id_privilege from user_rights UR, privileges_list P  where UR.id_privilege=P.id_privilege AND UR.id_user=" & Id & " AND P.id_secure=" & id_Secure & " AND P.base_privilege=" & basePrivelege
            rstUserPrivilegesList = p_db(1).OpenCursor(strSQLs, GlobDef.dbCursorType.dbCursorTypeStatic, GlobDef.dbLockType.dbLockTypeReadOnly, False)
            If Not (rstUserPrivilegesList.BOF And rstUserPrivilegesList.EOF) Then
                UserPrivelegesAccessible = rstUserPrivilegesList(0).Value
            End If
            rstUserPrivilegesList.CloseCursor()
        End If
        Exit Function

Err_Handler:
        Err.Raise(Err.Number, , "Диспечер безопастности - " & Err.Description)

    End Function

    ''' <summary>
    ''' Finds the privilege id for a secure class and base privilege in privileges_list alone, with
    ''' no user or group filter. It returns 0 when either argument is not positive or no row exists.
    ''' </summary>
    Public Function IdPriveleges(ByVal id_Secure As Short, ByVal basePrivelege As Short) As Short
        On Error GoTo Err_Handler
        If Me.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на получение доступности привелегии группы!")
            Exit Function
        End If

        IdPriveleges = 0
        If id_Secure > 0 And basePrivelege > 0 Then
            Dim strSQLs As String
            Dim rstUserPrivilegesList As clsCursor
            strSQLs = "SELECT p.id_privilege from privileges_list P  where  P.id_secure=" & id_Secure & " AND P.base_privilege=" & basePrivelege
            rstUserPrivilegesList = p_db(1).OpenCursor(strSQLs, GlobDef.dbCursorType.dbCursorTypeStatic, GlobDef.dbLockType.dbLockTypeReadOnly, False)
            If Not (rstUserPrivilegesList.BOF And rstUserPrivilegesList.EOF) Then
                IdPriveleges = rstUserPrivilegesList(0).Value
            End If
            rstUserPrivilegesList.CloseCursor()
        End If
        ' Returning here keeps a successful call from falling through into Err_Handler.
        Return IdPriveleges

Err_Handler:
        Err.Raise(Err.Number, , "Диспечер безопастности - " & Err.Description)
    End Function
    ''' <summary>
    ''' Must run before any other member is used, since it creates the three helper objects and
    ''' decides InUse. Errors other than the unregistered-user error are re-raised with an
    ''' initialization prefix.
    ''' </summary>
    Friend Sub Initialize(ByRef DB As clsDB, ByVal UserName As String)
        Dim rsCursor As clsCursor
        Dim strSQLs As String
        p_db = DB
        On Error GoTo Err_Handler
        Dim check_rights As Short
        p_security_classes = New clsSecurityClasses
        p_user_manager = New clsUserManager
        p_user_profile = New clsUserProfile
        ' The subsystem counts as in use only when all three tables exist. Otherwise the old
        ' behaviour applies and every user is accepted.
        If IsTableExist("secure_classes", p_db) And IsTableExist("privileges_list", p_db) And IsTableExist("sys_user", p_db) Then
            InUse = True
        Else
            InUse = False
        End If
        If InUse Then
            ' Single quotes in the name are doubled before the name is embedded in the SQL
            ' literal. For example, O'Neil becomes 'O''Neil'.
            strSQLs = "SELECT COUNT(*) AS cnt FROM sys_user WHERE user_name = '" & Replace(UserName, "'", "''") & "'"
            rsCursor = p_db(1).OpenCursor(strSQLs, GlobDef.dbCursorType.dbCursorTypeForwardOnly, GlobDef.dbLockType.dbLockTypeReadOnly, False)
            check_rights = rsCursor("cnt").Value
            rsCursor.CloseCursor()
            ' If the name is unknown, the code falls back to the account with id 1 and name
            ' 'Inst', when that account exists. The profile is then loaded for 'Inst' instead of
            ' the requested name.
            If check_rights = 0 Then

                strSQLs = "SELECT Count(*) As cnt FROM sys_user WHERE id = 1 And user_name = 'Inst'"
                rsCursor = p_db(1).OpenCursor(strSQLs, GlobDef.dbCursorType.dbCursorTypeForwardOnly, GlobDef.dbLockType.dbLockTypeReadOnly, False)
                If rsCursor("cnt").Value > 0 Then
                    check_rights = 1
                    UserName = "Inst"
                End If
                rsCursor.CloseCursor()
            End If
        Else
            ' Without security tables, a blank or whitespace-only name is replaced by "Admin", and
            ' access is granted unconditionally.
            If Len(Trim(UserName)) = 0 Then UserName = "Admin"
            check_rights = 1
        End If
        ' Only a count of exactly 1 loads the profile. A count of 0 with no 'Inst' fallback, or 2
        ' or more duplicate names, ends in the unregistered-user error.
        If check_rights = 1 Then
            ' The helpers are initialized in this order, each receiving this manager, and the user
            ' profile comes last.
            p_security_classes.Initialize(DB, Me)
            p_user_manager.Initialize(DB, Me)
            p_user_profile.Initialize(DB, Me, UserName, True)
        Else
            ' The handler is switched off so that this error reaches the caller unwrapped, without
            ' the initialization prefix.
            On Error GoTo 0
            p_user_profile = Nothing
            Err.Raise(vbObjectError + 1, , "Пользователь с именем '" & UserName & "' не зарегистрирован!")
        End If
        Exit Sub

Err_Handler:
        Err.Raise(Err.Number, , "Ошибка при инициализации Диспетчера Безопасности, попробуйте повторить попытку. " & vbNewLine & Err.Description)
    End Sub
    ''' <summary>
    ''' Creates a new privilege and grants it directly to one user, all in one transaction. The new
    ''' id is written back into Privilege.Id.
    ''' </summary>
    Public Sub AddUserPrivilege(ByVal id_user As Short, ByRef Privilege As clsPrivilege)
        Dim strSQL As String
        Dim rsCursor As clsCursor
        Dim p As Object

        If Not InUse Then
            Exit Sub
        End If
        If Me.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If
        If id_user <= 0 Then
            Err.Raise(vbObjectError + 1, , "Не указан идентификатор пользователя")
            Exit Sub
        End If
        ' TestPrivilege signals validity by returning the exact string "OK". Any other string is
        ' raised as the error text. This happens before the handler is armed, so the error is
        ' neither wrapped nor rolled back.
        strSQL = p_security_classes.TestPrivilege(Privilege)
        If strSQL <> "OK" Then
            Err.Raise(vbObjectError + 1, , strSQL)
        End If
        On Error GoTo Err_Handler
        p_db(1).BeginTrans()
        ' The new id is the current maximum plus one, read inside the transaction. For example, a
        ' maximum of 41 gives Id 42. On an empty table MAX returns NULL, which passes through
        ' NullToNumeric before the +1.
        strSQL = "SELECT MAX(id_privilege) AS max_id FROM privileges_list"
        rsCursor = p_db(1).OpenCursor(strSQL, GlobDef.dbCursorType.dbCursorTypeStatic, GlobDef.dbLockType.dbLockTypeReadOnly, False)
        If Not rsCursor.BOF Then
            Privilege.Id = NullToNumeric(rsCursor("max_id").Value) + 1
        Else
            Privilege.Id = 1
        End If
        rsCursor.CloseCursor()
        ' Str puts a leading space before non-negative numbers, for example " 42", which the SQL
        ' parser ignores.
        strSQL = "INSERT INTO privileges_list (id_privilege, id_secure, base_privilege, name, access_character) VALUES (" & Str(Privilege.Id) & ", " & Str(Privilege.IdSecure) & ", " & Str(Privilege.BasePrivilege) & ", '" & Replace(Privilege.Name, "'", "''") & "', "
        strSQL = strSQL & Str(Privilege.AccessCharacter) & ");"
        p_db(1).Execute(strSQL, 0, False)
        strSQL = "INSERT INTO user_rights (id_privilege, id_user) VALUES (" & Str(Privilege.Id) & ", " & Str(id_user) & ");"
        p_db(1).Execute(strSQL, 0, False)
        ' Only object-list privileges get objects_lists rows, one per entry in IdsList. An empty
        ' list adds none.
        If Privilege.BasePrivilege = GlobDef.BasePrivilege.secObjectList Then
            For Each p In Privilege.IdsList
                strSQL = "INSERT INTO objects_lists (id_privilege, id_object) VALUES (" & Str(Privilege.Id) & ", " & CStr(p) & ");"
                p_db(1).Execute(strSQL, 0, False)
            Next
        End If
        p_db(1).CommitTrans()
        Exit Sub

' Any failure after BeginTrans undoes all the inserts, including the privileges_list row. The
' error is then re-raised with the manager prefix.
Err_Handler:
        p_db(1).RollbackTrans()
        Err.Raise(Err.Number, , "Meнеджер Подсистемы Безопасности - " & Err.Description)
    End Sub
    ''' <summary>
    ''' Same sequence as AddUserPrivilege, but the new privilege is linked to a group through
    ''' group_rights instead of to a user.
    ''' </summary>
    Public Sub AddGroupPrivilege(ByVal id_group As Short, ByRef Privilege As clsPrivilege)
        Dim strSQL As String
        Dim rsCursor As clsCursor
        Dim p As Object

        If Not InUse Then
            Exit Sub
        End If
        If Me.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If
        If id_group <= 0 Then
            Err.Raise(vbObjectError + 1, , "Не указан идентификатор группы пользователей")
            Exit Sub
        End If
        ' As in AddUserPrivilege, a result other than "OK" is raised before the transaction
        ' starts.
        strSQL = p_security_classes.TestPrivilege(Privilege)
        If strSQL <> "OK" Then
            Err.Raise(vbObjectError + 1, , strSQL)
        End If
        On Error GoTo Err_Handler
        p_db(1).BeginTrans()
        'Команда SQL по добавлению записи в таблицу привелегий

        strSQL = "SELECT MAX(id_privilege) AS max_id FROM privileges_list"
        rsCursor = p_db(1).OpenCursor(strSQL, GlobDef.dbCursorType.dbCursorTypeStatic, GlobDef.dbLockType.dbLockTypeReadOnly, False)
        If Not rsCursor.BOF Then
            Privilege.Id = NullToNumeric(rsCursor("max_id").Value) + 1
        Else
            Privilege.Id = 1
        End If
        rsCursor.CloseCursor()
        strSQL = "INSERT INTO privileges_list (id_privilege, id_secure, base_privilege, name, access_character) VALUES (" & Privilege.Id & ", " & Privilege.IdSecure & ", " & Privilege.BasePrivilege & ", '" & Replace(Privilege.Name, "'", "''") & "', "
        strSQL = strSQL & Str(Privilege.AccessCharacter) & ");"
        p_db(1).Execute(strSQL, 0, False)
        strSQL = "INSERT INTO group_rights (id_privilege, id_group) VALUES (" & Privilege.Id & ", " & Str(id_group) & ");"
        p_db(1).Execute(strSQL, 0, False)
        If Privilege.BasePrivilege = GlobDef.BasePrivilege.secObjectList Then
            For Each p In Privilege.IdsList
                strSQL = "INSERT INTO objects_lists (id_privilege, id_object) VALUES (" & Str(Privilege.Id) & ", " & CStr(p) & ");"
                p_db(1).Execute(strSQL, 0, False)
            Next
        End If
        p_db(1).CommitTrans()
        Exit Sub

Err_Handler:
        p_db(1).RollbackTrans()
        Err.Raise(Err.Number, , "Meнеджер Подсистемы Безопасности - " & Err.Description)
    End Sub
    ''' <summary>
    ''' Grants an existing privilege to a group and copies it to every current member of the group
    ''' as a user_rights row. Pass without_transaction=True when the caller already holds a
    ''' transaction, so that this call neither begins, commits nor rolls back.
    ''' </summary>
    Public Sub AddGroupRights(ByVal id_group As Short, ByRef Privilege As Short, Optional ByVal without_transaction As Boolean = False)
        Dim strSQL As String


        If Not InUse Then
            Exit Sub
        End If
        If Me.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If
        If id_group <= 0 Then
            Err.Raise(vbObjectError + 1, , "Не указан идентификатор группы пользователей")
            Exit Sub
        End If
        If Privilege <= 0 Then
            Err.Raise(vbObjectError + 1, , "Не указан идентификатор привелегии")
            Exit Sub
        End If

        On Error GoTo Err_Handler
        If without_transaction = False Then p_db(1).BeginTrans()
        'Команда SQL по добавлению записи в таблицу привелегий
        strSQL = "INSERT INTO group_rights (id_privilege, id_group) VALUES (" & Privilege & ", " & Str(id_group) & ");"
        p_db(1).Execute(strSQL, 0, False)
        ' Removing the members' existing rows for this privilege first keeps the following bulk
        ' insert from duplicating rights that were already granted individually.
        strSQL = "Delete FROM user_rights Where id_privilege=" & Privilege & " AND id_user in (SELECT id FROM sys_user WHERE id_group=" & id_group & ");"
        p_db(1).Execute(strSQL, 0, False)
        ' The INSERT has no column list, so values are matched by the column order of user_rights,
        ' not by these aliases. It adds one row per sys_user row whose id_group matches, and none
        ' for an empty group.
        strSQL = "INSERT INTO user_rights SELECT id as id_user," & Str(Privilege) & " as id_privilege FROM sys_user WHERE id_group=" & id_group & ";"
        p_db(1).Execute(strSQL, 0, False)
        If without_transaction = False Then p_db(1).CommitTrans()
        Exit Sub

Err_Handler:
        If without_transaction = False Then p_db(1).RollbackTrans()
        Err.Raise(Err.Number, , "Meнеджер Подсистемы Безопасности - " & Err.Description)
    End Sub
    ''' <summary>
    ''' Grants one existing privilege directly to one user. The without_transaction flag works the
    ''' same way as in AddGroupRights.
    ''' </summary>
    Public Sub AddUserRights(ByVal Id As Short, ByRef Privilege As Short, Optional ByVal without_transaction As Boolean = False)
        Dim strSQL As String


        If Not InUse Then
            Exit Sub
        End If
        If Me.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If
        If Id <= 0 Then
            Err.Raise(vbObjectError + 1, , "Не указан идентификатор группы пользователей")
            Exit Sub
        End If
        If Privilege <= 0 Then
            Err.Raise(vbObjectError + 1, , "Не указан идентификатор привелегии")
            Exit Sub
        End If

        On Error GoTo Err_Handler
        If without_transaction = False Then p_db(1).BeginTrans()
        'Команда SQL по добавлению записи в таблицу привелегий
        strSQL = "INSERT INTO user_rights (id_user,id_privilege) VALUES (" & Id & "," & Str(Privilege) & ");"
        p_db(1).Execute(strSQL, 0, False)
        If without_transaction = False Then p_db(1).CommitTrans()
        Exit Sub

Err_Handler:
        If without_transaction = False Then p_db(1).RollbackTrans()
        Err.Raise(Err.Number, , "Meнеджер Подсистемы Безопасности - " & Err.Description)
    End Sub
    ''' <summary>
    ''' Revokes a privilege from a group together with the user_rights rows of all its current
    ''' members.
    ''' </summary>
    Public Sub DeleteGroupRights(ByVal id_group As Short, ByRef Privilege As Short, Optional ByVal without_transaction As Boolean = False)
        Dim strSQL As String


        If Not InUse Then
            Exit Sub
        End If
        If Me.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If
        If id_group <= 0 Then
            Err.Raise(vbObjectError + 1, , "Не указан идентификатор группы пользователей")
            Exit Sub
        End If
        If Privilege <= 0 Then
            Err.Raise(vbObjectError + 1, , "Не указан идентификатор привелегии")
            Exit Sub
        End If

        On Error GoTo Err_Handler
        If without_transaction = False Then p_db(1).BeginTrans()
        strSQL = "Delete FROM group_rights Where id_privilege=" & Privilege & " AND id_group=" & id_group & ";"
        p_db(1).Execute(strSQL, 0, False)
        ' This removes every member's row for the privilege, so a right that a member was also
        ' granted individually is removed as well.
        strSQL = "Delete FROM user_rights Where id_privilege=" & Privilege & " AND id_user in (SELECT id FROM sys_user WHERE id_group=" & id_group & ");"
        p_db(1).Execute(strSQL, 0, False)
        If without_transaction = False Then p_db(1).CommitTrans()
        Exit Sub

Err_Handler:
        If without_transaction = False Then p_db(1).RollbackTrans()
        Err.Raise(Err.Number, , "Meнеджер Подсистемы Безопасности - " & Err.Description)
    End Sub
    ''' <summary>
    ''' Removes one user's direct grant of the privilege. Rights the user receives through
    ''' group_rights are not touched.
    ''' </summary>
    Public Sub DeleteUserRights(ByVal Id As Short, ByRef Privilege As Short, Optional ByVal without_transaction As Boolean = False)
        Dim strSQL As String


        If Not InUse Then
            Exit Sub
        End If
        If Me.CurrentUserProfile.Group.Status <> CStr(UserGroupType.secAdministratorGroup) Then
            Err.Raise(vbObjectError + 1, , "Нет прав на запись/редактирование справочника!")
            Exit Sub
        End If
        If Id <= 0 Then
            Err.Raise(vbObjectError + 1, , "Не указан идентификатор группы пользователей")
            Exit Sub
        End If
        If Privilege <= 0 Then
            Err.Raise(vbObjectError + 1, , "Не указан идентификатор привелегии")
            Exit Sub
        End If

        On Error GoTo Err_Handler
        If without_transaction = False Then p_db(1).BeginTrans()
        strSQL = "Delete FROM user_rights Where id_privilege=" & Privilege & " AND id_user=" & Id & ";"
        p_db(1).Execute(strSQL, 0, False)
        If without_transaction = False Then p_db(1).CommitTrans()
        Exit Sub

Err_Handler:
        If without_transaction = False Then p_db(1).RollbackTrans()
        Err.Raise(Err.Number, , "Meнеджер Подсистемы Безопасности - " & Err.Description)
    End Sub
    ''' <summary>
    ''' Friend, so only this assembly can construct the manager. InUse stays False until Initialize
    ''' runs.
    ''' </summary>
    Friend Sub New()
        InUse = False
    End Sub
    ''' <summary>
    ''' Either clears the message or sets the fixed no-rights text that LastErrorDescription
    ''' returns. The ClassName and BasePrivilege arguments do not affect the text.
    ''' </summary>
    Friend Sub GenerateErrorMessage(ByVal ClearErrMessage As Boolean, ByVal ClassName As String, ByVal BasePrivilege As Short)


        If ClearErrMessage Then
            p_err_message = Nothing
        Else
            p_err_message = "Нет прав на запись/редактирование справочника!"
        End If

    End Sub
    Private Sub RefreshCache(ByRef Privilege As clsPrivilege, ByVal Action As String)
        ' Upper-casing makes the check case-insensitive, so "add" and "Delete" are accepted. Any
        ' other value raises before the handler is armed.
        Action = UCase(Action)
        If Action <> "ADD" And Action <> "DELETE" Then
            Err.Raise(vbObjectError + 1, , "Метод RefreshCache: неверное значение параметра Action")
            Exit Sub
        End If
        On Error GoTo Err_Handler
        Select Case Action
            Case "ADD"
            Case "DELETE"

        End Select
        Exit Sub

Err_Handler:

        Err.Raise(Err.Number, , "Meнеджер Подсистемы Безопасности - " & Err.Description)
    End Sub


End Class
