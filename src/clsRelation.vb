''' <summary>
''' Holds one relation row read by clsRelations.FillRelations: the referencing table, its column
''' that holds the referenced id, whether that column is numeric, and the sql_code text.
''' IsFieldNumeric decides whether FindRelations and ReplaceID put the id into SQL bare or quoted
''' with doubled apostrophes. The properties simply wrap private fields. CopyTo creates the target
''' when given Nothing, and since the target is ByRef, the caller receives the new object.
''' </summary>
<System.Runtime.InteropServices.ProgId("clsRelation_NET.clsRelation")> Public Class clsRelation

    Private mRelationTableName As String
    Private mRelationField As String
    Private mIsFieldNumeric As Boolean
    Private mSQL As String

    Public Property RelationTableName() As String
        Get

            RelationTableName = mRelationTableName

        End Get
        Set(ByVal Value As String)

            mRelationTableName = Value

        End Set
    End Property

    Public Property RelationField() As String
        Get

            RelationField = mRelationField

        End Get
        Set(ByVal Value As String)

            mRelationField = Value

        End Set
    End Property

    Public Property IsFieldNumeric() As Boolean
        Get

            IsFieldNumeric = mIsFieldNumeric

        End Get
        Set(ByVal Value As Boolean)

            mIsFieldNumeric = Value

        End Set
    End Property

    Public Property SQL() As String
        Get

            SQL = mSQL

        End Get
        Set(ByVal Value As String)

            mSQL = Value

        End Set
    End Property

    Public Sub CopyTo(ByRef Target As clsRelation)
        If TypeName(Target) = "Nothing" Then
            Target = New clsRelation
        End If
        Target.RelationTableName = RelationTableName
        Target.RelationField = RelationField
        Target.IsFieldNumeric = IsFieldNumeric
        Target.SQL = SQL
    End Sub

End Class
