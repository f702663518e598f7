' Answers, for one user, whether a base privilege on a class of objects is granted and which
' object ids of a class that user may reach. Initialize loads the user and group through the
' security manager, or builds a local administrator-group user when security is off, and then sets
' UseCaching. UseCaching either fills or empties two collections: base privileges keyed by class
' name, and object-id lists keyed by an "A" or "F" prefix plus the class name. IsActionPossible
' and GetAccessibleListAsWhereString read those caches while caching is on, and otherwise query
' the database through p_db(1). Initialize must run before the other members, since p_db, p_sm and
' p_user are set only there.
Imports DbServicesAdo.GlobDef

<System.Runtime.InteropServices.ProgId("clsUserProfile_NET.clsUserProfile")> _
Public Class clsUserProfile
    Private p_user As clsUser
    Private p_group As clsGroup
    ''' <summary>
    ''' Raw caching flag; callers read it through UseCaching, which also requires InUse.
    ''' </summary>
    Private IsCacheUsing As Boolean
    ''' <summary>
    ''' Maps class name to a Collection of BasePrivilege values, filled by
    ''' CreateObjectPrivilegesCache.
    ''' </summary>
    Private p_privileges As New Collection
    ''' <summary>
    ''' Maps AllowingKey or ForbidingKey of a class name to a Collection of id_object values from
    ''' base privilege 5 rows.
    ''' </summary>
    Private p_list_privileges As New Collection
    Private p_db As clsDB
    Private p_sm As clsSecurityManager
    ''' <summary>
    ''' Copied from SM.InUse in Initialize; while False, most members return at once and ClearCache
    ''' does nothing.
    ''' </summary>
    Public InUse As Boolean

    ''' <summary>
    ''' Key for an allowed-objects list, for example "Orders" gives "AOrders".
    ''' </summary>
    Private Function AllowingKey(ByVal ClassName As String) As String
        AllowingKey = "A" & ClassName
    End Function

    ''' <summary>
    ''' Key for a forbidden-objects list, for example "Orders" gives "FOrders".
    ''' </summary>
    Private Function ForbidingKey(ByVal ClassName As String) As String
        ForbidingKey = "F" & ClassName
    End Function

    ''' <summary>
    ''' A forbidden list wins: when an "F" entry exists it is returned with secAccessForbided, even
    ''' if an "A" entry also exists. When neither exists, the all-objects sign is returned with
    ''' secAccessAllowed.
    ''' </summary>
    Private Sub LookUpObjectsListInCache(ByVal ClassName As String, _
                                         ByRef IdsColl As Collection, _
                                         ByRef AccessCharacter As AccessCharacter)

        ' Item raises on a missing key; the error is swallowed, KeyColl stays Nothing, and the
        ' TypeName test detects the absence.
        On Error Resume Next
        Dim KeyColl As Collection = Nothing
        AccessCharacter = GlobDef.AccessCharacter.secAccessForbided

        KeyColl = p_list_privileges.Item(ForbidingKey(ClassName))

        If TypeName(KeyColl) = "Nothing" Then
            AccessCharacter = GlobDef.AccessCharacter.secAccessAllowed
            KeyColl = p_list_privileges.Item(AllowingKey(ClassName))

            If TypeName(KeyColl) = "Nothing" Then
                ' No list of either kind for this class means no restriction on its objects.
                IdsColl = CreateAllIDsCollection(ClassName)
                Exit Sub
            End If
        End If

        IdsColl = KeyColl

        KeyColl = Nothing

    End Sub

    ''' <summary>
    ''' Returns False when the class has no cache entry or none of its cached values equals
    ''' BasePrivilege.
    ''' </summary>
    Private Function LookUpBasePrivilegeInCache(ByVal ClassName As String, ByVal BasePrivilege As BasePrivilege) As Boolean

        LookUpBasePrivilegeInCache = False
        On Error Resume Next
        Dim KeyColl As Collection = Nothing

        KeyColl = p_privileges.Item(ClassName)
        ' Restores normal error flow so that only the key lookup is shielded.
        On Error GoTo 0

        If TypeName(KeyColl) = "Nothing" Then

        Else

            Dim i As Object
            For Each i In KeyColl
                If i = BasePrivilege Then
                    LookUpBasePrivilegeInCache = True
                    Exit For
                End If
            Next

        End If

        KeyColl = Nothing
    End Function

    ''' <summary>
    ''' Checks in order: security off gives True, an administrator group gives True, then the cache
    ''' or two count queries (user first, then group). An empty class name raises vbObjectError + 1.
    ''' </summary>
    Public Function IsActionPossible(ByVal ClassName As String, ByVal BasePrivilege As BasePrivilege) As Boolean
        Dim RS As clsCursor

        ' Защита не в действии, действие, очевидно, разрешено
        If InUse = False Then
            IsActionPossible = True
            Exit Function
        End If

        ' если группа пользователя - администраторы, то действие разрешено
        If TypeName(Group) <> "Nothing" AndAlso Group.Status = CStr(UserGroupType.secAdministratorGroup) Then
            IsActionPossible = True
        Else
            ClassName = Trim$(ClassName)
            ' This raise comes before the error handler is set, so the caller gets the description
            ' without the profile prefix.
            If (Len(ClassName) <= 0) Then
                Err.Raise(vbObjectError + 1, , _
                "Ошибка при вызове метода подсистемы безопасности: не указано имя класса объектов.")
                Exit Function
            End If

            ' From here on, errors are re-raised with the same number and a prefixed description.
            On Error GoTo ErrorHandler

            If UseCaching Then
                ' проверка полномочий по кешу
                IsActionPossible = LookUpBasePrivilegeInCache(ClassName, BasePrivilege)

            Else
                ' The class name has its quotes doubled; User.Id and BasePrivilege are joined in
                ' as numbers.
                Dim Sql As String
                IsActionPossible = False

                ' проверка полномочий пользователя
                Sql = "SELECT COUNT(*) AS rec_count" & _
                      " FROM secv_users_privileges" & _
                      " WHERE id_user = " & User.Id & _
                      " AND class_name = '" & Replace(ClassName, "'", "''") & _
                      "' AND base_privilege = " & BasePrivilege & ";"

                RS = p_db(1).OpenCursor(Sql, dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)

                If (RS.Fields("rec_count").Value > 0) Then
                    IsActionPossible = True
                    RS.CloseCursor()
                Else
                    ' A user-level grant skips the group query; the group is queried only when the
                    ' user count is zero and a group exists.
                    RS.CloseCursor()

                    If TypeName(Group) <> "Nothing" Then
                        ' проверка полномочий группы
                        Sql = "SELECT COUNT(*) AS rec_count" & _
                              " FROM secv_groups_privileges" & _
                              " WHERE id_group = " & Group.id & _
                              " AND class_name = '" & Replace(ClassName, "'", "''") & _
                              "' AND base_privilege = " & BasePrivilege & ";"

                        RS = p_db(1).OpenCursor(Sql, dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)

                        If (RS.Fields("rec_count").Value > 0) Then IsActionPossible = True
                        RS.CloseCursor()
                    End If
                End If

            End If
        End If

        ' Gets the final result on every path that reaches it, including the administrator path,
        ' but not when security is off.
        p_sm.GenerateErrorMessage(IsActionPossible, ClassName, CShort(BasePrivilege))
        Exit Function

