Imports DbServicesAdo
Imports Xunit

Public Class SecurityTests
    ''' <summary>
    ''' Each test thus starts with only the administrator's user, group and role.
    ''' </summary>
    Public Sub New()
        ResetSecurity()
    End Sub

    ''' <summary>
    ''' Requires the action to throw and returns the message so a test can check its text.
    ''' </summary>
    Private Function Message(ByVal Action As Action) As String
        Return Assert.ThrowsAny(Of Exception)(Action).Message
    End Function

    ''' <summary>A protected class "Order" (id 1) over the table orders.</summary>
    Private Sub AddOrderClass()
        ' The secure_classes row is what makes class 1 protected; the classes_list row only names
        ' it and gives its table orders and id field.
        Sql("INSERT INTO classes_list VALUES (1, 'Order', 'Orders', 'orders', 'id', NULL)", "INSERT INTO secure_classes VALUES (1)")
    End Sub

    <Fact>
    Public Sub StartFindsTheUserFallsBackOrRefuses()
        ' Adds group 2 and a second role for user 1 limited to department 5, beside the role with
        ' no department from ResetSecurity.
        Sql("INSERT INTO user_group VALUES (2, 'Clerks', 2)", "INSERT INTO sys_user_roles VALUES (1, 5, 2)")
        ' Starting in department 5 picks that department's role, so the group is group 2 while the
        ' user is still user 1.
        Dim db As clsDB = Connect(IdDepart:=5)
        Assert.True(db.SecurityManager.InUse)
        Assert.Equal("Test Admin", db.SecurityManager.CurrentUserProfile.User.full_name)
        Assert.Equal("Clerks", db.SecurityManager.CurrentUserProfile.Group.Name)
        ' Once no user row carries the login name, starting throws and names the login.
        Sql("UPDATE sys_user SET user_name = 'someone'")
        Assert.Contains("Пользователь с именем '" & UserName & "' не зарегистрирован!", Message(Sub() Connect()))
        ' A stored name Inst is accepted for the login, and the profile reports Inst.
        Sql("UPDATE sys_user SET user_name = 'Inst'")
        Assert.Equal("Inst", Connect().SecurityManager.CurrentUserProfile.User.user_name)
    End Sub

    <Fact>
    Public Sub WithoutTheSecurityTablesEverythingIsAllowed()
        ' With this table renamed away the manager reports it is not in use, every action is
        ' allowed and no where-string is produced; the Finally restores the table for the tests
        ' that follow on the same database.
        Sql("ALTER TABLE secure_classes RENAME TO secure_classes_off")
        Try
            Dim sm As clsSecurityManager = Connect().SecurityManager
            Assert.False(sm.InUse)
            Assert.True(sm.CurrentUserProfile.IsActionPossible("Order", BasePrivilege.secDeleteObject))
            Assert.Null(sm.CurrentUserProfile.GetAccessibleListAsWhereString("Order"))
        Finally
            Sql("ALTER TABLE secure_classes_off RENAME TO secure_classes")
        End Try
    End Sub

    <Fact>
    Public Sub UsersAreManaged()
        ' This manager may write because the administrator's group has status 1.
        Dim um As clsUserManager = Connect().SecurityManager.UserManager
        Dim Ivan As New clsUser With {.user_name = "ivan", .full_name = "Ivan", .id_group = 1}
        ' AddNew writes the new id back into the object: 2, after the administrator's 1.
        um.AddNew(Ivan)
        Assert.Equal(2, Ivan.Id)
        ' A name of only spaces counts as missing; a missing full name has its own message.
        Assert.Contains("Не указано системное имя пользователя", Message(Sub() um.AddNew(New clsUser With {.user_name = " ", .full_name = "x"})))
        Assert.Contains("Не указано имя пользователя", Message(Sub() um.AddNew(New clsUser With {.user_name = "x"})))
        Ivan.full_name = "Ivan Petrov"
        Ivan.id_group = 0
        um.Update(Ivan)
        Assert.Equal("Ivan Petrov", um.Retrieve("ivan").full_name)
        ' CShort selects the lookup by id instead of by name.
        Assert.Equal("ivan", um.Retrieve(CShort(2)).user_name)
        ' With the administrator in group 1 and the updated user in group 0, List(1) gives one row
        ' and List(0) gives that user, whose user_name comes back in a column named key_name.
        Assert.Equal(1, um.List(1).RecordCount)
        Assert.Equal("ivan", um.List(0)("key_name").Value)
        Assert.Equal(1, um.List(FilterString:="full_name LIKE 'Ivan%'").RecordCount)
        ' Two identical roles for user 2 make Retrieve refuse.
        Sql("INSERT INTO sys_user_roles VALUES (2, NULL, 1), (2, NULL, 1)")
        Assert.Contains("назначено более одной роли", Message(Sub() um.Retrieve("ivan")))
        um.Delete(2)
        Assert.Contains("не зарегистрирован", Message(Sub() um.Retrieve("ivan")))
        ' After Delete and this AddNew, no role rows remain for id 2, the two inserted above
        ' included.
        um.AddNew(New clsUser With {.user_name = "petr", .full_name = "Petr"})
        Assert.Equal(0L, Scalar("SELECT count(*) FROM sys_user_roles WHERE id_user = 2"))

        ' With status 2 on every group, the administrator's too, a fresh connection's manager
        ' refuses writes.
        Sql("UPDATE user_group SET status = 2")
        Dim NotAdmin As clsUserManager = Connect().SecurityManager.UserManager
        Assert.Contains("Нет прав на запись/редактирование справочника!", Message(Sub() NotAdmin.AddNew(New clsUser With {.user_name = "y", .full_name = "y"})))
    End Sub

    <Fact>
    Public Sub GroupsAndMembershipAreManaged()
        Dim um As clsUserManager = Connect().SecurityManager.UserManager
        ' User 2 starts with no group.
        Sql("INSERT INTO sys_user VALUES (2, 'ivan', 'Ivan', NULL)")
        Dim Clerks As New clsGroup With {.Name = "Clerks"}
        um.AddNewGroup(Clerks)
        Assert.Equal(2, Clerks.Id)
        Clerks.Name = "Senior clerks"
        ' Status is a string; "2" is saved, but changing it afterwards to "1" is refused.
        Clerks.Status = "2"
        um.UpdateGroup(Clerks)
        Assert.Equal("Senior clerks", um.RetrieveGroup(2).Name)
        Assert.Equal("2", um.RetrieveGroup(2).Status)
        Clerks.Status = "1"
        Assert.Contains("Новый тип группы указан неверно", Message(Sub() um.UpdateGroup(Clerks)))
        ' ListGroups filters by status: one group of status 2 out of two.
        Assert.Equal(1, um.ListGroups(2).RecordCount)
        Assert.Equal(2, um.ListGroups().RecordCount)

        ' Group 2 holds privilege 10, and user 2 already holds privilege 99 directly.
        Sql("INSERT INTO group_rights VALUES (10, 2)", "INSERT INTO user_rights VALUES (2, 99)")
        ' Including sets id_group and gives the user the group's privilege 10; Scalar reads only
        ' the first row, so only that row is checked.
        um.IncludeUserInGroup(2, 2)
        Assert.Equal(2, Scalar("SELECT id_group FROM sys_user WHERE id = 2"))
        Assert.Equal(10, Scalar("SELECT id_privilege FROM user_rights WHERE id_user = 2"))
        ' Excluding sets id_group back to NULL; excluding user 1, the current user, is refused.
        um.ExcludeUserFromGroup(2, 2)
        Assert.Equal(DBNull.Value, Scalar("SELECT id_group FROM sys_user WHERE id = 2"))
        Assert.Contains("Запрещается исключать самого себя из группы", Message(Sub() um.ExcludeUserFromGroup(1, 1)))

        ' The new group gets id 3 and privilege 11; user 2 is put back in group 2 by hand before
        ' the move.
        um.AddNewGroup(New clsGroup With {.Name = "Auditors"})
        Sql("INSERT INTO group_rights VALUES (11, 3)", "UPDATE sys_user SET id_group = 2 WHERE id = 2")
        ' Moving from group 2 to 3 changes id_group, and the first user_rights row becomes the new
        ' group's privilege 11.
        um.MoveUserBetweenGroups(2, 2, 3)
        Assert.Equal(3, Scalar("SELECT id_group FROM sys_user WHERE id = 2"))
        Assert.Equal(11, Scalar("SELECT id_privilege FROM user_rights WHERE id_user = 2"))
        um.DeleteGroup(3)
        Assert.Equal(0L, Scalar("SELECT count(*) FROM user_group WHERE id = 3"))
    End Sub

    <Fact>
    Public Sub RolesAreManaged()
        Dim um As clsUserManager = Connect().SecurityManager.UserManager
        Sql("INSERT INTO sys_user VALUES (2, 'ivan', 'Ivan', 1)")
        Dim Role As New clsUserRole With {.IdUser = 2, .IdGroup = 1}
        ' IdDepart left unset is stored as NULL.
        um.AddNewRole(Role)
        Assert.Equal(1L, Scalar("SELECT count(*) FROM sys_user_roles WHERE id_user = 2 AND id_depart IS NULL"))
        Dim Moved As New clsUserRole With {.IdUser = 2, .IdGroup = 1, .IdDepart = 7}
        ' The new values come first, the role to replace second.
        um.UpdateRole(Moved, Role)
        Assert.Equal(7, Scalar("SELECT id_depart FROM sys_user_roles WHERE id_user = 2"))
        ' The administrator's role and user 2's both have group 1.
        Assert.Equal(2, um.ListRoles(IdGroup:=1).RecordCount)
        Assert.Equal(7, um.ListRoles(IdUser:=2)("id_depart").Value)
        ' IdDepart 0 matches the NULL department, so only the administrator's role counts.
        Assert.Equal(1, um.ListRoles(IdGroup:=1, IdDepart:=0).RecordCount)
        Assert.Contains("Не задана группа!", Message(Sub() um.AddNewRole(New clsUserRole With {.IdUser = 2})))
        um.DeleteRole(Moved)
        Assert.Equal(0L, Scalar("SELECT count(*) FROM sys_user_roles WHERE id_user = 2"))
    End Sub

    <Fact>
    Public Sub ProtectedClassesAreManaged()
        Dim sc As clsSecurityClasses = Connect().SecurityManager.SecurityClasses
        Dim Order As New clsSecurityClass With {.Name = "Order", .Description = "Orders", .TableName = "orders", .IdFieldName = "id"}
        ' AddNew assigns ids 1 and 2 and also enters each class in secure_classes, which is why
        ' ListFromSecure counts two.
        sc.AddNew(Order)
        Assert.Equal(1, Order.Id)
        Dim Item As New clsSecurityClass With {.Name = "Item", .Description = "Items", .TableName = "items", .IdFieldName = "id"}
        sc.AddNew(Item)
        Assert.Equal(2, Item.Id)
        Assert.Contains("Некорректное название Объекта безопасности!", Message(Sub() sc.AddNew(New clsSecurityClass)))
        Item.Description = "Goods"
        sc.Update(Item)
        Assert.Equal("Goods", sc.Retrieve("Item").Description)
        ' CShort selects the lookup by id.
        Assert.Equal("Order", sc.Retrieve(CShort(1)).Name)
        Assert.Equal(2, sc.List().RecordCount)
        Assert.Equal(2, sc.ListFromSecure().RecordCount)
        ' DeleteIdSecure and AddNewInSecure touch only secure_classes, by name or by id; List
        ' keeps counting both classes.
        sc.DeleteIdSecure("Item")
        Assert.Equal(1, sc.ListFromSecure().RecordCount)
        sc.AddNewInSecure("Item")
        Assert.Equal(2, sc.ListFromSecure().RecordCount)
        sc.DeleteIdSecure(CShort(2))
        sc.AddNewInSecure(CShort(2))
        ' A name absent from classes_list is refused by both calls.
        Assert.Contains("не описан в таблице Classes", Message(Sub() sc.AddNewInSecure("Nothing such")))
        Assert.Contains("не описан в таблице Classes", Message(Sub() sc.DeleteIdSecure("Nothing such")))
        ' Delete takes the class out of both lists.
        sc.Delete(2)
        Assert.Equal(1, sc.List().RecordCount)
        Assert.Equal(1, sc.ListFromSecure().RecordCount)
    End Sub

    <Fact>
    Public Sub PrivilegesAreManaged()
        AddOrderClass()
        Dim sc As clsSecurityClasses = Connect().SecurityManager.SecurityClasses
        ' An object-list privilege on class 1 that forbids objects 3 and 7.
        Dim List As New clsPrivilege With {.IdSecure = 1, .BasePrivilege = BasePrivilege.secObjectList, .AccessCharacter = AccessCharacter.secAccessForbided}
        List.IdsList.Add(3)
        List.IdsList.Add(7)
        ' It gets id 1 and a generated name: the base privilege's description, " для " and the
        ' class description Orders, as GeneratePrivilegeName shows.
        sc.AddNewPrivilege(List)
        Assert.Equal(1, List.Id)
        Assert.Equal("Список Объектов для Orders", List.Name)
        Assert.Equal(sc.GetBasePrivilegeDescription(BasePrivilege.secObjectList) & " для Orders", sc.GeneratePrivilegeName(List))
        Dim Read As New clsPrivilege With {.IdSecure = 1, .BasePrivilege = BasePrivilege.secReadObject}
        sc.AddNewPrivilege(Read)
        Assert.Equal(2, Read.Id)
        Dim Stored As clsPrivilege = sc.RetrievePrivilege(1)
        Assert.Equal(AccessCharacter.secAccessForbided, Stored.AccessCharacter)
        Assert.Equal(2, Stored.IdsList.Count)
        List.Name = "Hidden orders"
        ' Removing index 1 leaves one id, and UpdatePrivilege rewrites the stored list to match.
        List.IdsList.Remove(1)
        sc.UpdatePrivilege(List)
        Assert.Equal("Hidden orders", sc.RetrievePrivilege(1).Name)
        Assert.Equal(1, sc.RetrievePrivilege(1).IdsList.Count)
        Assert.Equal(2, sc.ListPrivileges(1).RecordCount)
        ' Among class 1's two privileges only the object-list one matches base_privilege = 5.
        Assert.Equal(1, sc.ListPrivileges(1, "base_privilege = 5").RecordCount)
        ' A privilege without a class id is refused, and so is an object-list privilege with an
        ' empty IdsList.
        Assert.Contains("Не указан идентификатор защищаемого класса", Message(Sub() sc.AddNewPrivilege(New clsPrivilege)))
        Assert.Contains("Недопустимая комбинация атрибутов IdsList и BasePrivilege",
                        Message(Sub() sc.AddNewPrivilege(New clsPrivilege With {.IdSecure = 1, .BasePrivilege = BasePrivilege.secObjectList})))
        ' Deleting privilege 1 also deletes its rows in objects_lists.
        sc.DeletePrivilege(1)
        Assert.Equal(1, sc.ListPrivileges().RecordCount)
        Assert.Equal(0L, Scalar("SELECT count(*) FROM objects_lists"))
        ' Turning privilege 2 into an object list and then back with an empty list leaves no
        ' stored ids.
        Read.BasePrivilege = BasePrivilege.secObjectList
        Read.IdsList.Add(4)
        sc.UpdatePrivilege(Read)
        Read.BasePrivilege = BasePrivilege.secReadObject
        Read.IdsList.Clear()
        sc.UpdatePrivilege(Read)
        Assert.Equal(0, sc.RetrievePrivilege(2).IdsList.Count)
    End Sub

    <Fact>
    Public Sub RightsAreGrantedAndWithdrawn()
        AddOrderClass()
        ' Privilege 5 on class 1 with base 3 exists beforehand, so the privileges created below
        ' get ids 6 and 7.
        Sql("INSERT INTO user_group VALUES (2, 'Clerks', 2)", "INSERT INTO sys_user VALUES (2, 'ivan', 'Ivan', 2)",
            "INSERT INTO privileges_list VALUES (5, 1, 3, 'Delete', 1)")
        Dim sm As clsSecurityManager = Connect().SecurityManager
        Dim Read As New clsPrivilege With {.IdSecure = 1, .BasePrivilege = BasePrivilege.secReadObject}
        ' AddUserPrivilege creates the privilege and grants it to user 2; AddGroupPrivilege does
        ' the same for group 2.
        sm.AddUserPrivilege(2, Read)
        Assert.Equal(6, Read.Id)
        Dim Update As New clsPrivilege With {.IdSecure = 1, .BasePrivilege = BasePrivilege.secUpdateObject}
        sm.AddGroupPrivilege(2, Update)
        Assert.Equal(7, Update.Id)
        ' These lookups return the matching privilege id, or 0 when none is held.
        Assert.Equal(6, sm.UserPrivelegesAccessible(2, 1, BasePrivilege.secReadObject))
        Assert.Equal(7, sm.GroupPrivelegesAccessible(2, 1, BasePrivilege.secUpdateObject))
        ' IdPriveleges finds the existing delete privilege of class 1: 5.
        Assert.Equal(5, sm.IdPriveleges(1, BasePrivilege.secDeleteObject))
        ' A grant to group 2 reaches user 2, its member; withdrawing it clears both lookups.
        sm.AddGroupRights(2, 5)
        Assert.Equal(5, sm.UserPrivelegesAccessible(2, 1, BasePrivilege.secDeleteObject))
        sm.DeleteGroupRights(2, 5)
        Assert.Equal(0, sm.UserPrivelegesAccessible(2, 1, BasePrivilege.secDeleteObject))
        Assert.Equal(0, sm.GroupPrivelegesAccessible(2, 1, BasePrivilege.secDeleteObject))
        sm.AddUserRights(2, 5)
        Assert.Equal(5, sm.UserPrivelegesAccessible(2, 1, BasePrivilege.secDeleteObject))
        sm.DeleteUserRights(2, 5)
        Assert.Equal(0, sm.UserPrivelegesAccessible(2, 1, BasePrivilege.secDeleteObject))
    End Sub

    <Fact>
    Public Sub AccessIsCheckedThroughUserAndGroupGrants()
        AddOrderClass()
        ' Every group now has status 2, so only grants count: user 1 holds privileges 1 (read), 3,
        ' 4 and 5 directly and 2 (update) through group 1; 3 lists objects 3 and 7 of Order, 4
        ' lists 5 of Item with last column 2, 5 lists 6 of Item with last column 1, and Other has
        ' none.
        Sql("UPDATE user_group SET status = 2",
            "INSERT INTO classes_list VALUES (2, 'Item', 'Items', 'items', 'id', NULL), (3, 'Other', 'Other', 'other', 'id', NULL)",
            "INSERT INTO privileges_list VALUES (1, 1, 1, 'Read', 1), (2, 1, 2, 'Update', 1), (3, 1, 5, 'Some', 1), (4, 2, 5, 'Not these', 2), (5, 2, 5, 'These', 1)",
            "INSERT INTO user_rights VALUES (1, 1), (1, 3), (1, 4), (1, 5)", "INSERT INTO group_rights VALUES (2, 1)",
            "INSERT INTO objects_lists VALUES (3, 3), (3, 7), (4, 5), (5, 6)")
        Dim sm As clsSecurityManager = Connect().SecurityManager
        Dim Profile As clsUserProfile = sm.CurrentUserProfile
        ' Caching is on by default.
        Assert.True(Profile.UseCaching)
        ' Each check must give the same answer with the cache on and off.
        For Each Caching As Boolean In {True, False}
            Profile.UseCaching = Caching
            Assert.True(Profile.IsActionPossible("Order", BasePrivilege.secReadObject))
            ' A passing check leaves no error description; the failing one below sets the refusal
            ' message.
            Assert.Null(sm.LastErrorDescription)
            Assert.True(Profile.IsActionPossible("Order", BasePrivilege.secUpdateObject))
            Assert.False(Profile.IsActionPossible("Order", BasePrivilege.secDeleteObject))
            Assert.Equal("Нет прав на запись/редактирование справочника!", sm.LastErrorDescription)
            ' The list holds base privileges as untyped values, so they are cast to Integer before
            ' comparing.
            Dim Held As List(Of Integer) = Profile.GetPrivilegesList("Order").Cast(Of Object).Select(Function(p) CInt(p)).ToList()
            Assert.Contains(BasePrivilege.secReadObject, Held)
            Assert.Contains(BasePrivilege.secUpdateObject, Held)
            Assert.DoesNotContain(BasePrivilege.secDeleteObject, Held)
            Assert.True(Profile.GetPrivilegesList().Contains("Order"))
            Assert.Equal(0, Profile.GetPrivilegesList("Other").Count)
            ' Order yields IN 3,7; Item holds privileges 4 and 5, yet only 4's object 5 appears,
            ' as NOT IN; Other yields Nothing, no filter.
            Assert.Equal(" IN ( 3,7) ", Profile.GetAccessibleListAsWhereString("Order"))
            Assert.Equal(" NOT IN ( 5) ", Profile.GetAccessibleListAsWhereString("Item"))
            Assert.Null(Profile.GetAccessibleListAsWhereString("Other"))
        Next
        Profile.UseCaching = True
        ' With caching on, removing the group grant is not seen until RefreshCachedData reloads.
        Sql("DELETE FROM group_rights")
        Assert.True(Profile.IsActionPossible("Order", BasePrivilege.secUpdateObject))
        Profile.RefreshCachedData()
        Assert.False(Profile.IsActionPossible("Order", BasePrivilege.secUpdateObject))
        ' After ClearCache, even the read right still in user_rights reports False while caching
        ' stays on.
        Profile.ClearCache()
        Assert.False(Profile.IsActionPossible("Order", BasePrivilege.secReadObject))
    End Sub
End Class
