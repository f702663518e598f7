' Shared helpers for code that builds SQL text and reads rows through clsCursor and clsDB: enums
' for column types, cursor options, data-access libraries and security settings, plus routines
' that turn empty values into 0, EmptyDate or the unquoted SQL word Null. The date and conversion
' helpers hold no format of their own and read it from the clsDB passed in, so one module serves
' several database dialects. Other functions are plain string and number transforms. Nothing in
' this module assigns EmptyResultset or the Friend error fields.
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Public Module GlobDef
   ''' <summary>
   ''' SqlConvertFunction reads these values to pick a conversion; only Char and VarChar count as
   ''' text there, not WChar or VarWChar.
   ''' </summary>
   Public Enum dbColumnType
      dbColumnTypeChar = 1
      dbColumnTypeVarChar = 2
      dbColumnTypeBit = 3
      dbColumnTypeInteger = 4
      dbColumnTypeSmallInt = 5
      dbColumnTypeNumeric = 6
      dbColumnTypeReal = 7
      dbColumnTypeDoublePrecision = 8
      dbColumnTypeDate = 9
      dbColumnTypeDateTime = 10
      dbColumnTypeTimeStamp = 11
      dbColumnTypeBinary = 12
      dbColumnTypeBLOB = 13
      dbColumnTypeWChar = 14
      dbColumnTypeVarWChar = 15
   End Enum
   Public Enum AccessCharacter
      secAccessAllowed = 1
      secAccessForbided = 2
   End Enum
   Public Enum BasePrivilege
      secReadObject = 1
      secUpdateObject = 2
      secDeleteObject = 3
      secCreateNewObject = 4
      secObjectList = 5
   End Enum
   Public Enum UserGroupType
      secAdministratorGroup = 1
      secUserDefinedGroup = 2
   End Enum
   Public Enum dbCursorLocation
      dbCursorLocationClientSide = 1
      dbCursorLocationServerSide = 2
      dbCursorLocationDefault = 3
   End Enum
   Public Enum dbCursorState
      dbCursorStateClosed = 1
      dbCursorStateOpen = 2
      dbCursorStateConnecting = 3
      dbCursorStateExecuting = 4
      dbCursorStateFetching = 5
   End Enum
   Public Enum dbCursorType
      dbCursorTypeForwardOnly = 1
      dbCursorTypeStatic = 2
      dbCursorTypeKeyset = 3
      dbCursorTypeDynamic = 4
   End Enum
   Public Enum dbLockType
      dbLockTypeReadOnly = 1
      dbLockTypeOptimistic = 2
      dbLockTypePessimistic = 3
      dbLockTypeBatchOptimistic = 4
   End Enum
   ''' <summary>
   ''' IsTableExist branches on these values: RDO and DAO look in the native object's table
   ''' collections, while ADO and ODBC fall through to a test query.
   ''' </summary>
   Public Enum dbTypeLib
      dbTypeLibDAO = 1
      dbTypeLibRDO = 2
      dbTypeLibADO = 3
      dbTypeLibODBC = 4
   End Enum
   Public EmptyResultset As clsCursor
   Friend strErrDesc As String
   Friend lngErrNumber As Integer
   ''' <summary>
   ''' Win32 GetUserNameA: nSize goes in as the buffer size and comes back as the number of
   ''' characters written, including the terminating null.
   ''' </summary>
   Private Declare Function API_GetUserName Lib "advapi32.dll" Alias "GetUserNameA" _
        (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

   ''' <summary>
   ''' Equals the default Date value, so an unassigned Date variable compares equal to it.
   ''' </summary>
   Public Const EmptyDate As Date = #12:00:00 AM#
   ''' <summary>
   ''' Date2 defaults to EmptyDate, so a call with one argument tests only Date1; with two arguments
   ''' the result is True only if both are empty.
   ''' </summary>
   Public Function IsEmptyDate(ByVal Date1 As Date, Optional ByVal Date2 As Date = #12:00:00 AM#) As Boolean
      ' функция проверяет, являются ли обе даты пустыми
      IsEmptyDate = False
      If Date1 = EmptyDate AndAlso Date2 = EmptyDate Then
         IsEmptyDate = True
      End If
   End Function
   ''' <summary>
   ''' Value is late-bound to a Math.Round overload, which rounds midpoints to even: 2.5 with
   ''' precision 0 gives 2, while 3.5 gives 4.
   ''' </summary>
   Public Function Round(ByVal Value As Object, ByVal Precision As Short) As Object
      ' нестабильная функция округления
      Round = System.Math.Round(Value, Precision)
   End Function
   ''' <summary>
   ''' Builds a .NET/VB format pattern: Precision 2 gives "#,##0.00", or "0.00" without the
   ''' separator; zero or negative Precision gives "#,##0" or "0".
   ''' </summary>
   Public Function GenerateNumberFormatString(ByVal Precision As Short, Optional ByVal ThousandSeparator As Boolean = True) As String
      Dim FormatString As String
      ' функция генерации текстовой строки формата числа
      If Precision > 0 Then
         FormatString = "." & New String(CChar("0"), Precision)
      Else
         FormatString = Nothing
      End If
      If ThousandSeparator Then
         FormatString = "#,##0" & FormatString
      Else
         FormatString = "0" & FormatString
      End If
      GenerateNumberFormatString = FormatString
   End Function

   ''' <summary>
   ''' On success the cursor stays on the matching row for the caller to read. Field may be a column
   ''' name or an integral index.
   ''' </summary>
   Public Function FindInResultset(ByRef resultset As clsCursor, _
                                   ByVal Field As Object, _
                                   ByVal Value As Object) As Boolean
      Dim cnt As Integer
      Dim rowNumber As Integer
      ' функция позиционирует resultset на первую запись,
      ' удовлетворяющую условие Field = Value
      ' в случае если такая запись отсутствует, функция
      ' возвращает False

      FindInResultset = False

      ' TypeName gives "Nothing" for a null reference, so a missing cursor returns False without
      ' raising; a cursor that is both BOF and EOF has no rows.
      If TypeName(resultset) = "Nothing" Then Exit Function
      If resultset.EOF And resultset.BOF Then Exit Function
      ' The search rewinds with MoveFirst, which needs a scrollable cursor, so forward-only
      ' cursors are rejected with an error.
      If resultset.CursorType = dbCursorType.dbCursorTypeForwardOnly Then
         Err.Raise(11, , _
                   "Функция FindInResultset не может работать с Resultset'ом типа adOpenForwardOnly. cursor.Namer= <" & Trim(resultset.SQLCode) & ">")
         Exit Function
      End If

      If VarType(Field) <> VariantType.String And _
         TypeName(Field) <> "Integer" And _
         TypeName(Field) <> "Long" And _
         TypeName(Field) <> "Short" Then
         Err.Raise(11, , "Неверный тип параметра field.")
         Exit Function
      End If

      ' With a positive RecordCount the loop visits exactly cnt rows and never moves past the last
      ' one. For cnt = 3 with no match it checks row 1, moves, checks row 2, moves, checks row 3
      ' and stops, leaving the cursor on row 3 rather than at EOF.
      cnt = resultset.RecordCount
      Call resultset.MoveFirst()
      If cnt > 0 Then
         For rowNumber = 1 To cnt
            If resultset(Field).Value = Value Then
               FindInResultset = True
               Exit Function
            Else
               If rowNumber < cnt Then
                  Call resultset.MoveNext()
               End If
            End If
         Next
      Else
         ' Used when RecordCount is zero or negative: rows are scanned until EOF, so a failed
         ' search leaves the cursor at EOF.
         Do While Not resultset.EOF
            If resultset(Field).Value = Value Then
               FindInResultset = True
               Exit Function
            Else
               Call resultset.MoveNext()
            End If
         Loop
      End If
   End Function
   ''' <summary>
   ''' The error handler turns any exception raised while checking the path into False.
   ''' </summary>
   Public Function IsFileExist(ByVal file_name As String) As Boolean
      ' функция проверяет существование файла
      On Error GoTo bye
      IsFileExist = System.IO.File.Exists(file_name)
      Exit Function
bye:
      IsFileExist = False
   End Function
   ''' <summary>
   ''' Looking up a missing name in the RDO or DAO collection raises, and the handler at bye turns
   ''' that into False, so the Else arms are reached only for an empty Name.
   ''' </summary>
   Public Function IsTableExist(ByRef table_name As String, ByRef DB As clsDB) As Boolean
      Dim c_cursor As clsCursor
      ' функция проверяет существование в базе данных таблицы или view
      ' по заданному имени
      On Error GoTo bye
      Select Case DB.TypeLib
         Case dbTypeLib.dbTypeLibRDO
            ' RDO
            With DB(1).GetNativeObject
               If Not .rdoTables(table_name).Name = Nothing Then
                  ' таблица существует
                  IsTableExist = True
               Else
                  ' таблица не существует
                  IsTableExist = False
               End If
            End With
         Case dbTypeLib.dbTypeLibDAO
            ' DAO
            With DB(1).GetNativeObject().Database
               If Not .TableDefs(table_name).Name = Nothing Then
                  ' таблица существует
                  IsTableExist = True
               Else
                  ' таблица не существует
                  IsTableExist = False
               End If
            End With
         ' The count itself is never read: if the query opens, the table or view exists, and any
         ' error, such as an unknown name, jumps to bye. table_name is pasted into the SQL
         ' unquoted.
         Case Else
            ' ADO или ODBC
            c_cursor = DB(1).OpenCursor("Select count(*) From " & table_name, _
                                        dbCursorType.dbCursorTypeStatic, _
                                        dbLockType.dbLockTypeReadOnly, False)
            IsTableExist = True
            c_cursor.CloseCursor()
      End Select
      Exit Function
bye:
      IsTableExist = False
   End Function
   ''' <summary>
   ''' DBNull and the empty string both become 0; every other value, including a non-numeric string,
   ''' passes through unchanged.
   ''' </summary>
   Public Function NullToNumeric(ByVal i As Object) As Object
      ' функция преобразует Null в ноль
      Select Case VarType(i)
         Case VariantType.Object
            If IsDBNull(i) Then
               NullToNumeric = 0
            Else
               NullToNumeric = i
            End If
         Case VariantType.String
            If Len(i) = 0 Then
               NullToNumeric = 0
            Else
               NullToNumeric = i
            End If
         Case VariantType.Null
            NullToNumeric = 0
         Case Else
            NullToNumeric = i
      End Select
   End Function
   ''' <summary>
   ''' Same mapping as NullToNumeric, but with EmptyDate as the result. Other values are converted
   ''' to Date on assignment, so a non-empty string must parse as a date.
   ''' </summary>
   Public Function NullToDate(ByVal i As Object) As Date
      ' функция преобразует Null в дату #12:00:00 AM#
      Select Case VarType(i)
         Case VariantType.Object
            If IsDBNull(i) Then
               NullToDate = #12:00:00 AM#
            Else
               NullToDate = i
            End If
         Case VariantType.String
            If Len(i) = 0 Then
               NullToDate = #12:00:00 AM#
            Else
               NullToDate = i
            End If
         Case VariantType.Null
            NullToDate = #12:00:00 AM#
         Case Else
            NullToDate = i
      End Select
   End Function
   ''' <summary>
   ''' Returns Nothing for DBNull, which VB string comparisons treat as equal to "". Other values
   ''' are converted to String.
   ''' </summary>
   Public Function NullToString(ByVal i As Object) As String
      ' функция преобразует Null в пустую строку
      If IsDBNull(i) Then
         NullToString = Nothing
      Else
         NullToString = i
      End If
   End Function
   ''' <summary>
   ''' Produces text for a SQL statement. Non-numeric input passes through, and a numeric 0
   ''' (including the string "0") becomes the unquoted Null. Other numbers have decimal commas
   ''' turned into dots, so a value shown as "1234,5" under a comma-decimal culture becomes
   ''' "1234.5".
   ''' </summary>
   Public Function NumericToNull(ByVal i As Object) As String
      ' функция преобразует ноль в Null
      If IsNumeric(i) = False Then
         NumericToNull = i
      Else
         If i = 0 Then
            NumericToNull = "Null"
         Else
            NumericToNull = ConvertCommasToDots(i)
         End If
      End If
   End Function
   ''' <summary>
   ''' DBNull, an empty string, EmptyDate and any other type all become the unquoted Null. Other
   ''' values are formatted with DB.InsrtFormatDate, so any quoting or delimiters must come from
   ''' that format string.
   ''' </summary>
   Public Function DateToInsert(ByVal i_date As Object, ByRef DB As clsDB) As String
      ' функция преобразует дату в формат операторов insert, update
      Select Case VarType(i_date)
         Case VariantType.Null
            DateToInsert = "Null"
         Case VariantType.String
            If i_date = Nothing Then
               DateToInsert = "Null"
            Else
               DateToInsert = VB6.Format(i_date, DB.InsrtFormatDate)
            End If
         Case VariantType.Date, VariantType.Object
            If i_date = EmptyDate Then
               DateToInsert = "Null"
            Else
               DateToInsert = VB6.Format(i_date, DB.InsrtFormatDate)
            End If
         Case Else
            DateToInsert = "Null"
      End Select
   End Function
   ''' <summary>
   ''' Same rules as DateToInsert, but uses DB.InsrtFormatDateTime so the time part is kept.
   ''' </summary>
   Public Function DateTimeToInsert(ByVal i_date As Object, ByRef DB As clsDB) As String
      ' функция преобразует дату в формат операторов insert, update
      Select Case VarType(i_date)
         Case VariantType.Null
            DateTimeToInsert = "Null"
         Case VariantType.String
            If i_date = Nothing Then
               DateTimeToInsert = "Null"
            Else
               DateTimeToInsert = VB6.Format(i_date, DB.InsrtFormatDateTime)
            End If
         Case VariantType.Date, VariantType.Object
            If i_date = EmptyDate Then
               DateTimeToInsert = "Null"
            Else
               DateTimeToInsert = VB6.Format(i_date, DB.InsrtFormatDateTime)
            End If
         Case Else
            DateTimeToInsert = "Null"
      End Select
   End Function
   ''' <summary>
   ''' Unlike DateToInsert, a Date equal to EmptyDate is not turned into Null here; it is formatted
   ''' with DB.WhrFormatDate like any other date. Only DBNull, an empty string and unsupported types
   ''' give Null.
   ''' </summary>
   Public Function DateToWhere(ByVal i_date As Object, ByRef DB As clsDB) As String
      ' функция преобразует дату в формат where - условий
      Select Case VarType(i_date)
         Case VariantType.Null
            DateToWhere = "Null"
         Case VariantType.String
            If Len(i_date) = 0 Then
               DateToWhere = "Null"
            Else
               DateToWhere = VB6.Format(i_date, DB.WhrFormatDate)
            End If
         Case VariantType.Date, VariantType.Object
            DateToWhere = VB6.Format(i_date, DB.WhrFormatDate)
         Case Else
            DateToWhere = "Null"
      End Select
   End Function
   ''' <summary>
   ''' Same rules as DateToWhere, using DB.WhrFormatDateTime.
   ''' </summary>
   Public Function DateTimeToWhere(ByVal i_date As Object, ByRef DB As clsDB) As String
      ' функция преобразует дату-время в формат where - условий
      Select Case VarType(i_date)
         Case VariantType.Null
            DateTimeToWhere = "Null"
         Case VariantType.String
            If Len(i_date) = 0 Then
               DateTimeToWhere = "Null"
            Else
               DateTimeToWhere = VB6.Format(i_date, DB.WhrFormatDateTime)
            End If
         Case VariantType.Date, VariantType.Object
            DateTimeToWhere = VB6.Format(i_date, DB.WhrFormatDateTime)
         Case Else
            DateTimeToWhere = "Null"
      End Select
   End Function
   ''' <summary>
   ''' Only the year and month of i_date matter: any April date gives 30, and February gives 29 in a
   ''' leap year and 28 otherwise.
   ''' </summary>
   Public Function LastDayOfTheMonth(ByVal i_date As Date) As Short
      ' функция возвращает день последнего дня месяца
      LastDayOfTheMonth = System.DateTime.DaysInMonth(i_date.Year, i_date.Month)
   End Function
   ''' <summary>
   ''' The 255-character buffer is filled with nulls first. If the API writes nothing, the first
   ''' null is at position 1, so the result is an empty string; the API's return value is not
   ''' checked.
   ''' </summary>
   Public Function GetUserName() As String
      Dim lpBuffer As String
      Dim nSize As Integer
      ' функция возвращает name текущего пользователя в операционной системе
      lpBuffer = New String(Chr(0), 255)
      nSize = 255
      API_GetUserName(lpBuffer, nSize)
      ' InStr gives the 1-based position of the terminator, so subtracting 1 gives the name's
      ' length.
      GetUserName = Left(lpBuffer, InStr(lpBuffer, vbNullChar) - 1)
   End Function
   ''' <summary>
   ''' Only the first character of symbol is used; DeleteSymbol("1 000 000", " ") gives "1000000".
   ''' An empty symbol never matches a one-character Mid result, so the input is returned unchanged.
   ''' </summary>
   Public Function DeleteSymbol(ByVal in_string As String, ByVal symbol As String) As String
      ' функция удаляет из строки заданные символы
      Dim i As Short
      Dim next_ch As String
      Dim out_string As String
      out_string = Space(0)
      symbol = Left(symbol, 1)
      For i = 1 To Len(in_string)
         next_ch = Mid(in_string, i, 1)
         If next_ch <> symbol Then
            out_string = out_string & next_ch
         End If
      Next
      DeleteSymbol = out_string
   End Function
   ''' <summary>
   ''' Every dot is replaced, not only a decimal one, so "1.234.5" becomes "1,234,5". An empty value
   ''' returns Nothing.
   ''' </summary>
   Public Function ConvertDotsToCommas(ByVal Value As Object) As String
      ' функция преобразует десятичные точки в запятые
      Dim c_char, out_string As String
      Dim i As Short
      Value = CStr(Value)
      out_string = Nothing
      For i = 1 To Len(Value)
         c_char = Mid(Value, i, 1)
         If c_char = "." Then
            out_string = out_string & ","
         Else
            out_string = out_string & c_char
         End If
      Next
      ConvertDotsToCommas = out_string
   End Function
   ''' <summary>
   ''' NumericToNull relies on this to make number text usable in SQL whatever the current culture's
   ''' decimal mark is.
   ''' </summary>
   Public Function ConvertCommasToDots(ByVal Value As Object) As String
      ' функция преобразует десятичные запятые в точки
      Dim c_char, out_string As String
      Dim i As Short
      Value = CStr(Value)
      out_string = Nothing
      For i = 1 To Len(Value)
         c_char = Mid(Value, i, 1)
         If c_char = "," Then
            out_string = out_string & "."
         Else
            out_string = out_string & c_char
         End If
      Next
      ConvertCommasToDots = out_string
   End Function

   ''' <summary>
   ''' Only the space character is removed, so tabs and other whitespace stay. " 1 2 3 " gives
   ''' "123", and a blank input returns Nothing.
   ''' </summary>
   Public Function RemoveAllSpaces(ByVal in_string As String) As String
      Dim i As Short
      Dim next_ch As String
      Dim out_string As String
      out_string = Nothing
      in_string = Trim(in_string)
      For i = 1 To Len(in_string)
         next_ch = Mid(in_string, i, 1)
         If next_ch <> " " Then
            out_string = out_string & next_ch
         End If
      Next
      RemoveAllSpaces = out_string
   End Function
   ''' <summary>
   ''' Int rounds toward negative infinity, so negating before and after gives a ceiling at
   ''' Precision decimals. For 2.341 with Precision 2: -100 * 2.341 = -234.1, Int gives -235, and
   ''' dividing by -100 gives 2.35.
   ''' </summary>
   Public Function RoundToTop(ByVal Value As Object, ByVal Precision As Short) As Object
      RoundToTop = Int(-(10 ^ Precision) * Value) / (-(10 ^ Precision))
   End Function
   ''' <summary>
   ''' Truncates toward negative infinity at Precision decimals: 2.349 gives 234.9, then 234, then
   ''' 2.34; -2.341 gives -234.1, then -235, then -2.35.
   ''' </summary>
   Public Function RoundToBottom(ByVal Value As Object, ByVal Precision As Short) As Object
      RoundToBottom = Int((10 ^ Precision) * Value) / (10 ^ Precision)
   End Function
   ''' <summary>
   ''' Text to Date or DateTime, and Date or DateTime to text, use the clsDB's dedicated
   ''' constructors, and strFormat is ignored in those cases. Any other pair is cast by target type
   ''' alone through SqlConvertAll. For example, Numeric to Integer calls
   ''' SqlConvertAll.Construct(Exp, "INTEGER", strFormat).
   ''' </summary>
   Public Function SqlConvertFunction(ByVal Exp As String, ByVal srcDataType As dbColumnType, ByVal trgDataType As dbColumnType, ByRef DB As clsDB, Optional ByVal strFormat As String = Nothing) As String
      Dim SqlType As String

      If (srcDataType = dbColumnType.dbColumnTypeChar Or srcDataType = dbColumnType.dbColumnTypeVarChar) And
         (trgDataType = dbColumnType.dbColumnTypeDate Or trgDataType = dbColumnType.dbColumnTypeDateTime) Then
         SqlConvertFunction = DB.SqlConvertCharToDate.Construct(Exp, Nothing, Nothing)
      ElseIf (srcDataType = dbColumnType.dbColumnTypeDate Or srcDataType = dbColumnType.dbColumnTypeDateTime) And
             (trgDataType = dbColumnType.dbColumnTypeChar Or trgDataType = dbColumnType.dbColumnTypeVarChar) Then
         SqlConvertFunction = DB.SqlConvertDateToChar.Construct(Exp, Nothing, Nothing)
      Else
         Select Case trgDataType
            Case dbColumnType.dbColumnTypeChar, dbColumnType.dbColumnTypeVarChar
               SqlType = "VARCHAR(25)"
            Case dbColumnType.dbColumnTypeNumeric, _
                 dbColumnType.dbColumnTypeReal, _
                 dbColumnType.dbColumnTypeDoublePrecision
               SqlType = "NUMERIC(18,4)"
            Case dbColumnType.dbColumnTypeInteger, _
                 dbColumnType.dbColumnTypeSmallInt
               SqlType = "INTEGER"
            ' Bit, date, binary, BLOB and wide-character targets all fall here and become
            ' VARCHAR(15).
            Case Else
               SqlType = "VARCHAR(15)"
         End Select
         SqlConvertFunction = DB.SqlConvertAll.Construct(Exp, SqlType, strFormat)
      End If
   End Function
   ''' <summary>
   ''' A blank or all-space value becomes the unquoted Null. Otherwise embedded quotes are doubled
   ''' and the text is wrapped in quotes: "O'Neil " gives "'O''Neil'".
   ''' </summary>
   Public Function StringToNull(ByVal strValue As String) As String
      ' функция преобразует текстовую строку в формат, используемый
      ' для вставки ее в текст запроса
      StringToNull = Trim(strValue)
      If Len(StringToNull) = 0 Then
         StringToNull = "Null"
      Else
         StringToNull = "'" & Replace(StringToNull, "'", "''") & "'"
      End If
   End Function
   ''' <summary>
   ''' Quotes are removed rather than escaped, then the text is trimmed and cut to Length. Trimming
   ''' before cutting keeps leading spaces from using up the length: ("  it's long", 4) gives "its
   ''' ".
   ''' </summary>
   Public Function PrepareStringForQuery(ByVal TestString As String, ByVal Length As Short) As String
      ' функция подготавливает строку для запроса
      TestString = Replace(TestString, "'", Nothing)
      TestString = Trim(TestString)
      TestString = Left(TestString, Length)
      PrepareStringForQuery = TestString
   End Function
   ''' <summary>
   ''' Counts matches of the first character of charValue only; ("1.2.3", ".") gives 2, and an empty
   ''' charValue gives 0.
   ''' </summary>
   Public Function CountChar(ByVal i_str As String, ByVal charValue As String) As Short
      Dim i As Short
      charValue = Left(charValue, 1)
      CountChar = 0
      For i = 1 To Len(i_str)
         If Mid(i_str, i, 1) = charValue Then
            CountChar = CountChar + 1
         End If
      Next
   End Function

End Module