ErrorHandler:
        Err.Raise(Err.Number, , "Профиль пользователя - " & Err.Description)
    End Function

    ''' <summary>
    ''' Set only in Initialize, so it is Nothing before that call.
    ''' </summary>
    Public ReadOnly Property User() As clsUser
        Get
            user = p_user
        End Get
    End Property

    ' We can use this property only if security is implemented.
    Public Property UseCaching() As Boolean
        Get
            ' While security is off this reports False whatever the stored flag holds.
            If (InUse = True) Then
                UseCaching = IsCacheUsing
            Else
                UseCaching = False
            End If
        End Get

        ' When we switch caches on, we initialize it with a current database rights.
        Set(ByVal Value As Boolean)

            If (InUse = True) Then

                IsCacheUsing = Value
                If (Value = True) Then
                    RefreshCachedData()
                Else
                    ClearCache()
                End If

            Else
                ' The flag stays off, so if InUse is later set to True, caching stays off until
                ' UseCaching is assigned again.
                IsCacheUsing = False

            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing when the user's id_group is not positive, which is why callers test TypeName(Group)
    ''' first.
    ''' </summary>
    Public ReadOnly Property Group() As clsGroup
        Get
            Group = p_group
        End Get
    End Property

    ''' <summary>
    ''' Returns the very collection the class fills; ClearCache swaps in a new one, so a reference
    ''' held across a refresh goes stale.
    ''' </summary>
    Friend ReadOnly Property BasePrivilegesCache() As Collection
        Get
            BasePrivilegesCache = p_privileges
        End Get
    End Property

    Friend ReadOnly Property ListPrivilegesCache() As Collection
        Get
            ListPrivilegesCache = p_list_privileges
        End Get
    End Property

    ' Frees the cache and fills it again with current values.
    Public Sub RefreshCachedData()
        ' Do nothing if security manager is not operational.

        If (InUse = False) Then Exit Sub
        ' We'll do nothing if cache is not used.

        If (IsCacheUsing = False) Then Exit Sub

        On Error GoTo ErrorHandler

        ' Both loaders look up an existing key and append to it, so loading without clearing first
        ' would duplicate entries.
        ClearCache()
        CreateObjectPrivilegesCache()
        CreateListPrivilegesCache()

        Exit Sub

ErrorHandler:
        Err.Raise(Err.Number, , "Профиль пользователя - " & Err.Description)
    End Sub

    ''' <summary>
    ''' Must run before any other member. The UseCaching argument defaults to True and is applied
    ''' last, after user and group are known, because loading the caches needs User.Id and
    ''' User.id_group.
    ''' </summary>
    Friend Sub Initialize(ByRef DB As clsDB, ByRef SM As clsSecurityManager, ByVal UserName As String, Optional ByVal UseCaching As Boolean = True)
        p_db = DB
        p_sm = SM
        InUse = SM.InUse

        If InUse = True Then
            p_user = p_sm.UserManager.Retrieve(UserName)

            If p_user.id_group > 0 Then
                ' Retrieve user's group.
                p_group = p_sm.UserManager.RetrieveGroup(p_user.id_group, True)
            Else
                ' If p_user is not the member of the group, then destroy p_group.
                p_group = Nothing
            End If
        Else
            ' Если система безопасности не используется, создадим виртуального пользователя с группой "Администраторы"
            p_user = New clsUser()
            ' With security off, the user gets group id 1 and a group whose status is the
            ' administrator group, so IsActionPossible grants everything.
            p_user.full_name = UserName
            p_user.id_group = 1
            p_user.user_name = p_user.full_name

            p_group = New clsGroup
            p_group.Status = UserGroupType.secAdministratorGroup
        End If

        ' Whether or not security manager is in use, we have to set the UseCaching property
        ' because it controls p_privileges collection.
        Me.UseCaching = UseCaching
    End Sub

    ''' <summary>
    ''' Reads id_field from each row up to EOF; the cursor is left at EOF and is not closed here.
    ''' </summary>
    Private Function CreateIDsCollection(ByRef curs As clsCursor) As Collection
        Dim Coll As New Collection
        Dim i As Object

        Do Until curs.EOF
            i = curs.Fields("id_field").Value
            Coll.Add(i)
            curs.MoveNext()
        Loop

        CreateIDsCollection = Coll
    End Function

    ''' <summary>
    ''' The result is a single element holding p_sm.AllObjectsAccessibilitySign, the same for every
    ''' class name.
    ''' </summary>
    Private Function CreateAllIDsCollection(ByVal ClassName As String) As Collection
        Dim coll As Collection

        On Error GoTo ErrorHandler

        coll = New Collection
        coll.add(p_sm.AllObjectsAccessibilitySign)

        CreateAllIDsCollection = coll

        Exit Function

ErrorHandler:
        Err.Raise(Err.Number, , "Профиль пользователя - " & Err.Description)
    End Function

    ''' <summary>
    ''' InUse stays False until Initialize copies the security manager's state.
    ''' </summary>
    Friend Sub New()
        InUse = False
    End Sub


    ''' <summary>
    ''' Replaces both caches with new empty collections instead of removing items one by one.
    ''' </summary>
    Public Sub ClearCache()
        ' Do nothing if security manager is not operational.
        If (InUse = False) Then Exit Sub

        p_privileges = Nothing
        p_list_privileges = Nothing

        p_privileges = New Collection
        p_list_privileges = New Collection
    End Sub

    ' Loads list privileges cache with current data. This function intended for internal use.
    Private Sub CreateListPrivilegesCache()

        ' Loads base privilege 5 rows from user rights and group rights, sorted by class name,
        ' into the allowed or forbidden list chosen by access_character. Because the key adds a
        ' prefix, allowed and forbidden rows of one class can alternate: rows (Orders, allowed,
        ' 3), (Orders, forbidden, 7), (Orders, allowed, 4) give keys AOrders, FOrders, AOrders,
        ' and the third row finds the existing AOrders, leaving AOrders {3,4} and FOrders {7}.
        Dim class_name As String
        Dim class_name_last As String
        Dim class_name_key As String
        Dim Curs As clsCursor
        Dim id_object As Integer
        Dim access_character As AccessCharacter
        Dim Coll As New Collection

        On Error GoTo ErrorHandler

        ' With class_name_last set to Nothing, the first row's key compares as changed.
        class_name = Nothing
        class_name_last = Nothing

        Dim Sql As String
        Sql = "SELECT id_object, classes_list.name AS class_name, " & _
              " privileges_list.base_privilege, access_character"
        Sql = Sql & " FROM classes_list INNER JOIN privileges_list ON" & _
                    " classes_list.id_class=privileges_list.id_secure INNER JOIN" & _
                    " user_rights   ON" & _
                    " privileges_list.id_privilege = user_rights.id_privilege "
        Sql = Sql & " INNER JOIN objects_lists ON objects_lists.id_privilege = privileges_list.id_privilege"
        ' Only rows with base_privilege 5 are taken; CreateObjectPrivilegesCache takes every other
        ' value.
        Sql = Sql & " Where (privileges_list.base_privilege = 5 AND user_rights.id_user= " & User.Id & ")"
        ' UNION drops duplicate rows, so an object granted to both the user and the group appears
        ' once in a list.
        Sql = Sql & " Union"
        Sql = Sql & " SELECT id_object, classes_list.name AS class_name, privileges_list.base_privilege, access_character"
        Sql = Sql & " FROM classes_list INNER JOIN privileges_list ON" & _
                    " classes_list.id_class=privileges_list.id_secure INNER JOIN" & _
                    " group_rights ON" & _
                    " privileges_list.id_privilege = group_rights.id_privilege"
        Sql = Sql & " INNER JOIN objects_lists ON objects_lists.id_privilege = privileges_list.id_privilege"
        Sql = Sql & " Where (privileges_list.base_privilege = 5 AND group_rights.id_group= " & User.id_group & ")"
        Sql = Sql & " ORDER BY class_name"

        Curs = p_db(1).OpenCursor(Sql, dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)

        While Curs.EOF = False

            class_name = Curs.Fields("class_name").Value
            id_object = Curs.Fields("id_object").Value
            access_character = Curs.Fields("access_character").Value

            If access_character = AccessCharacter.secAccessAllowed Then
                class_name_key = AllowingKey(class_name)
            Else
                class_name_key = ForbidingKey(class_name)
            End If

            ' The target collection is looked up or created only when the key changes.
            ' Following rows of the same key are added to it.
            If class_name_key <> class_name_last Then
                Coll = Nothing
                ' A missing key makes the lookup raise; the error is resumed and the TypeName test
                ' below creates the list.
                On Error Resume Next
                Coll = p_list_privileges(class_name_key)
                On Error GoTo ErrorHandler

                If TypeName(Coll) = "Nothing" Then
                    Coll = New Collection
                    p_list_privileges.add(Coll, class_name_key)
                End If
            End If

            ' Each row's id goes into the collection selected by the most recent key change.
            Coll.add(id_object)
            class_name_last = class_name_key
            Curs.MoveNext()
        End While
        Curs.CloseCursor()

        Coll = Nothing
        Exit Sub

ErrorHandler:
        Err.Raise(Err.Number, , "Профиль пользователя - " & Err.Description)
    End Sub

    ''' <summary>
    ''' Same grouping as CreateListPrivilegesCache, but keyed by the bare class name and holding
    ''' base privilege values other than 5.
    ''' </summary>
    Private Sub CreateObjectPrivilegesCache()
        Dim base_privilege As BasePrivilege
        Dim class_name As String
        Dim class_name_last As String
        Dim Curs As clsCursor
        Dim Coll As New Collection

        On Error GoTo ErrorHandler

        class_name = Nothing
        class_name_last = Nothing

        Dim Sql As String
        Sql = "SELECT classes_list.name AS class_name, " & _
              " privileges_list.base_privilege"
        Sql = Sql & " FROM classes_list INNER JOIN privileges_list ON" & _
                    " classes_list.id_class=privileges_list.id_secure INNER JOIN" & _
                    " user_rights   ON" & _
                    " privileges_list.id_privilege = user_rights.id_privilege"
        Sql = Sql & " Where (privileges_list.base_privilege <> 5 AND user_rights.id_user= " & User.Id & ")"

        Sql = Sql & " Union"

        Sql = Sql & " SELECT classes_list.name AS class_name, privileges_list.base_privilege"
        Sql = Sql & " FROM classes_list INNER JOIN privileges_list ON" & _
                    " classes_list.id_class=privileges_list.id_secure INNER JOIN" & _
                    " group_rights ON" & _
                    " privileges_list.id_privilege = group_rights.id_privilege"
        Sql = Sql & " Where (privileges_list.base_privilege <> 5 AND group_rights.id_group= " & User.id_group & ")"
        Sql = Sql & " ORDER BY class_name"

        Curs = p_db(1).OpenCursor(Sql, dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, False)

        While Curs.EOF() = False
            class_name = Curs.Fields("class_name").Value

            ' A new class name looks up an existing entry before creating one, so rows for a class
            ' already present are appended to it.
            If class_name <> class_name_last Then
                Coll = Nothing
                On Error Resume Next
                Coll = p_privileges(class_name)
                On Error GoTo ErrorHandler

                If TypeName(Coll) = "Nothing" Then
                    Coll = New Collection
                    p_privileges.add(Coll, class_name)
                End If
            End If

            base_privilege = Curs.Fields("base_privilege").Value
            Coll.add(base_privilege)
            class_name_last = class_name
            Curs.MoveNext
        End While
        Curs.CloseCursor()

        Exit Sub

ErrorHandler:
        Err.Raise(Err.Number, , "Профиль пользователя - " & Err.Description)
    End Sub

    ''' <summary>
    ''' Returns an SQL fragment such as " IN ( 3,4) " or " NOT IN ( 7) " for an id column,
    ''' vbNullString for no restriction, and Nothing when security is off.
    ''' </summary>
    Public Function GetAccessibleListAsWhereString(ByVal ClassName As String) As String

        Dim IdsColl As New Collection
        Dim AccessCharacter As AccessCharacter
        Dim WhereString As String

        If (InUse = False) Then
            GetAccessibleListAsWhereString = Nothing
            Exit Function
        End If

        On Error GoTo ErrorHandler

        ' If we are allowed to use a cached list of rights and there is no cached list we have to create it now.
        ClassName = Trim$(ClassName)

        If (Len(ClassName) <= 0) Then
            GetAccessibleListAsWhereString = Nothing
            ' Raised after the handler is set, so the caller sees the prefixed description.
            Err.Raise(vbObjectError + 1, , "Ошибка при вызове метода GetAccessibleListAsWhereString подсистемы безопасности: не указано имя класса объектов.")
            Exit Function
        End If

        ' An administrator group gets the all-objects sign without touching the cache.
        If TypeName(Group) <> "Nothing" Then
            If Group.Status = CStr(UserGroupType.secAdministratorGroup) Then
                IdsColl = CreateAllIDsCollection(ClassName)
            End If
        End If

        If (IdsColl.Count = 0) Then

            ' Without caching, the list cache is rebuilt on every call, and ClearCache also
            ' empties the base privilege cache.
            If (Not UseCaching) Then
                ClearCache()
                CreateListPrivilegesCache()
            End If

            LookUpObjectsListInCache(ClassName, IdsColl, AccessCharacter)
        End If

        ' A single element equal to the all-objects sign means no restriction; a single real id
        ' jumps to AddCondition like a longer list.
        If IdsColl.Count = 1 Then
            If Not IdsColl.Item(1) = p_sm.AllObjectsAccessibilitySign Then
                GoTo AddCondition
            End If
            WhereString = vbNullString

        ElseIf IdsColl.Count = 0 Then
            WhereString = vbNullString
        Else


AddCondition:

            If (AccessCharacter = GlobDef.AccessCharacter.secAccessAllowed) Then
                WhereString = " IN ( "
            Else
                WhereString = " NOT IN ( "
            End If

            Dim i As Object
            For Each i In IdsColl
                WhereString = WhereString & CStr(i) & ","
            Next i

            ' Drops the trailing comma, so " IN ( 3,4," becomes " IN ( 3,4) ".
            WhereString = Left(WhereString, Len(WhereString) - 1) & ") "

        End If

        GetAccessibleListAsWhereString = WhereString

        IdsColl = Nothing

        Exit Function

ErrorHandler:
        Err.Raise(Err.Number, , "Профиль пользователя - " & Err.Description)

    End Function

    ''' <summary>
    ''' The base privileges that the user and the user's group hold on ClassName: from the cache while
    ''' UseCaching is on, else from the secv_ views. Without ClassName, a Collection for every class,
    ''' keyed by class name as BasePrivilegesCache keeps them.
    ''' </summary>
    Public Function GetPrivilegesList(Optional ByVal ClassName As String = vbNullString) As Collection
        ' With security off, the result is this empty collection.
        Dim Coll As Collection
        Coll = New Collection

        If InUse Then
            If UseCaching Then
                ' With caching on, this is the live cache itself, so changes by the caller alter
                ' the cache.
                Coll = p_privileges
            Else
                Dim Params As New colParameters
                ' Bound in order to the two ? placeholders: user id first, then group id.
                Params.Add(New clsParameter With {.Value = User.Id})
                Params.Add(New clsParameter With {.Value = User.id_group})
                Dim Curs As clsCursor = p_db(1).OpenParamCursor("SELECT class_name, base_privilege FROM secv_users_privileges WHERE id_user = ?" & _
                    " UNION SELECT class_name, base_privilege FROM secv_groups_privileges WHERE id_group = ?", Params)
                Do Until Curs.EOF
                    ' Builds one inner collection per class name; UNION removes pairs that the
                    ' user and the group share.
                    If Not Coll.Contains(Curs.Fields("class_name").Value) Then Coll.Add(New Collection, Curs.Fields("class_name").Value)
                    Coll(Curs.Fields("class_name").Value).Add(Curs.Fields("base_privilege").Value)
                    Curs.MoveNext()
                Loop
                Curs.CloseCursor()
            End If
            ClassName = Trim$(ClassName)
            ' An unknown class gives a new empty collection rather than Nothing.
            If Len(ClassName) > 0 Then Coll = If(Coll.Contains(ClassName), Coll(ClassName), New Collection)
        End If

        GetPrivilegesList = Coll
    End Function

End Class
