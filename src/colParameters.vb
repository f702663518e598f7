''' <summary>
''' Holds clsParameter objects: Add stores a new instance filled by CopyTo, never the one passed in.
''' </summary>
Public Class colParameters
    Implements System.Collections.IEnumerable

    Private mCol As Collection

    Public Sub Clear()
        mCol = Nothing
        mCol = New Collection
    End Sub

    ''' <summary>
    ''' Target is emptied first, so it ends with copies of exactly these items. When Target is
    ''' Nothing, a new collection is created and returned through ByRef.
    ''' </summary>
    Public Sub CopyTo(ByRef Target As colParameters)
        Dim Item As clsParameter

        If TypeName(Target) = "Nothing" Then
            Target = New colParameters
        End If

        Target.Clear()


        For Each Item In mCol
            ' ф-я Add - реализует правильное копирование
            Target.Add(Item)
        Next

    End Sub

    Default Public ReadOnly Property Item(ByVal IndexOrId As Object) As clsParameter
        Get

            ' A missing index or key yields a new, unstored clsParameter instead of an error.
            On Error GoTo EmptyResultHandler
            Item = mCol.Item(IndexOrId)

            Exit Property
            ' Return a newly created object
EmptyResultHandler:
            Item = New clsParameter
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

    ' Removes an element from the collection
    Public Sub Remove(ByRef IndexOrId)
        mCol.Remove(IndexOrId)
    End Sub

    ' Adds a clsParameter object to the collection
    Public Sub Add(ByRef Item As clsParameter)
        Dim newObj As clsParameter

        newObj = New clsParameter

        Item.CopyTo(newObj)
        mCol.Add(newObj)

    End Sub

    Public Sub New()
        mCol = New Collection
    End Sub
End Class
