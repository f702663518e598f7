Imports DbServicesAdo
Imports Xunit

''' <summary>
''' goods is referred to by orders.id_goods (numeric) and notes.goods_code (text); units by
''' orders.id_unit (numeric).
''' </summary>
Public Class RelationsTests
    ''' <summary>
    ''' Built anew for every test, because xUnit creates a fresh instance of the class per test
    ''' method.
    ''' </summary>
    Private ReadOnly Relations As clsRelations

    Public Sub New()
        ResetSecurity()
        ' Rebuilds the four tables for each test and registers them; in related_tables the fourth
        ' value is read back as IsFieldNumeric and the fifth as SQL, and only the notes relation
        ' has 1 in the last column.
        Sql("DROP TABLE IF EXISTS goods, units, orders, notes",
            "CREATE TABLE goods (id integer PRIMARY KEY, key_name varchar(10) UNIQUE, name varchar(20))",
            "CREATE TABLE units (id integer PRIMARY KEY, key_name varchar(10) UNIQUE, name varchar(20))",
            "CREATE TABLE orders (id integer PRIMARY KEY, id_goods integer, id_unit integer)",
            "CREATE TABLE notes (id integer PRIMARY KEY, goods_code varchar(10))",
            "DELETE FROM tables", "DELETE FROM related_tables",
            "INSERT INTO tables VALUES (1, 'goods', 'id'), (2, 'orders', 'id'), (3, 'notes', 'id'), (4, 'units', 'id')",
            "INSERT INTO related_tables VALUES (2, 1, 'id_goods', 1, NULL, 0), (3, 1, 'goods_code', 0, 'code', 1), (2, 4, 'id_unit', 1, NULL, 0)",
            "INSERT INTO goods VALUES (1, 'g1', 'bolt'), (2, 'g2', 'nut')",
            "INSERT INTO units VALUES (1, 'u1', 'kg'), (2, 'u2', 'm'), (10, 'u10', 'box'), (20, 'u20', 'pack')",
            "INSERT INTO orders VALUES (1, 1, 10), (2, NULL, 20), (3, NULL, 10)",
            "INSERT INTO notes VALUES (1, '2')")
        Relations = Connect().Relations
    End Sub

    <Fact>
    Public Sub ReferencesAreFoundAndFollowed()
        ' The lookup accepts a table name in another case and with a trailing space.
        Assert.Equal("id", Relations.IdField("Goods "))
        ' Relations come back indexed from 1, orders first and notes second.
        Dim All As colRelations = Relations.FillRelations("goods")
        Assert.Equal(2, All.Count)
        Assert.Equal("orders", All(1).RelationTableName)
        Assert.True(All(1).IsFieldNumeric)
        Assert.Equal("goods_code", All(2).RelationField)
        Assert.False(All(2).IsFieldNumeric)
        Assert.Equal("code", All(2).SQL)
        ' False leaves out the notes relation, the one row with 1 in the last column.
        Assert.Equal(1, Relations.FillRelations("goods", False).Count)
        Assert.True(Relations.FindRelations("goods", 1))
        ' Goods 2 is referenced only by the text '2' in notes, so the text relation is matched
        ' against the id written as text.
        Assert.True(Relations.FindRelations("goods", 2))
        Assert.False(Relations.FindRelations("goods", 2, False))
        ' This removes the only order pointing at goods 1.
        Sql("DELETE FROM orders WHERE id_goods = 1")
        Assert.False(Relations.FindRelations("goods", 1))
    End Sub

    <Fact>
    Public Sub IdsAreReplacedChangedAndPacked()
        ' Units start as 1,2,10,20 and orders' id_unit as 10,20,10; replacing 10 by 2 deletes unit
        ' 10 and repoints orders 1 and 3.
        Relations.ReplaceID("units", 10, 2)
        Assert.Equal("1,2,20", Column("SELECT id FROM units ORDER BY id"))
        Assert.Equal("2,20,2", Column("SELECT id_unit FROM orders ORDER BY id"))

        ' The row itself is renumbered, keeping its key_name, and the reference 20 becomes 30.
        Relations.ChangeId("units", 20, 30)
        Assert.Equal("u20", Column("SELECT key_name FROM units WHERE id = 30"))
        Assert.Equal("2,30,2", Column("SELECT id_unit FROM orders ORDER BY id"))
        ' Id 1 is taken, so the change is refused.
        Dim Refused As Exception = Assert.ThrowsAny(Of Exception)(Sub() Relations.ChangeId("units", 30, 1))
        Assert.Contains("Строка с таким ИДом уже существует!", Refused.Message)
        ' The text relation follows too: goods_code '2' becomes '5'.
        Relations.ChangeId("goods", 2, 5)
        Assert.Equal("5", Column("SELECT goods_code FROM notes"))

        Sql("INSERT INTO units VALUES (4, 'u4', 'roll'), (5, 'u5', 'bag'), (7, 'u7', 'can')", "INSERT INTO orders VALUES (4, NULL, 7)")
        ' Units are now 1,2,4,5,7,30 and id_unit 2,30,2,7; after packing, ids already in 1..6
        ' stay, 7 fills the gap 3 and 30 the gap 6, and orders follow.
        Relations.ChangeAndPackId("units", 1, "key_name")
        Assert.Equal("1,2,3,4,5,6", Column("SELECT id FROM units ORDER BY id"))
        Assert.Equal("u1,u2,u7,u4,u5,u20", Column("SELECT key_name FROM units ORDER BY id"))
        Assert.Equal("2,6,2,3", Column("SELECT id_unit FROM orders ORDER BY id"))
    End Sub

    <Fact>
    Public Sub RelationCollectionsHoldCopies()
        Dim Col As New colRelations
        Dim Rel As New clsRelation With {.RelationTableName = "orders", .RelationField = "id_goods", .IsFieldNumeric = True}
        ' Add stores a copy, so renaming Rel afterwards leaves the stored entry as orders.
        Col.Add(Rel)
        Col.Add(New clsRelation With {.RelationTableName = "notes", .RelationField = "goods_code"})
        Rel.RelationTableName = "changed"
        Assert.Equal("orders", Col(1).RelationTableName)
        Dim Stored As clsRelation = Col(1)
        ' Update still matches the stored entry although Rel's table name changed, and writes into
        ' that same stored object.
        Col.Update(Rel)
        Assert.Same(Stored, Col(1))
        Assert.Equal("changed", Col(1).RelationTableName)
        Assert.ThrowsAny(Of Exception)(Sub() Col.Update(New clsRelation With {.RelationField = "none"}))
        ' An index past the end yields an empty relation instead of throwing.
        Assert.Null(Col(5).RelationField)
        Dim Copy As colRelations = Nothing
        ' CopyTo fills the Nothing target with a new collection of its own objects, so removing
        ' from Col leaves Copy at two and no entry is shared.
        Col.CopyTo(Copy)
        Col.Remove(1)
        Assert.Equal(1, Col.Count)
        Assert.Equal(2, Copy.Count)
        Assert.NotSame(Col(1), Copy(2))
        Col.Clear()
        Assert.Equal(0, Col.Count)
    End Sub
End Class
