''' <summary>
''' Works like colParameters but for clsRelation: Add stores a new instance filled by CopyTo.
''' </summary>
<System.Runtime.InteropServices.ProgId("colRelations_NET.colRelations")> _
Public Class colRelations
Implements System.Collections.IEnumerable
    Private mCol As Collection

    Public Sub Clear()
        mCol = Nothing
        mCol = New Collection
    End Sub

    ''' <summary>
    ''' Target is emptied first and created when Nothing, and the caller receives it through ByRef.
    ''' </summary>
    Public Sub CopyTo(ByRef Target As colRelations)
        Dim Item As clsRelation

        If TypeName(Target) = "Nothing" Then
            Target = New colRelations
        End If

        Target.Clear()


        For Each Item In mCol
            ' ф-я Add - реализует правильное копирование
            Target.Add(Item)
        Next

    End Sub

    Default Public ReadOnly Property Item(ByVal IndexOrId As Object) As clsRelation
        Get

            ' A missing index or key returns a new, unstored clsRelation instead of raising.
            On Error GoTo EmptyResultHandler
            Item = mCol.Item(IndexOrId)

            Exit Property
            ' Return a newly created object
EmptyResultHandler:
            Item = New clsRelation
        End Get
    End Property

    ' Returns the number of elements in the collection
    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property

    ' Returns an enumerator
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mCol.GetEnumerator
    End Function

    ' Updates the existing element in the collection.
    Public Sub Update(ByRef Item As clsRelation)
        ' Copies the values into the first stored element whose RelationField matches, so that
        ' element keeps its identity. When none matches, mCol.Item raises, and there is no
        ' handler here.
        Dim newObj As clsRelation

        For Each newObj In mCol
            If newObj.RelationField = Item.RelationField Then
                Item.CopyTo(newObj)
                Exit Sub
            End If
        Next

        newObj = mCol.Item(Item.RelationField)

    End Sub

    ' Removes an element from the collection
    Public Sub Remove(ByRef IndexOrId)
        mCol.Remove(IndexOrId)
    End Sub

    ' Adds a clsRelation object to the collection
    Public Sub Add(ByRef Item As clsRelation)
        Dim newObj As clsRelation

        newObj = New clsRelation

        Item.CopyTo(newObj)
        mCol.Add(newObj)

    End Sub

    Public Sub New()
        mCol = New Collection
    End Sub
End Class
