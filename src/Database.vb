Imports Mono.Data.Sqlite
Imports System.Data.OleDb

Module Database
    ''' <summary>
    ''' These Short values follow the ADO enumeration codes. In this module the data-type codes
    ''' (adInteger, adDate, adVarWChar, adBoolean) are the ones compared, to pick a column type when
    ''' tables are created or columns added.
    ''' </summary>
    Public Const adStateClosed As Short = &H0S
    Public Const adStateConnecting As Short = &H2S
    Public Const adStateExecuting As Short = &H4S
    Public Const adStateFetching As Short = &H8S
    Public Const adStateOpen As Short = &H1S
    Public Const adOpenDynamic As Short = &H2S
    Public Const adLockOptimistic As Short = &H3S
    Public Const adCmdTable As Short = &H2S
    Public Const adCmdText As Short = &H1S
    Public Const adInteger As Short = &H3S
    Public Const adDate As Short = &H7S
    Public Const adLongVarWChar As Short = &HCBS
    Public Const adVarWChar As Short = &HCAS
    Public Const adKeyPrimary As Short = &H1S
    Public Const adColNullable As Short = &H2S
    Public Const adBoolean As Short = &HBS
    Public Const adUseClient As Short = &H3S
    Public Const adUseServer As Short = &H2S

    Private Const gUseSQL As Boolean = False
    ''' <summary>
    ''' The SQLite connection string is this prefix followed by the full path of the .db file.
    ''' </summary>
    Private Const DBProvider As String = "Data Source="

    Private Const Pound As String = "'"
    Private Const Quote As String = "'"

    ''' <summary>
    ''' Full path of the SQLite file. It is set once by CreateDatabaseEnvironment and reused by
    ''' BackupDB as the copy source.
    ''' </summary>
    Private sDatabase As String
    ''' <summary>
    ''' Each helper opens its own short-lived connection from this string, so no connection stays
    ''' open between calls.
    ''' </summary>
    Private sConnectionString As String

    ''' <summary>
    ''' In-memory cache of the schema. A table is stored as its bare name and each column as
    ''' "Table~Column", so "XAP~DC" means column DC exists in table XAP. Lookups use List.Contains,
    ''' which is case-sensitive, and entries can repeat without harm.
    ''' </summary>
    Private SchemaList As List(Of String)

    ''' <summary>
    ''' Must run before any other database call because it sets the path, connection string and
    ''' schema cache that every helper reads.
    ''' </summary>
    Public Sub CreateDatabaseEnvironment()
        sDatabase = gHomeseerPath & slash & "Data" & slash & XAP_DATABASE
        sConnectionString = DBProvider & gHomeseerPath & slash & "Data" & slash & XAP_DATABASE
        SchemaList = New List(Of String)
        ' The order matters. CreateDatabase may migrate old data into a new file. GetSchema then
        ' loads what exists, so CreateXapTables can add missing columns to existing tables instead
        ' of issuing CREATE TABLE again.
        CreateDatabase(sDatabase)
        GetSchema()
        CreateXapTables()
    End Sub

    Public Sub ShutdownDatabase()

    End Sub

    ''' <summary>
    ''' Each call either creates the table with all eight data columns or adds any columns that are
    ''' missing, so it can be repeated at every start.
    ''' </summary>
    Public Sub CreateXapTables()
        CreateXapTable(XAP_BSC)

        CreateXapTable(XAP_RAW)

        CreateXapTable(XAP_BSC_SEND)
    End Sub

    ''' <summary>
    ''' The Save routines replace a table's whole contents with the matching in-memory dictionary;
    ''' see SaveXAPDictionaryToDB.
    ''' </summary>
    Public Sub SaveBSCDictionary()
        SaveXAPDictionaryToDB(xAPReportingDictionary, XAP_BSC)
    End Sub

    Public Sub SaveRawDictionary()
        SaveXAPDictionaryToDB(xAPRawDictionary, XAP_RAW)
    End Sub

    Public Sub SaveSendDictionary()
        SaveXAPDictionaryToDB(BSCSendDictionary, XAP_BSC_SEND)
    End Sub


    ''' <summary>
    ''' The Populate routines merge rows into an existing dictionary and skip keys that are already
    ''' present, so they do not clear it first.
    ''' </summary>
    Public Sub PopulateBSCDictionary()
        If gDebugLog Then hsWritelog("draviNor Debug", "PopulateBSCDictionary")
        PopulateXAPDictionaryFromDB(xAPReportingDictionary, XAP_BSC)
    End Sub


    Public Sub PopulateRawDictionary()
        If gDebugLog Then hsWritelog("draviNor Debug", "PopulateRawDictionary")
        PopulateXAPDictionaryFromDB(xAPRawDictionary, XAP_RAW)
    End Sub

    Public Sub PopulateSendDictionary()
        If gDebugLog Then hsWritelog("draviNor Debug", "PopulateSendDictionary")
        PopulateXAPDictionaryFromDB(BSCSendDictionary, XAP_BSC_SEND)
    End Sub


    ''' <summary>
    ''' Upserts one report. The match on Source is case-insensitive, so "Abc:x" and "ABC:X" count as
    ''' the same row. An existing row has every column rewritten except MaxLevel, which is written
    ''' only when the row is first inserted. DC is stored here with quote doubling only, not passed
    ''' through EncodeDevice.
    ''' </summary>
    Public Sub UpdateDatabase(ByRef oXap As xAPReport, ByRef sTable As String)
        ' The row key joins Source and Subaddress, the same form used by SaveXAPDictionaryToDB and
        ' split apart again by PopulateXAPDictionaryFromDB.
        Dim Source As String = FullSource(oXap)
        Dim sCommand As String = ""
        If SourceExists(sTable, Source) Then
            Try
                Dim sb As New System.Text.StringBuilder
                sb.Append("UPDATE ")
                sb.Append(sTable)
                sb.Append(" SET ")
                sb.Append("DC='")
                sb.Append(SQLText(oXap.DC))
                sb.Append("', Reject=")
                sb.Append(SQLBoolean(oXap.Reject))
                sb.Append(", Accept=")
                sb.Append(SQLBoolean(oXap.Accept))
                sb.Append(", UID='")
                sb.Append(SQLText(oXap.index))
                sb.Append("', Controllable=")
                sb.Append(SQLBoolean(oXap.Controllable))
                sb.Append(", DetectedDate=")
                sb.Append("'")
                sb.Append(StdTime(oXap.DetectedDate))
                sb.Append("'")
                ' Both sides are upper-cased so case differences in the stored Source do not cause
                ' a second row.
                sb.Append(" WHERE (upper(Source)='")
                sb.Append(SQLText(UCase(Source)))
                sb.Append("')")
                sCommand = sb.ToString
                ExecuteCommand(sCommand)
                sb = Nothing
            Catch ex As Exception
                ' The SQL text is logged with the exception so the failing statement can be seen.
                hsWritelog("draviNor", "UpdateDatabase " & ex.ToString & " | SQL=" & sCommand)
            End Try
        Else
            Try
                Dim sb As New System.Text.StringBuilder
                sb.Append("INSERT INTO ")
                sb.Append(sTable)
                sb.Append(" (Source, DC, Reject, Accept, UID, Controllable, DetectedDate, MaxLevel)")
                sb.Append(" Values ('")
                sb.Append(SQLText(Source))
                sb.Append("','")
                sb.Append(SQLText(oXap.DC))
                sb.Append("',")
                sb.Append(SQLBoolean(oXap.Reject))
                sb.Append(",")
                sb.Append(SQLBoolean(oXap.Accept))
                sb.Append(",'")
                sb.Append(SQLText(oXap.index))
                sb.Append("',")
                sb.Append(SQLBoolean(oXap.Controllable))
                sb.Append(",")
                sb.Append("'")
                sb.Append(StdTime(oXap.DetectedDate))
                sb.Append("'")
                sb.Append(",'")
                sb.Append(SQLText(oXap.MaxLevel))
                sb.Append("')")
                ExecuteCommand(sb.ToString)
                sb = Nothing
            Catch ex As Exception
                hsWritelog("draviNor", "UpdateDatabase New " & ex.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens a fresh connection, runs one statement and returns the affected-row count. Any error
    ''' is logged and 0 is returned, so callers cannot tell a failure from a statement that touched
    ''' no rows.
    ''' </summary>
    Private Function ExecuteCommand(ByVal sCommand As String) As Integer
        Try
            Using dbSql As New SqliteConnection
                dbSql.ConnectionString = sConnectionString
                dbSql.Open()
                Using cmd As New SqliteCommand(sCommand, dbSql)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            hsWritelogEx("draviNor", "ExecuteCommand " & sCommand, ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Example: Source "S" with Subaddress "L.N.F" gives "S:L.N.F". An empty Subaddress returns
    ''' Source alone with no colon.
    ''' </summary>
    Private Function FullSource(ByVal oXap As xAPReport) As String
        If oXap.Subaddress = "" Then
            Return oXap.Source
        Else
            Return oXap.Source & ":" & oXap.Subaddress
        End If
    End Function

    ''' <summary>
    ''' Answers from the cached SchemaList, not from the file. A table created outside this module
    ''' after GetSchema ran will not be seen.
    ''' </summary>
    Private Function TableExists(ByVal sTable As String) As Boolean
        Try
            Return SchemaList.Contains(sTable)
        Catch ex As Exception
            hsWritelogEx("draviNor", "TableExists " & sTable, ex.Message)
            Return False
        End Try
    End Function

    Private Sub GetSchema()
        ' https://stackoverflow.com/questions/28751419/get-list-of-columns-and-data-types-from-sqlite-database

        Dim SchemaTable As DataTable = Nothing
        ' Schema restriction arrays are positional: catalog, schema, table, column. Only slot 2 is
        ' set, which limits the column query to one table at a time.
        Dim Restrictions As String() = New String(3) {}

        Try
            Using dbSql As New SqliteConnection
                dbSql.ConnectionString = sConnectionString
                dbSql.Open()
                ' Adds each table name, then one "Table~Column" entry per column, building the
                ' cache that TableExists and ColumnExists read.
                SchemaTable = dbSql.GetSchema("Tables")
                For Each table As DataRow In SchemaTable.Rows
                    Dim TableName As String = table("TABLE_NAME").ToString()
                    Restrictions(2) = TableName
                    Dim ColumnTable As DataTable = dbSql.GetSchema("Columns", Restrictions)
                    SchemaList.Add(TableName)
                    For Each brow As DataRow In ColumnTable.Rows
                        ' The column-name field is looked up once per row, and its value becomes
                        ' the part after "~".
                        Dim fld As DataColumn = ColumnTable.Columns("COLUMN_NAME")
                        SchemaList.Add(TableName & "~" & brow(fld).ToString)
                    Next
                Next
                SchemaTable.Dispose() : SchemaTable = Nothing
                dbSql.Close() ' vital or disposed class may throw error
                dbSql.Dispose()
            End Using
        Catch ex As Exception
            hsWritelogEx("draviNor", "GetSchema", ex.Message)
            ' A failure leaves SchemaList with whatever was added before the error. Later checks
            ' then treat the rest as missing.
            SchemaTable = Nothing
        End Try
    End Sub

    Private Function ColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            Return SchemaList.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            hsWritelogEx("draviNor", "ColumnExists " & sTable & " " & sColumn, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts rows whose Source matches case-insensitively. If ExecuteScalar fails and returns
    ''' Nothing, CInt gives 0. The Finally block sets the result even after an exception, so any
    ''' error reads as "not found" and UpdateDatabase then inserts.
    ''' </summary>
    Private Function SourceExists(ByVal sTable As String, ByVal sSource As String) As Boolean
        Dim SourceCount As Integer
        Dim sCommand As String = "SELECT count(Source) as extant FROM " & sTable & " WHERE upper(Source)='" & SQLText(UCase(sSource)) & "'"
        Try
            SourceCount = CInt(ExecuteScalar(sCommand))
        Catch ex As Exception
            hsWritelog("draviNor", "SourceExists " & sCommand & " " & ex.ToString)
        Finally
            SourceExists = SourceCount > 0
        End Try
    End Function

    ''' <summary>
    ''' Same connection pattern as ExecuteCommand, but returns the first column of the first row, or
    ''' Nothing on error.
    ''' </summary>
    Private Function ExecuteScalar(ByVal sCommand As String) As Object
        Try
            Using dbSql As New SqliteConnection
                dbSql.ConnectionString = sConnectionString
                dbSql.Open()
                Using cmd As New SqliteCommand(sCommand, dbSql)
                    Return cmd.ExecuteScalar
                End Using
            End Using
        Catch ex As Exception
            hsWritelogEx("draviNor", "ExecuteScalar " & sCommand, ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps True to "1" and False to "0", the integer form the INT flag columns hold.
    ''' </summary>
    Private Function BooleanValue(ByVal b As Boolean) As String
        If b Then Return "1" Else Return "0"
    End Function

    ''' <summary>
    ''' The sFields and iFieldTypes arrays are paired by index, so a new column must be added to
    ''' both at the same position. The cache is updated as the statement is built, before it runs.
    ''' </summary>
    Public Sub CreateXapTable(ByRef sTableName As String)
        ' This is moving to SQLite
        Dim sFields() As String = {"Source", "DC", "Reject", "Accept", "UID", "Controllable", "DetectedDate", "MaxLevel"}
        ' Type mapping used below: adVarWChar becomes VARCHAR(255), adBoolean becomes INT, and
        ' adDate becomes TEXT, so dates are stored as text and parsed back with IsDate/CDate.
        Dim iFieldTypes() As Short = {adVarWChar, adVarWChar, adBoolean, adBoolean, adVarWChar, adBoolean, adDate, adVarWChar}
        Dim sCommand As String
        Dim iCount, iIndex As Short
        Try
            If Not TableExists(sTableName) Then
                ' The table is recorded in the cache first, so a second call in the same session
                ' takes the add-missing-columns branch.
                SchemaList.Add(sTableName)
                Using strb As New FastString
                    With strb
                        .Add("CREATE TABLE ")
                        .Add(sTableName)
                        .Add(" (")
                        .Add("[ID] IDENTITY(1,1)")
                        For iCount = 0 To UBound(sFields)
                            ' Empty names are skipped entirely, with no comma and no cache entry,
                            ' which keeps the column list well formed.
                            If Not sFields(iCount) = "" Then
                                .Add(",")
                                .Add(" ")
                                .Add(sFields(iCount))
                                .Add(" ")
                                If iFieldTypes(iCount) = adDate Then
                                    .Add("TEXT")
                                    .Add(" NULL ")
                                ElseIf iFieldTypes(iCount) = adVarWChar Then
                                    .Add(" VARCHAR (255) NULL ")
                                ElseIf iFieldTypes(iCount) = adBoolean Then
                                    .Add(" INT NULL ")
                                End If
                                ' Each column is cached as it is appended, matching the
                                ' "Table~Column" form GetSchema produces.
                                SchemaList.Add(sTableName & "~" & sFields(iCount))
                            End If
                        Next
                        .Add(")")
                        sCommand = .Value
                        .Dispose()
                    End With
                End Using
                ' ExecuteCommand logs and swallows any SQL error, so the cache can list a table
                ' the file does not hold.
                ExecuteCommand(sCommand)
            Else
                'Make sure the latest fields are in the database
                For iIndex = 0 To UBound(sFields)
                    Dim sField As String = sFields(iIndex)
                    ' Missing columns are added one at a time. Old rows get NULL in them, which
                    ' the readers treat as False or empty.
                    If Not ColumnExists(sTableName, sField) Then
                        AddField(sTableName, sField, iFieldTypes(iIndex))
                    End If
                Next
            End If
        Catch ex As Exception
            hsWritelog("draviNor", "CreateXapTable")
        End Try
    End Sub

    ''' <summary>
    ''' Builds "ALTER TABLE t ADD col type NULL" with the same type mapping as CreateXapTable, plus
    ''' adInteger, which also becomes INT.
    ''' </summary>
    Private Sub AddField(ByRef sTable As String, ByRef sField As String, ByRef iType As Short)
        Try
            Dim strb As New FastString
            With strb
                .Add("ALTER TABLE ")
                .Add(sTable)
                .Add(" ADD ")
                .Add(sField)
                If iType = adDate Then
                    .Add(" TEXT")
                    .Add(" NULL ")
                ElseIf iType = adVarWChar Then
                    .Add(" VARCHAR (255) NULL ")
                ElseIf iType = adInteger Then
                    .Add(" INT NULL ")
                ElseIf iType = adBoolean Then
                    .Add(" INT NULL ")
                End If
                ExecuteCommand(.Value)
                ' The column is cached after the call whatever its result, because ExecuteCommand
                ' does not raise on failure.
                SchemaList.Add(sTable & "~" & sField)
            End With
        Catch ex As Exception
            hsWritelogEx("draviNor", "AddField " & sTable & "," & sField, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only when the .db file does not exist yet and the name is not empty. If an .mdb with
    ''' the same path exists, its rows are copied into freshly created tables.
    ''' </summary>
    Public Sub CreateDatabase(ByRef sDatabaseName As String)
        ' Copies the data from an Access .mdb of the same name into the new .db file
        Dim sAccess As String
        Try
            If Not System.IO.File.Exists(sDatabaseName) And Not sDatabaseName = "" Then
                ' Replace changes every ".db" in the path, not only the extension.
                sAccess = Replace(sDatabaseName, ".db", ".mdb")
                If System.IO.File.Exists(sAccess) Then
                    ' This should only be for v1, v2 databases
                    CreateXapTables()
                    ' Copy the Access data
                    Dim connstring As String = "Provider = Microsoft.Jet.OLEDB.4.0; Data Source=" & sAccess
                    Dim iIndex As Integer
                    Using dbAccess As New OleDbConnection
                        dbAccess.ConnectionString = connstring
                        dbAccess.Open()
                        Dim sFields() As String = {"XAPBSC", "XAP_OTHER", "XAPBSC_SEND"}
                        ' Indexed by column ordinal, so the copy relies on the Access columns
                        ' being in this order: ID first, then the eight data columns in the order
                        ' CreateXapTable uses.
                        Dim iFieldTypes() As Short = {adInteger, adVarWChar, adVarWChar, adBoolean, adBoolean, adVarWChar, adBoolean, adDate, adVarWChar}

                        For iIndex = 0 To UBound(sFields)
                            Dim iCount As Integer = 0
                            Dim sCommand As String = "SELECT * FROM " & sFields(iIndex)
                            Using accCmd As New OleDbCommand(sCommand, dbAccess)
                                Using dataRead As OleDbDataReader = accCmd.ExecuteReader
                                    Do While dataRead.Read()
                                        Dim sInsert As String = "INSERT INTO " & sFields(iIndex) & " VALUES("
                                        Dim i As Integer
                                        Dim ifieldCount As Integer = dataRead.FieldCount
                                        For i = 0 To ifieldCount - 1
                                            ' Column 0 is not copied. Rows are renumbered 1, 2, 3…
                                            ' in read order, separately for each table.
                                            If i = 0 Then ' ID
                                                iCount = iCount + 1
                                                sInsert = sInsert & iCount.ToString
                                            Else
                                                ' Flag columns are written as bare 1 or 0. Every
                                                ' other value is wrapped in double quotes with
                                                ' embedded double quotes doubled, so a"b becomes
                                                ' "a""b".
                                                If iFieldTypes(i) = adBoolean Then
                                                    Dim b As Boolean = CBool(dataRead.Item(i))
                                                    If b Then sInsert = sInsert & "1" Else sInsert = sInsert & "0"
                                                Else
                                                    sInsert = sInsert & Chr(34) & Replace(dataRead.Item(i).ToString, Chr(34), Chr(34) & Chr(34)) & Chr(34)
                                                End If
                                            End If
                                            If i < ifieldCount - 1 Then sInsert = sInsert & ","
                                        Next
                                        sInsert = sInsert & ")"
                                        ' One INSERT per Access row. A failed row is logged by
                                        ' ExecuteCommand and the copy continues.
                                        ExecuteCommand(sInsert)
                                    Loop
                                End Using
                            End Using
                        Next
                    End Using
                End If
            End If
        Catch ex As Exception
            hsWritelog("draviNor", "CreateDatabase")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps a ring of ten backups named base0.db to base9.db beside the database, and only when
    ''' the file has a .db extension and its name contains the plugin name. Each call overwrites the
    ''' slot after the most recently written one.
    ''' </summary>
    Public Sub BackupDB(ByRef bRename As Boolean)
        Dim fileInf As New System.IO.FileInfo(sDatabase)
        Try
            If fileInf.Exists Then
                ' The start date is older than any real file, so the first matching backup always
                ' becomes the latest.
                Dim dtLatest As Date = #1/1/1900#
                Dim ffile As System.IO.FileInfo
                Dim directInf As System.IO.DirectoryInfo = fileInf.Directory
                ' Get information on the most recent file in the root

                Dim sReplaceDB = LCase(fileInf.Name)
                ' A path with no separator cannot yield a folder, so nothing is backed up.
                Dim iPointPos As Short = InStrRev(sDatabase, slash)
                If iPointPos = 0 Then Exit Sub
                Dim sFolder As String = Left(sDatabase, iPointPos)
                iPointPos = InStrRev(sReplaceDB, ".")
                If iPointPos > 0 Then
                    If Mid(sReplaceDB, iPointPos + 1) = "db" And InStr(sReplaceDB, LCase("draviNor")) > 0 Then
                        ' iPointPos2 is the length of the base name. For "abc.db" it is 3, so
                        ' backups are "abc0.db" to "abc9.db", each 3 + 4 = 7 characters long.
                        Dim iPointPos2 As Short = iPointPos - 1
                        Dim sDBShortLatest As String = LCase(Left(sReplaceDB, iPointPos2))
                        ' The default "…9.db" makes the first backup land in slot 0 when no
                        ' earlier backup exists, since (9 + 1) Mod 10 = 0.
                        Dim sDBLatest As String = sDBShortLatest & "9.db"
                        Dim aryFiles() As System.IO.FileInfo = directInf.GetFiles
                        Dim sFile As String
                        For Each ffile In aryFiles
                            sFile = ffile.Name
                            ' The length test keeps only base + one character + ".db", which
                            ' excludes the live database (one character shorter).
                            If Len(sFile) = iPointPos2 + 4 Then
                                If LCase(Left(sFile, iPointPos2)) = sDBShortLatest Then
                                    Dim TimeChanged As Date = System.IO.File.GetLastWriteTime(sFolder & sFile)
                                    If TimeChanged > dtLatest Then
                                        dtLatest = TimeChanged
                                        sDBLatest = sFile
                                    End If
                                End If
                            End If
                        Next
                        ' The digit just after the base name is read from the newest file and
                        ' advanced, wrapping from 9 to 0. Example: the newest file is abc4.db, so
                        ' this backup goes to abc5.db.
                        sDBLatest = sFolder & sDBShortLatest & CStr((Val(Mid(sDBLatest, iPointPos2 + 1, 1)) + 1) Mod 10) & ".db"
                        ' File.Copy without overwrite fails if the target exists, so the old slot
                        ' is deleted first.
                        If System.IO.File.Exists(sDBLatest) Then System.IO.File.Delete(sDBLatest)
                        System.IO.File.Copy(sDatabase, sDBLatest)
                    End If
                End If
                ffile = Nothing
                directInf = Nothing
            End If

        Catch ex As Exception
            hsWritelogEx("draviNor", "BackupDB", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Deletes every row and then inserts one per dictionary entry, so the table mirrors the
    ''' dictionary afterwards. An empty dictionary leaves the table empty.
    ''' </summary>
    Public Sub SaveXAPDictionaryToDB(ByRef XapDictionary As Generic.Dictionary(Of String, xAPReport), ByRef sTable As String)
        Dim oDevice As xAPReport = Nothing
        Dim sCommand As String = ""
        Try
            ' The delete runs before the empty check on purpose, so clearing the dictionary also
            ' clears the table.
            ExecuteCommand("DELETE FROM " & sTable)
            If XapDictionary.Count = 0 Then Exit Sub
            For Each oEntry As KeyValuePair(Of String, xAPReport) In XapDictionary
                oDevice = oEntry.Value
                ' Entries holding any other runtime type are logged and skipped instead of
                ' stopping the save.
                If TypeName(oDevice) = "xAPReport" Then
                    Dim sb As New System.Text.StringBuilder
                    sb.Append("INSERT INTO ")
                    sb.Append(sTable)
                    sb.Append(" (Source, DC, Reject, Accept, UID, Controllable, DetectedDate, MaxLevel)")
                    sb.Append(" Values ('")
                    sb.Append(SQLText(FullSource(oDevice)))
                    sb.Append("','")
                    ' DC is stored through EncodeDevice; PopulateXAPDictionaryFromDB reverses this
                    ' with DecodeDevice.
                    sb.Append(EncodeDevice(oDevice.DC))
                    sb.Append("',")
                    sb.Append(SQLBoolean(oDevice.Reject))
                    sb.Append(",")
                    sb.Append(SQLBoolean(oDevice.Accept))
                    sb.Append(",'")
                    sb.Append(SQLText(oDevice.index))
                    sb.Append("',")
                    sb.Append(SQLBoolean(oDevice.Controllable))
                    sb.Append(",")
                    sb.Append("'")
                    ' The date is written with CStr, in the current culture's format, and read
                    ' back with IsDate/CDate.
                    sb.Append(CStr(oDevice.DetectedDate))
                    sb.Append("'")
                    sb.Append(",'")
                    sb.Append(SQLText(oDevice.MaxLevel))
                    sb.Append("')")
                    sCommand = sb.ToString
                    ExecuteCommand(sCommand)
                    sb = Nothing
                Else
                    hsWritelog("draviNor", "SaveXapDictionaryToDB Message " & oEntry.Key & " has a object of type " & TypeName(oDevice) & " and was not recorded to DB")
                End If
            Next oEntry
        Catch ex As Exception
            ' The first error stops the loop, so later entries are not written and the table can
            ' be left partly filled.
            hsWritelog("draviNor", "SaveXAPDictionaryToDB " & sCommand)
        End Try
    End Sub

    Private Function SQLBoolean(ByVal b As Boolean) As String
        If b Then Return "1" Else Return "0"
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a '…' SQL literal, for example it's becomes
    ''' it''s.
    ''' </summary>
    Private Function SQLText(ByVal s As String) As String
        Return Replace(s, "'", "''")
    End Function

    ''' <summary>
    ''' A value starting with a letter becomes the upper-cased letter plus the numeric value of the
    ''' rest, so "a12" gives "A12". Any other first character becomes its three-digit character code
    ''' plus the number, so "#5" gives "0355". Val stops at the first non-digit and yields 0 for
    ''' nothing, so "A" gives "A0".
    ''' </summary>
    Private Function EncodeDevice(ByVal sDC As String) As String
        Dim sFirstChar As String
        If sDC = "" Then Return ""
        sFirstChar = UCase(Left(sDC, 1))
        If sFirstChar >= "A" And sFirstChar <= "Z" Then
            Return Left(sFirstChar, 1) & Val(Mid(sDC, 2))
        Else
            Return Right("000" & Asc(sFirstChar), 3) & Val(Mid(sDC, 2))
        End If
    End Function

    ''' <summary>
    ''' Reverses EncodeDevice. A value starting with a letter is returned unchanged. Otherwise the
    ''' first three digits are turned back into a character, so "0355" gives "#5". Values of three
    ''' characters or fewer are returned as they are.
    ''' </summary>
    Private Function DecodeDevice(ByVal sDC As String) As String
        Dim sFirstChar As String = UCase(Left(sDC, 1))
        If sFirstChar >= "A" And sFirstChar <= "Z" Then
            Return sDC
        ElseIf Len(sDC) > 3 Then
            Return Chr(CInt(Val(Left(sDC, 3)))) & Mid(sDC, 4)
        Else
            Return sDC
        End If
    End Function

    ''' <summary>
    ''' Reads every row of sTable and adds a report keyed by the lower-cased Source. A key that is
    ''' already present is skipped, so entries in memory take precedence over the stored row.
    ''' </summary>
    Public Sub PopulateXAPDictionaryFromDB(ByRef XapDictionary As Generic.Dictionary(Of String, xAPReport), ByRef sTable As String)
        'This is for passing out the DB dictionary Handled via a background thread
        Try
            Using dbSql As New SqliteConnection
                Using cmd As New SqliteCommand("Select * FROM " & sTable, dbSql)
                    dbSql.ConnectionString = sConnectionString
                    dbSql.Open()
                    Using rdrSql As SqliteDataReader = cmd.ExecuteReader
                        Do While rdrSql.Read
                            Dim sItem As String = rdrSql.Item("Source").ToString
                            Dim sKey As String = LCase(sItem)
                            If Not XapDictionary.ContainsKey(sKey) Then
                                Dim oDevice As xAPReport = New xAPReport
                                With oDevice
                                    ' A flag column added by AddField is NULL in older rows, which reads as False.
                                    .Reject = CBool(Val(rdrSql.Item("Reject").ToString))
                                    .Accept = CBool(Val(rdrSql.Item("Accept").ToString))
                                    .Controllable = CBool(Val(rdrSql.Item("Controllable").ToString))
                                    .MaxLevel = rdrSql.Item("MaxLevel").ToString
                                    .index = rdrSql.Item("UID").ToString ' Tracking a unique id across likeminded devices


                                    ' The decoded value is also the key used for the live status,
                                    ' string and value lookups below. An empty value gets fixed
                                    ' defaults instead.
                                    Dim sDC As String = DecodeDevice(rdrSql.Item("DC").ToString) ' COnverts to ascii if needed.
                                    .DC = sDC
                                    Dim sNow As String = rdrSql.Item("DetectedDate").ToString
                                    ' Text that cannot be parsed as a date falls back to 1 January
                                    ' 2000 instead of failing the load.
                                    If IsDate(sNow) Then
                                        .DetectedDate = CDate(rdrSql.Item("DetectedDate").ToString)
                                    Else
                                        .DetectedDate = New Date(2000, 1, 1)
                                    End If
                                    If Not sDC = "" Then
                                        .DeviceStatus = hs.DeviceStatus(sDC)
                                        .DeviceString = hs.DeviceString(sDC)
                                        .DeviceValue = hs.DeviceValue(sDC)
                                    Else
                                        .DeviceStatus = UOFF
                                        .DeviceString = ""
                                        .DeviceValue = 0
                                    End If

                                    ' The Source column holds "source:subaddress". The subaddress
                                    ' is split on "." into location, name, function type and
                                    ' channel.
                                    Dim iPointPos As Short = InStr(sItem, ":")
                                    Dim aryInfo() As String
                                    If iPointPos > 0 Then
                                        aryInfo = Mid(sItem, iPointPos + 1).Split("."c)
                                        ' Padding to four slots keeps short subaddresses from
                                        ' failing. For "x:loc.name", FunctionType and Channel get
                                        ' Nothing.
                                        ReDim Preserve aryInfo(3)
                                        .Source = Left(sItem, iPointPos - 1)
                                        .Location = aryInfo(0)
                                        .Name = aryInfo(1)
                                        .FunctionType = aryInfo(2)
                                        .Channel = aryInfo(3)
                                        .Subaddress = Mid(sItem, iPointPos + 1)
                                    Else
                                        .Source = sItem
                                        .Location = ""
                                        .Name = ""
                                        .Channel = ""
                                        .Subaddress = ""
                                    End If
                                    If gDebugLog Then hsWritelog("draviNor Debug", "PopulateFromDB " & sDC & "=" & sItem & ",Accept=" & .Accept)
                                End With
                                ' The dictionary key is the lower-cased Source, while the report
                                ' keeps the original case in Source and Subaddress.
                                XapDictionary.Add(sKey, oDevice)
                            End If
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Errors are logged only when debug logging is on, and rows read before the error stay
            ' in the dictionary.
            If gDebugLog Then hsWritelog("draviNor", "PopulateXAPDictionaryFromDB " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the send dictionary from the device list, starting from an empty dictionary.
    ''' RemoveDuplicateUID runs once the enumeration finishes.
    ''' </summary>
    Public Sub PopulateBSCSendDictionary()
        'initial setup
        Try
            Dim bFailed, bEnumCountChanged As Boolean
            BSCSendDictionary.Clear()
            bFailed = False
            Dim hsEnum As Object ' Specify Variant for assignment with Nothing
            hsEnum = hs.GetDeviceEnumerator

            ' A non-reference result, for example when no enumerator is returned, skips the scan
            ' and leaves the dictionary empty.
            If (IsReference(hsEnum)) Then
                bEnumCountChanged = True

                'repeat enumeration until after the last get was successful
                Do While bEnumCountChanged
                    bEnumCountChanged = False
                    Do While Not hsEnum.Finished
                        ' If the device list changes mid-scan, a new enumerator is taken and the
                        ' outer loop starts another full pass. It ends only after a pass with no
                        ' change. Devices added earlier are kept, and AddToBSCSendDB skips keys
                        ' already present, so restarts do not create duplicates.
                        If hsEnum.CountChanged Then
                            'Enumeration has changed during this scan, mark this as a failure
                            bEnumCountChanged = True
                            hsEnum = hs.GetDeviceEnumerator   'reset the enumeration collection
                            Exit Do
                        End If
                        Dim oDevice As Object = hsEnum.GetNext
                        If Not oDevice Is Nothing Then AddToBSCSendDB(oDevice)
                    Loop
                Loop
            End If
            hsEnum = Nothing  'Release the enumeration

            RemoveDuplicateUID()

        Catch ex As Exception
            hsWritelogEx("draviNor", "PopulateBSCSendDictionary", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one device to the send dictionary, reusing Reject, Accept, UID and DetectedDate from a
    ''' stored xAPBSC_SEND row when one exists.
    ''' </summary>
    Public Sub AddToBSCSendDB(ByRef oDevice As Object)
        Dim b() As String
        Dim Key As String = ""
        Dim sDC As String
        Try
            ' Only devices whose hc is one character and whose DC is at most two characters are
            ' taken.
            If Len(oDevice.hc) <> 1 Or Len(oDevice.DC) > 2 Then Exit Sub
            ' Ignore floorplan devices
            sDC = UCase(oDevice.hc) & oDevice.DC
            ' Devices owned by this plugin are excluded. A device with an empty interface is
            ' included only when gX10Enabled is False. For example, interface "" with gX10Enabled
            ' True is skipped.
            Dim bReport As Boolean = UCase(oDevice.interface) <> UCase("draviNor") And (oDevice.interface <> "" Or (Not gX10Enabled And oDevice.interface = ""))
            If bReport Then
                Key = BSCName(oDevice)
                ' The key has the form "localsource:loc.name.func", the same form FullSource
                ' produces, so it matches rows written by SaveSendDictionary.
                Dim sFullKey As String = gXap.XapSource & ":" & Key

                If Not BSCSendDictionary.ContainsKey(sFullKey) Then
                    Dim draviNorDevice As New xAPReport
                    With draviNorDevice
                        Using dbSql As New SqliteConnection
                            ' This looks up Source by exact match, unlike the case-insensitive
                            ' match in SourceExists.
                            Using cmd As New SqliteCommand("Select * FROM xAPBSC_SEND WHERE Source ='" & SQLText(sFullKey) & "'", dbSql)
                                dbSql.ConnectionString = sConnectionString
                                dbSql.Open()
                                Using rdrSql As SqliteDataReader = cmd.ExecuteReader
                                    ' Pull the record
                                    Dim sNow As String
                                    ' With no stored row the device starts neither accepted nor
                                    ' rejected and is stamped with the current time.
                                    If Not rdrSql.Read Then
                                        .Reject = False
                                        .Accept = False
                                        .index = ""
                                        .DetectedDate = Now()
                                    Else
                                        .Reject = CBool(Val(rdrSql.Item("Reject").ToString))
                                        .Accept = CBool(Val(rdrSql.Item("Accept").ToString))
                                        .index = rdrSql.Item("UID").ToString
                                        sNow = rdrSql.Item("DetectedDate").ToString
                                        If IsDate(sNow) Then
                                            .DetectedDate = CDate(sNow)
                                        Else
                                            .DetectedDate = #1/1/2000#
                                        End If
                                    End If
                                    .DC = sDC
                                    ' A UID is kept only for accepted devices.
                                    If Not .Accept Then .index = ""
                                    ' The device counts as controllable when bit 16 of misc is
                                    ' clear.
                                    .Controllable = (oDevice.misc And 16S) = 0
                                    .Source = gXap.XapSource
                                    b = Key.Split("."c)
                                    ' Padding to three slots lets a key with fewer dot-separated
                                    ' parts still fill Location, Name and FunctionType, with
                                    ' Nothing for the missing parts.
                                    ReDim Preserve b(2)
                                    .Location = b(0)
                                    .Name = b(1)
                                    .FunctionType = b(2)
                                    .Channel = ""
                                    .Subaddress = Key
                                    BSCSendDictionary.Add(sFullKey, draviNorDevice)
                                    If gDebugLog Then hsWritelog("draviNor Debug", "AddToBSCSendDB " & sFullKey & ",Accept=" & .Accept)
                                End Using
                            End Using
                        End Using
                    End With
                End If
            End If
        Catch ex As Exception
            ' Errors are logged with the key, and the device is left out of the dictionary.
            hsWritelogEx("draviNor", "AddtoBSCSendDB Key=" & Key, ex.Message)
        End Try
    End Sub

End Module
