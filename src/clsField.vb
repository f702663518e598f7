Option Strict Off
Option Explicit On
<System.Runtime.InteropServices.ProgId("clsField_NET.clsField")> Public Class clsField
    ''' <summary>
    ''' Recordset that OrdinalPosition scans to find this column's position; it must be set through
    ''' ParentCursor before OrdinalPosition is read.
    ''' </summary>
    Private mvarParentCursor As ADODB.Recordset

    ''' <summary>
    ''' Wrapped ADO field that every property except ParentCursor reads or writes, so SetNativeObj
    ''' has to run before any of them is used.
    ''' </summary>
    Dim NativeObj As ADODB.Field
    ''колонка является ключевой
    Public ReadOnly Property KeyColumn() As Boolean
        Get
            ' Attributes is a bit mask, so the key flag is isolated with And, and any nonzero
            ' result means the flag is set.
            KeyColumn = ((NativeObj.Attributes And ADODB.FieldAttributeEnum.adFldKeyColumn) <> 0)
        End Get
    End Property


    Friend WriteOnly Property ParentCursor() As ADODB.Recordset
        Set(ByVal Value As ADODB.Recordset)
            mvarParentCursor = Value
        End Set
    End Property

    ''обновляемая?
    Public ReadOnly Property Updatable() As Boolean
        Get
            Updatable = ((NativeObj.Attributes And ADODB.FieldAttributeEnum.adFldUpdatable) <> 0)
        End Get
    End Property

    ''' <summary>
    ''' Cached zero-based position, where 0 means not yet computed, so for the first column the scan
    ''' below runs again on every read.
    ''' </summary>
    Dim mvarPosition As Short

    ''Порядковый номер колонки в курсоре
    Public ReadOnly Property OrdinalPosition() As Short
        Get
            Dim fld As ADODB.Field
            Dim i As Short

            ' The position is found by walking the parent cursor's fields in order and counting
            ' until a name matches this field's name, so the first field with that name wins. For
            ' fields id, name and price, a field named price gives 2. If no name matches, the
            ' count ends at the number of fields.
            If mvarPosition = 0 Then
                i = 0

                For Each fld In mvarParentCursor.Fields
                    If fld.Name = NativeObj.Name Then Exit For
                    i = i + 1
                Next
                mvarPosition = i
            End If

            OrdinalPosition = mvarPosition

        End Get
    End Property

    ''точность
    Public ReadOnly Property Precision() As Short
        Get
            Precision = NativeObj.Precision
        End Get
    End Property

    ''Scale
    Public ReadOnly Property NumericScale() As Short
        Get
            NumericScale = NativeObj.NumericScale
        End Get
    End Property

    ''тип столбца
    Public ReadOnly Property ColumnType() As GlobDef.dbColumnType
        Get
            Dim type As ADODB.DataTypeEnum
            type = NativeObj.Type
            ' Branches are tested from the top down. adLongVarChar already matches the VarChar
            ' branch, so only adLongVarBinary and adLongVarWChar reach the BLOB branch. adBoolean
            ' maps to SmallInt, adTinyInt to Bit and adGUID to Integer.
            If type = ADODB.DataTypeEnum.adBigInt Or type = ADODB.DataTypeEnum.adGUID Then
                ColumnType = GlobDef.dbColumnType.dbColumnTypeInteger
            ElseIf type = ADODB.DataTypeEnum.adTinyInt Then
                ColumnType = GlobDef.dbColumnType.dbColumnTypeBit
            ElseIf type = ADODB.DataTypeEnum.adChar Then
                ColumnType = GlobDef.dbColumnType.dbColumnTypeChar
            ElseIf type = ADODB.DataTypeEnum.adDate Then
                ColumnType = GlobDef.dbColumnType.dbColumnTypeDate
            ElseIf type = ADODB.DataTypeEnum.adDecimal Or type = ADODB.DataTypeEnum.adNumeric Then
                ColumnType = GlobDef.dbColumnType.dbColumnTypeNumeric
            ElseIf type = ADODB.DataTypeEnum.adDouble Then
                ColumnType = GlobDef.dbColumnType.dbColumnTypeDoublePrecision
            ElseIf type = ADODB.DataTypeEnum.adInteger Or type = ADODB.DataTypeEnum.adSmallInt Or type = ADODB.DataTypeEnum.adBoolean Then
                ColumnType = GlobDef.dbColumnType.dbColumnTypeSmallInt
            ElseIf type = ADODB.DataTypeEnum.adVarChar Or type = ADODB.DataTypeEnum.adLongVarChar Then
                ColumnType = GlobDef.dbColumnType.dbColumnTypeVarChar
            ElseIf type = ADODB.DataTypeEnum.adDBTime Or type = ADODB.DataTypeEnum.adDBTimeStamp Then
                ColumnType = GlobDef.dbColumnType.dbColumnTypeTimeStamp
            ElseIf type = ADODB.DataTypeEnum.adBinary Or type = ADODB.DataTypeEnum.adVarBinary Then
                ColumnType = GlobDef.dbColumnType.dbColumnTypeBinary
            ElseIf type = ADODB.DataTypeEnum.adWChar Then
                ColumnType = GlobDef.dbColumnType.dbColumnTypeWChar
            ElseIf type = ADODB.DataTypeEnum.adVarWChar Then
                ColumnType = GlobDef.dbColumnType.dbColumnTypeVarWChar
            ElseIf type = ADODB.DataTypeEnum.adLongVarBinary Or type = ADODB.DataTypeEnum.adLongVarChar Or type = ADODB.DataTypeEnum.adLongVarWChar Then
                ColumnType = GlobDef.dbColumnType.dbColumnTypeBLOB
            Else
                ' Any ADO type not listed above, such as adSingle or adCurrency, is reported as
                ' VarChar.
                ColumnType = GlobDef.dbColumnType.dbColumnTypeVarChar
            End If
        End Get
    End Property

    ''Defined size in characters of the field
    Public ReadOnly Property ColumnSize() As Integer
        Get
            ' DefinedSize is the size declared for the column, while Size below returns
            ' ActualSize, the length of the value in the current record.
            ColumnSize = NativeObj.DefinedSize
        End Get
    End Property

    ''Size of the data (in bytes)
    Public ReadOnly Property Size() As Integer
        Get
            Size = NativeObj.ActualSize
        End Get
    End Property

    ''Current value of the field (its contents)
    Public Property Value() As Object
        Get
            ' Reads and writes go straight to the ADO field, so they act on whatever record the
            ' parent recordset is positioned on.
            Value = NativeObj.Value
        End Get

        Set(ByVal Value As Object)
            NativeObj.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the wrapped ADODB.Field typed as Object, for callers that need ADO members this
    ''' class does not wrap.
    ''' </summary>
    Public ReadOnly Property GetNativeObject() As Object 'родной объект
        Get
            GetNativeObject = NativeObj
        End Get
    End Property

    Public ReadOnly Property ColumnName() As String
        Get
            ColumnName = NativeObj.Name
        End Get
    End Property

    ''' <summary>
    ''' The field is only stored, and the caller's variable is not reassigned even though it is
    ''' passed ByRef.
    ''' </summary>
    Friend Sub SetNativeObj(ByRef iColumn As ADODB.Field)
        NativeObj = iColumn
    End Sub
End Class
