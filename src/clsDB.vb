Option Strict Off
Option Explicit On
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ADODB
<ProgId("clsDB_NET.clsDB")> _
Public Class clsDB
    ''' <summary>
    ''' Holds the data source name, taken from the Initialize argument or read from the provider's
    ''' "Data Source Name" property; CloseDB clears it.
    ''' </summary>
    Private i_DSN As String
    Private i_DBName As String 'имя базы данных
    ''' <summary>
    ''' Only read back through TypeLib; nothing in this class assigns it after the default.
    ''' </summary>
    Private i_Type As Short = GlobDef.dbTypeLib.dbTypeLibADO

    ''' <summary>
    ''' These four date formats and ConcatOperator are filled by SetSqlFeatures from the dbmsdef.xml
    ''' entry that matches the connected DBMS.
    ''' </summary>
    Public InsrtFormatDate As String
    Public WhrFormatDate As String
    Public InsrtFormatDateTime As String
    Public WhrFormatDateTime As String
    Public ConcatOperator As String


    ''' <summary>
    ''' Each object is filled field by field from the matching Sql* element of the DBMS entry;
    ''' fields whose elements are absent keep the values the object already has.
    ''' </summary>
    Public SqlConvertDateToChar As New clsConvertFunction
    Public SqlConvertCharToDate As New clsConvertFunction
    Public SqlConvertAll As New clsConvertFunction

    'Идентификатор объекта, содержащий информацию о пользователе
    Private i_security_manager As clsSecurityManager

    ''' <summary>
    ''' Zero means SetConnect leaves the provider's default; after each successful open it is
    ''' overwritten with the value the connection actually uses.
    ''' </summary>
    Private mvarCommandTimeout As Integer

    Private mvarConnectionTimeout As Integer

    ''' <summary>
    ''' Empty until the first connection opens, then holds the provider's expanded string, so later
    ''' OpenConnect calls reuse exactly the same settings.
    ''' </summary>
    Private mvarConnectionString As String

    ''' <summary>
    ''' Keeps the string exactly as passed in or built by Initialize or InitializeByCmdLine, before
    ''' the provider rewrites it.
    ''' </summary>
    Public OriginalConnectionString As String

    ''' <summary>
    ''' Default is treated like client side when a connection is opened.
    ''' </summary>
    Private mvarCursorLocation As GlobDef.dbCursorLocation = GlobDef.dbCursorLocation.dbCursorLocationDefault

    ''' <summary>
    ''' 1-based collection of clsConnection keyed by CStr(Id); Initialize and InitializeByCmdLine
    ''' replace it, so it must exist before any connection property is read.
    ''' </summary>
    Public OpenConnections As Collection


    ''' <summary>
    ''' Set from the p_IdDepart argument of Initialize or parsed from the command line; 0 when
    ''' absent.
    ''' </summary>
    Private mIdDepart As Integer
    Public ReadOnly Property IdDepart() As Integer
        Get
            IdDepart = mIdDepart
        End Get
    End Property

    Public ReadOnly Property Relations() As clsRelations
        Get
            ' Created on first access and bound to this instance, so every caller shares the same
            ' clsRelations.
            If TypeName(pRelations) = "Nothing" Then
                pRelations = New clsRelations
                pRelations.SetRootObj(Me)
            End If
            Relations = pRelations

        End Get
    End Property

    Private pRelations As clsRelations

    ''' <summary>
    ''' Returns Nothing for a number past the end; numbers below 1 go straight to the Collection,
    ''' which raises an error for them.
    ''' </summary>
    Default Public ReadOnly Property Connection(ByVal Number As Short) As clsConnection
        Get
            If Number <= OpenConnections.Count Then
                Connection = OpenConnections.Item(Number)
            Else
                Connection = Nothing
            End If
        End Get
    End Property

    Public Function Item(ByVal Number As Short) As clsConnection
        Return Connection(Number)
    End Function

    ''' <summary>
    ''' Opens an additional connection with the stored connection string and settings; it only works
    ''' after an Initialize call has set them.
    ''' </summary>
    Public Function OpenConnect() As clsConnection
        OpenConnect = SetConnect(mvarConnectionString)
    End Function

    ''' <summary>
    ''' A non-empty mvarConnectionString overrides the argument, so only the first connection (or
    ''' one opened before ConnectionString is set) uses the string passed in.
    ''' </summary>
    Private Function SetConnect(Optional ByRef Connection As String = Nothing) As clsConnection
        Dim i As Short
        Dim ConnNumber As Short
        Dim conn As ADODB.Connection
        Dim NewConnect As New clsConnection
        If Len(mvarConnectionString) > 0 Then
            Connection = mvarConnectionString
        End If
        ' Starts with Count + 1 and bumps it once for each matching existing Id in collection
        ' order; for example existing ids 1 and 3 give 3, which matches the second item, so the
        ' new Id is 4.
        ConnNumber = OpenConnections.Count + 1
        NewConnect.Id = ConnNumber
        If ConnNumber > 1 Then
            For i = 1 To ConnNumber - 1
                If NewConnect.Id = OpenConnections.Item(i).id Then
                    NewConnect.Id = NewConnect.Id + 1
                End If
            Next
        End If
        On Error GoTo ConnectError
        conn = New ADODB.Connection
        With conn
            If mvarCommandTimeout > 0 Then
                .CommandTimeout = mvarCommandTimeout
            End If
            If mvarConnectionTimeout > 0 Then
                .ConnectionTimeout = mvarConnectionTimeout
            End If
            ' Any value other than server side, including Default, makes the connection use
            ' client-side cursors.
            Select Case mvarCursorLocation
                Case GlobDef.dbCursorLocation.dbCursorLocationClientSide, GlobDef.dbCursorLocation.dbCursorLocationDefault
                    .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                Case GlobDef.dbCursorLocation.dbCursorLocationServerSide
                    .CursorLocation = ADODB.CursorLocationEnum.adUseServer
            End Select
        End With
        ' If the first open fails, control jumps to PromptConnect for a single retry.
        On Error GoTo PromptConnect
        conn.Open(Connection)
        GoTo Connected
PromptConnect:
        ' Clears the active error so that a new handler can be installed; without it, an error in
        ' the retry would not reach ConnectError.
        On Error GoTo -1
        On Error GoTo ConnectError
        ' The retry runs with the provider's Prompt property set; a failure here goes to
        ' ConnectError.
        conn.Properties("Prompt").Value = 1
        conn.Open(Connection)
Connected:
        With conn
            ' Copies the settings the provider actually applied back into the fields, so
            ' connections opened later match this one.
            mvarConnectionString = .ConnectionString
            mvarCommandTimeout = .CommandTimeout
            mvarConnectionTimeout = .ConnectionTimeout
            ' Any location other than adUseClient is recorded as server side.
            mvarCursorLocation = IIf(.CursorLocation = ADODB.CursorLocationEnum.adUseClient, GlobDef.dbCursorLocation.dbCursorLocationClientSide, GlobDef.dbCursorLocation.dbCursorLocationServerSide)
        End With
        NewConnect.SetNativeObj(conn)
        NewConnect.RootObj = Me
        ' Keyed by the Id text, so the key and the generated Id stay unique together.
        OpenConnections.Add(NewConnect, CStr(NewConnect.Id))
        Return NewConnect
' Reached only on failure; re-raises with the same error number and a localized prefix on the
' description.
ConnectError:
        Err.Raise(Err.Number, , "Соединение с Базой Данных - " & Err.Description)
    End Function

    Public Property ConnectionString() As String
        Get

            ConnectionString = mvarConnectionString

        End Get
        Set(ByVal Value As String)
            ' Trimmed on assignment; once non-empty it replaces the string passed to SetConnect.
            mvarConnectionString = Trim(Value)
        End Set
    End Property

    Public Property CommandTimeout() As Integer
        Get

            CommandTimeout = mvarCommandTimeout

        End Get
        Set(ByVal Value As Integer)
            ' Applied at once to every open connection as well as to future ones.
            mvarCommandTimeout = Value
            Dim cur_conn As clsConnection
            For Each cur_conn In OpenConnections
                cur_conn.GetNativeObject.CommandTimeout = Value
            Next
        End Set
    End Property

    Public Property ConnectionTimeout() As Integer
        Get

            ConnectionTimeout = mvarConnectionTimeout

        End Get
        Set(ByVal Value As Integer)
            ' Only affects connections opened afterwards, because SetConnect applies it just
            ' before Open.
            mvarConnectionTimeout = Value
        End Set
    End Property


    Public Property CursorLocation() As GlobDef.dbCursorLocation
        Get

            CursorLocation = mvarCursorLocation

        End Get
        Set(ByVal Value As GlobDef.dbCursorLocation)
            ' Only stored; SetConnect reads it when the next connection is opened.
            mvarCursorLocation = Value
            Select Case Value
                Case GlobDef.dbCursorLocation.dbCursorLocationClientSide
                Case GlobDef.dbCursorLocation.dbCursorLocationServerSide
                Case GlobDef.dbCursorLocation.dbCursorLocationDefault
            End Select
        End Set
    End Property

    Public ReadOnly Property DBMS_Name() As String
        Get
            ' This and the following provider properties read from connection 1, so they need at
            ' least one open connection.
            DBMS_Name = Me(1).GetNativeObject.Properties("DBMS Name").value

        End Get
    End Property
    Public ReadOnly Property DBMS_Version() As String
        Get
            DBMS_Version = Me(1).GetNativeObject.Properties("DBMS Version").value
        End Get
    End Property


    Public ReadOnly Property DBName() As String
        Get
            DBName = i_DBName
        End Get
    End Property


    Public ReadOnly Property DriverName() As String
        Get
            DriverName = Me(1).GetNativeObject.Provider

        End Get
    End Property

    Public ReadOnly Property DriverVersion() As String
        Get
            DriverVersion = Me(1).GetNativeObject.Version
        End Get
    End Property

    Private Sub SetSqlFeatures()
        Dim XmlDoc As XmlDocument
        Dim SelectPath As String
        Dim path As String
        ' dbmsdef.xml must sit in the application directory; the entry is chosen by comparing its
        ' Name attribute with DBMS_Name, so a connection must already be open.
        path = My.Application.Info.DirectoryPath & "\dbmsdef.xml"
        XmlDoc = New XmlDocument
        XmlDoc.Load(path)
        SelectPath = "/DBMSDEF/DBMS [@Name = '" & DBMS_Name & "']"
        Dim DBMS_NODE As XmlNode
        DBMS_NODE = XmlDoc.DocumentElement.SelectSingleNode(SelectPath)

        If TypeName(DBMS_NODE) = "Nothing" Then
            Err.Raise(vbObjectError + 1, , "В файле описаний: " & path & vbCrLf & " нет параметров для СУБД: " & DBMS_Name & "!")
            XmlDoc = Nothing
            Exit Sub
        End If
        Dim Node1 As XmlNode
        'InsertFormatDate
        Node1 = DBMS_NODE.SelectSingleNode("./InsertFormatDate")
        ' Each of these five child elements must exist, otherwise Node1 is Nothing and reading
        ' InnerText fails.
        Me.InsrtFormatDate = Node1.InnerText

        Node1 = DBMS_NODE.SelectSingleNode("./WhrFormatDate")
        Me.WhrFormatDate = Node1.InnerText

        Node1 = DBMS_NODE.SelectSingleNode("./InsertFormatDateTime")
        Me.InsrtFormatDateTime = Node1.InnerText

        Node1 = DBMS_NODE.SelectSingleNode("./WhrFormatDateTime")
        Me.WhrFormatDateTime = Node1.InnerText

        Node1 = DBMS_NODE.SelectSingleNode("./ConcatOperator")
        Me.ConcatOperator = Node1.InnerText

        Dim ConvertNode As XmlNode
        Dim Function_Node As XmlNode
        ConvertNode = DBMS_NODE.SelectSingleNode("./SqlConvertDateToChar")
        ' Children are matched by local name in document order; a later element with the same name
        ' overwrites an earlier one.
        For Each Function_Node In ConvertNode.ChildNodes
            With SqlConvertDateToChar
                If Function_Node.LocalName = "Name" Then
                    ' A blank Name stops reading this block, so elements that follow it are
                    ' ignored and the fields keep their earlier values.
                    If Len(Trim(Function_Node.InnerText)) = 0 Then
                        Exit For
                    End If
                    .Name = Function_Node.InnerText
                End If
                If Function_Node.LocalName = "PositionForExp" Then
                    ' Non-numeric positions are skipped, leaving the previous value in place.
                    If IsNumeric(Function_Node.InnerText) Then
                        .PositionForExp = Function_Node.InnerText
                    End If
                End If
                ' The element is named PositionForDateType but fills the PositionForDataType
                ' field.
                If Function_Node.LocalName = "PositionForDateType" Then
                    If IsNumeric(Function_Node.InnerText) Then
                        .PositionForDataType = Function_Node.InnerText
                    End If
                End If
                If Function_Node.LocalName = "PositionForFormat" Then
                    If IsNumeric(Function_Node.InnerText) Then
                        .PositionForFormat = Function_Node.InnerText
                    End If
                End If
                If Function_Node.LocalName = "Delimiter1" Then
                    .Delimiter1 = Function_Node.InnerText
                    ' Pads the delimiter for direct insertion into SQL text: "," becomes ", ",
                    ' while any other text such as AS becomes " AS ".
                    If .Delimiter1 <> "," Then
                        .Delimiter1 = " " & .Delimiter1 & " "
                    Else
                        .Delimiter1 = .Delimiter1 & " "
                    End If
                End If
                If Function_Node.LocalName = "Delimiter2" Then
                    .Delimiter2 = Function_Node.InnerText
                    If .Delimiter2 <> "," Then
                        .Delimiter2 = " " & .Delimiter2 & " "
                    Else
                        .Delimiter2 = .Delimiter2 & " "
                    End If
                End If
                If Function_Node.LocalName = "DefDataType" Then
                    .DefDataType = Function_Node.InnerText
                End If
                If Function_Node.LocalName = "DefFormat" Then
                    .DefFormat = Function_Node.InnerText
                End If
            End With
        Next

        ' Parsed the same way as the date-to-char block above.
        ConvertNode = DBMS_NODE.SelectSingleNode("./SqlConvertCharToDate")
        For Each Function_Node In ConvertNode.ChildNodes
            With SqlConvertCharToDate
                If Function_Node.LocalName = "Name" Then
                    If Len(Trim(Function_Node.InnerText)) = 0 Then
                        Exit For
                    End If
                    .Name = Function_Node.InnerText
                End If
                If Function_Node.LocalName = "PositionForExp" Then
                    If IsNumeric(Function_Node.InnerText) Then
                        .PositionForExp = Function_Node.InnerText
                    End If
                End If
                If Function_Node.LocalName = "PositionForDateType" Then
                    If IsNumeric(Function_Node.InnerText) Then
                        .PositionForDataType = Function_Node.InnerText
                    End If
                End If
                If Function_Node.LocalName = "PositionForFormat" Then
                    If IsNumeric(Function_Node.InnerText) Then
                        .PositionForFormat = Function_Node.InnerText
                    End If
                End If
                If Function_Node.LocalName = "Delimiter1" Then
                    .Delimiter1 = Function_Node.InnerText
                    If .Delimiter1 <> "," Then
                        .Delimiter1 = " " & .Delimiter1 & " "
                    Else
                        .Delimiter1 = .Delimiter1 & " "
                    End If
                End If
                If Function_Node.LocalName = "Delimiter2" Then
                    .Delimiter2 = Function_Node.InnerText
                    If .Delimiter2 <> "," Then
                        .Delimiter2 = " " & .Delimiter2 & " "
                    Else
                        .Delimiter2 = .Delimiter2 & " "
                    End If
                End If
                If Function_Node.LocalName = "DefDataType" Then
                    .DefDataType = Function_Node.InnerText
                End If
                If Function_Node.LocalName = "DefFormat" Then
                    .DefFormat = Function_Node.InnerText
                End If
            End With
        Next

        ConvertNode = DBMS_NODE.SelectSingleNode("./SqlConvertAll")
        For Each Function_Node In ConvertNode.ChildNodes
            With SqlConvertAll
                If Function_Node.LocalName = "Name" Then
                    If Len(Trim(Function_Node.InnerText)) = 0 Then
                        ' Exit Sub has the same effect as Exit For here, since this is the last
                        ' block.
                        Exit Sub
                    End If
                    .Name = Function_Node.InnerText
                End If
                If Function_Node.LocalName = "PositionForExp" Then
                    If IsNumeric(Function_Node.InnerText) Then
                        .PositionForExp = Function_Node.InnerText
                    End If
                End If
                If Function_Node.LocalName = "PositionForDateType" Then
                    If IsNumeric(Function_Node.InnerText) Then
                        .PositionForDataType = Function_Node.InnerText
                    End If
                End If
                If Function_Node.LocalName = "PositionForFormat" Then
                    If IsNumeric(Function_Node.InnerText) Then
                        .PositionForFormat = Function_Node.InnerText
                    End If
                End If
                If Function_Node.LocalName = "Delimiter1" Then
                    .Delimiter1 = Function_Node.InnerText
                    If .Delimiter1 <> "," Then
                        .Delimiter1 = " " & .Delimiter1 & " "
                    Else
                        .Delimiter1 = .Delimiter1 & " "
                    End If
                End If
                If Function_Node.LocalName = "Delimiter2" Then
                    .Delimiter2 = Function_Node.InnerText
                    If .Delimiter2 <> "," Then
                        .Delimiter2 = " " & .Delimiter2 & " "
                    Else
                        .Delimiter2 = .Delimiter2 & " "
                    End If
                End If

                If Function_Node.LocalName = "DefDataType" Then
                    .DefDataType = Function_Node.InnerText
                End If
                If Function_Node.LocalName = "DefFormat" Then
                    .DefFormat = Function_Node.InnerText
                End If
            End With
        Next
    End Sub

    Public Sub CloseDB()
        Dim connect As clsConnection
        On Error GoTo closeError
        ' Each connection is closed but stays in OpenConnections, so Connection(n) still returns
        ' it afterwards.
        For Each connect In OpenConnections
            connect.CloseConnect()
        Next
        i_DSN = vbNullString

        Exit Sub
closeError:
        ' Re-raises with the same error number and a localized prefix on the description.
        Err.Raise(Err.Number, , "База Данных - " & Err.Description)

    End Sub

    Public ReadOnly Property TypeLib() As GlobDef.dbTypeLib
        Get
            TypeLib = i_Type
        End Get
    End Property

    Public ReadOnly Property DSN() As String
        Get
            DSN = i_DSN
        End Get
    End Property

    ''' <summary>
    ''' Returns "1" for an empty table or a NULL maximum; otherwise it starts from the largest
    ''' IdFieldName value and counts upward until no row uses that number as its key.
    ''' </summary>
    Public Function GenerateKeyName(ByVal KeyFieldName As String, ByVal IdFieldName As String, ByVal TableName As String) As String
        Dim c As clsCursor

        c = Me(1).OpenCursor("select MAX(" & IdFieldName & ") FROM " & TableName, dbCursorType.dbCursorTypeStatic, dbLockType.dbLockTypeReadOnly, 0)
        If (c.EOF And c.BOF) OrElse IsDBNull(c(0).Value) Then
            GenerateKeyName = "1"
            c.CloseCursor()
        Else
            GenerateKeyName = c(0).Value
            ' Each pass closes the previous cursor and looks up the candidate; for example, with a
            ' maximum id of 7 and keys "7" and "8" already taken, the candidate goes 7, then 8,
            ' then 9, and "9" is returned.
            Do
                c.CloseCursor()
                c = Me(1).OpenCursor("select " & IdFieldName & " FROM " & TableName & " WHERE " & KeyFieldName & "='" & GenerateKeyName & "'", dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, 0)
                If c.RecordCount > 0 Then
                    ' Option Strict Off lets the integer sum turn back into the String result.
                    GenerateKeyName = CInt(GenerateKeyName) + 1
                End If

            Loop While c.RecordCount > 0
            c.CloseCursor()
        End If

    End Function

    ''' <summary>
    ''' Returns the cleaned key, or a generated one when the key is empty after cleaning; it raises
    ''' an error when another record already has the same key.
    ''' </summary>
    Public Function TestKeyName(ByVal KeyName As String, ByVal KeyFieldName As String, ByVal IdFieldName As String, ByVal TableName As String, ByVal Length As Short, ByVal CurrentId As String) As String
        Dim c As clsCursor
        Dim IdValue As Long
        TestKeyName = vbNullString
        ' Cleaned and limited to Length before use, so an empty result after cleaning triggers
        ' generation.
        KeyName = PrepareStringForQuery(KeyName, Length)
        If Len(KeyName) = 0 Then
            KeyName = GenerateKeyName(KeyFieldName, IdFieldName, TableName)
        Else
            ' CurrentId must be a whole number, optionally signed and padded with spaces; it is
            ' parsed with the invariant culture and written back into the SQL the same way, so no
            ' culture-specific digits or separators reach the query.
            If Not Long.TryParse(Trim(CurrentId), NumberStyles.Integer, CultureInfo.InvariantCulture, IdValue) Then
                Err.Raise(vbObjectError + 1, , "Некорректный идентификатор записи!")
                Exit Function
            End If
            ' Excludes the current record, so a record may keep its own key when it is saved
            ' again.
            c = Me(1).OpenCursor("select " & IdFieldName & " FROM " & TableName & " WHERE " & KeyFieldName & "='" & KeyName & "' AND " & IdFieldName & "<>" & IdValue.ToString(CultureInfo.InvariantCulture), dbCursorType.dbCursorTypeForwardOnly, dbLockType.dbLockTypeReadOnly, 0)
            If c.RecordCount > 0 Then
                c.CloseCursor()
                Err.Raise(vbObjectError + 1, , "Такой код уже существует!")
                Exit Function
            End If
            c.CloseCursor()
        End If
        TestKeyName = KeyName
    End Function

    ''' <summary>
    ''' Call this (or InitializeByCmdLine) before anything else; it opens connection 1, loads the
    ''' SQL dialect settings, reads the DSN and catalog, and sets up the security manager.
    ''' </summary>
    Sub Initialize(Optional ByVal DSN As String = vbNullString, Optional ByVal UserName As String = vbNullString, Optional ByVal Password As String = vbNullString, Optional ByVal ConnectString As String = vbNullString, Optional ByVal ForReadOnly As Boolean = False, Optional ByVal p_IdDepart As Integer = 0)

        DSN = Trim(DSN)
        UserName = Trim(UserName)
        Password = Trim(Password)
        ConnectString = Trim(ConnectString)
        mIdDepart = p_IdDepart
        ' Without an explicit connection string, one is built from the DSN parts; for example DSN
        ' "MyDsn", a blank user and password "x" give "DSN=MyDsn;UID=" followed by the result of
        ' GetUserName and ";PWD=x".
        If (Len(ConnectString) = 0) Then
            If Len(UserName) = 0 Then
                UserName = GetUserName
            End If

            ConnectString = "DSN=" & DSN & ";UID=" & UserName & ";PWD=" & Password
        End If
        OriginalConnectionString = ConnectString
        On Error GoTo InitError

        ' A fresh collection makes the first connection Id 1, which is what Me(1) reads in the
        ' steps below.
        OpenConnections = Nothing
        OpenConnections = New Collection
        ' Must run before SetSqlFeatures and the provider lookups, because all of them read
        ' connection 1.
        SetConnect(ConnectString)
        EmptyResultset = New clsCursor
        SetSqlFeatures()


        ' An empty DSN argument (for example when a full connection string was given) is filled
        ' from the provider's own data source name.
        If (Len(DSN) = 0) Then
            Me.i_DSN = Me(1).GetNativeObject.Properties("Data Source Name").value
        Else
            i_DSN = DSN
        End If
        i_DBName = Me(1).GetNativeObject.Properties("Current Catalog").value

        i_security_manager = New clsSecurityManager
        ' Only blank when ConnectString was supplied without a user name, since the DSN branch
        ' already filled it.
        If (Len(UserName) = 0) Then
            UserName = GetUserName()
        End If
        i_security_manager.Initialize(Me, UserName)
        Exit Sub
InitError:
        Err.Raise(Err.Number, , "Инициализация Базы Данных - " & Err.Description)
    End Sub

    ''' <summary>
    ''' Same sequence as Initialize, but the connection string and department id come from the
    ''' command line, the DSN is always read from the provider, and the user is always taken from
    ''' GetUserName.
    ''' </summary>
    Sub InitializeByCmdLine(Optional ByVal CmdLine As String = Nothing)

        Dim ConString As String
        ConString = vbNullString


        On Error GoTo InitError
        ' mIdDepart is passed by reference and keeps its previous value when the command line has
        ' no ConnectionString= part.
        ParseCmdLine(CmdLine, ConString, mIdDepart)

        OriginalConnectionString = ConString

        OpenConnections = Nothing
        OpenConnections = New Collection
        SetConnect(ConString)
        EmptyResultset = New clsCursor
        SetSqlFeatures()
        Me.i_DSN = Me(1).GetNativeObject.Properties("Data Source Name").value
        i_DBName = Me(1).GetNativeObject.Properties("Current Catalog").value

        i_security_manager = New clsSecurityManager
        Dim UserName As String
        UserName = GetUserName()
        i_security_manager.Initialize(Me, UserName)
        Exit Sub
InitError:
        Err.Raise(Err.Number, , "Инициализация Базы Данных - " & Err.Description)
    End Sub

    Public ReadOnly Property SecurityManager() As clsSecurityManager
        Get
            SecurityManager = i_security_manager
        End Get
    End Property


    ''' <summary>
    ''' Expects the form ConnectionString="..." IdDepart="..."; without the ConnectionString=
    ''' marker, the whole trimmed line is used as the connection string and Id_Depart is left
    ''' unchanged.
    ''' </summary>
    Private Sub ParseCmdLine(ByVal CmdLine As String, ByRef ConString As String, ByRef Id_Depart As Integer)
        Dim PosFirst As Short
        Dim PosSecond As Short
        CmdLine = Trim(CmdLine)
        PosFirst = InStr(1, CmdLine, "ConnectionString=", CompareMethod.Text)
        If PosFirst > 0 Then
            ' The marker is 17 characters long, so PosFirst + 17 is the opening quote and the
            ' value starts at PosFirst + 18; for ConnectionString="abc" at position 1, the closing
            ' quote found at 22 gives Mid(CmdLine, 19, 3) = abc.
            PosSecond = InStr(PosFirst + 18 + 1, CmdLine, Chr(34), CompareMethod.Text)
            ConString = Mid(CmdLine, PosFirst + 18, PosSecond - PosFirst - 18)

            PosFirst = InStr(1, CmdLine, "IdDepart=", CompareMethod.Text)
            If PosFirst > 0 Then
                ' IdDepart= is 9 characters, so the quote is at PosFirst + 9 and the value starts
                ' at PosFirst + 10; for IdDepart="5" at position 1, the closing quote is at 12 and
                ' the length is 1. The text is converted to Integer implicitly.
                PosSecond = InStr(PosFirst + 10 + 1, CmdLine, Chr(34), CompareMethod.Text)
                Id_Depart = Mid(CmdLine, PosFirst + 10, PosSecond - PosFirst - 10)
            Else
                Id_Depart = 0
            End If

        Else
            ConString = CmdLine
        End If

    End Sub

End Class
