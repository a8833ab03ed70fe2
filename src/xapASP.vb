Imports System.Text

Module xapASP

    ''' <summary>
    ''' The data set and its single table are rebuilt by FormatScreen on every render. Each row
    ''' holds one report from the three report dictionaries, with extra helper columns used only for
    ''' sorting.
    ''' </summary>
    Private oDS As DataSet
    Private oRS As DataTable
    ''' <summary>
    ''' Holds the sorted, filtered view from the most recent FormatScreen. ClientRequest walks this
    ''' view at the start of the next post, before FormatScreen replaces it, so each row's Index
    ''' still matches the suffix of the form fields that were posted. Before any page has been built
    ''' the view is empty and ClientRequest finds no rows.
    ''' </summary>
    Private oDataView As New DataView
    ''' <summary>
    ''' Shared row cursor for the For Each loops in both FormatScreen and ClientRequest.
    ''' </summary>
    Private oSortedRow As DataRowView
    Private bASPRequest As Boolean
    ''' <summary>
    ''' Codes written into the Receive column: "0" for rows from the reporting dictionary, "1" for
    ''' the send dictionary and "2" for the raw dictionary. FormatScreen passes the same values as
    ''' literals to FillSortRecord.
    ''' </summary>
    Private Const XAPRECEIVE As String = "0"
    Private Const XAPSEND As String = "1"
    Private Const XAPRAW As String = "2"
    ''' <summary>
    ''' Eight case-insensitive sets that are used only for their keys. Slots 0 to 3 collect the
    ''' first four dot-separated parts of the address before the colon, and slots 4 to 7 collect the
    ''' first four parts of the subaddress. FilterPulldown turns each slot into one dropdown.
    ''' </summary>
    Private SegmentDictionary(7) As Dictionary(Of String, String)
    ''' <summary>
    ''' Saved filter choices, in the same slot layout as SegmentDictionary. An empty entry means
    ''' that segment is not filtered; a non-empty entry makes FillSortRecord drop every report whose
    ''' segment in that position differs.
    ''' </summary>
    Private sFilter(7) As String
    Private dStartDate As Date
    Private iZoneStop As Short
    ''' <summary>
    ''' Current sort column, previous sort column, and either "" or "DESC". ClientRequest updates
    ''' and saves them, and xAP_ASP reloads them from the ini file on every render with the
    ''' surrounding quotes removed.
    ''' </summary>
    Private sSort As String
    Private pSort As String
    Private sDirection As String
    Private dToday, dYesterday As Date
    ''' <summary>
    ''' Labels for the callback checkboxes. The position of each label is the number in its Callback
    ''' field name and ini key, so reordering the array remaps the saved settings.
    ''' </summary>
    Private arrEvent As Object = New Object() {"X10 Received", "Log", "Status Change", "Audio", "X10 Sent", "Property Change", "String Change", "Speaker Connect", "Caller ID", "Value Change"}
    ''' <summary>
    ''' Display switches that FormatScreen reloads from the ini file on every render. They decide
    ''' which dictionaries feed the table and whether rejected rows appear.
    ''' </summary>
    Private bShowRejected, bShowHomeseerSourced As Boolean
    Private bShowOtherSourced, bShowOnlyAccepted, bShowRaw As Boolean

    ''' <summary>
    ''' Entry point for the page. The request is parked in the shared oRequest so every helper can
    ''' read posted fields, and it is cleared again once the HTML string has been built.
    ''' </summary>
    Public Function xAPPage(ByRef RequestObject As Request) As String
        oRequest = RequestObject
        xAPPage = xAP_ASP()
        oRequest = Nothing
    End Function
    ''' <summary>
    ''' A posted form is applied first, then the page is rendered from the settings as they now
    ''' stand, so the user sees the result of their submit. Any exception is logged and an empty
    ''' page string is returned.
    ''' </summary>
    Private Function xAP_ASP() As String

        Try
            ' The page's form carries a hidden clientinput field set to yes, so every post from
            ' this page runs ClientRequest, while a plain page load leaves the field empty.
            If hsForm(oRequest, "clientinput") <> "" Then
                ClientRequest()
            End If

            ' A new builder for each page, so text from an earlier render never carries over.
            ' FormatScreen and all the Add sections append to this one shared builder.
            gPageBuilder = New System.Text.StringBuilder
            ' ClientRequest saves the sort settings wrapped in double quotes. Chr(34) is stripped
            ' here so the bare values can go straight into the DataView sort expression.
            sDirection = Replace(hs.GetIniSetting("General", "XAPSortDirection", "", "draviNorSettings.ini"), Chr(34), "")
            sSort = Replace(hs.GetIniSetting("General", "XAPSortKey", "DCSort", "draviNorSettings.ini"), Chr(34), "")
            pSort = Replace(hs.GetIniSetting("General", "PriorSortKey", "", "draviNorSettings.ini"), Chr(34), "")
            FormatScreen()
            xAP_ASP = gPageBuilder.ToString
            ' The shared builder is released once its text has been taken.
            gPageBuilder = Nothing
        Catch ex As Exception
            hsWritelogEx("draviNor", "xap_xap", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads the file version string of the plugin assembly in the application folder, joining the
    ''' path with the shared slash separator.
    ''' </summary>
    Private Function GetFileVersion() As String
        Dim PluginPath As String = hs.GetAppPath & slash & "HSPI_DRAVINOR.dll"
        Return System.Diagnostics.FileVersionInfo.GetVersionInfo(PluginPath).FileVersion
    End Function

    Public Function DisplayVersion() As String

        Dim s As New FastString
        s.Add("&nbsp;&nbsp;<small><font size='1'></b>")
        s.Add(" V")
        Dim assembly As System.Reflection.Assembly
        assembly = System.Reflection.Assembly.GetExecutingAssembly()
        s.Add(assembly.GetName().Version.ToString())


        ' This version is read from the file on disk, so it can differ from the assembly version
        ' shown before the slash.
        Dim PluginPath As String = hs.GetAppPath & slash & "HSPI_DRAVINOR.dll"
        Dim oFVI As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(PluginPath)


        s.Add("/")
        s.Add(oFVI.FileMajorPart)
        s.Add(".")
        s.Add(oFVI.FileMinorPart)
        s.Add(".")
        s.Add(oFVI.FileBuildPart)
        s.Add(".")
        s.Add(oFVI.FilePrivatePart)
        ' get the assembly custom attributes
        Dim copyright As System.Reflection.AssemblyCopyrightAttribute
        copyright = CType(assembly.GetCustomAttributes(GetType(System.Reflection.AssemblyCopyrightAttribute), False)(0), System.Reflection.AssemblyCopyrightAttribute)
        s.Add(" ")
        s.Add(copyright.Copyright.ToString())

        s.Add("</font></small>")

        assembly = Nothing
        copyright = Nothing
        DisplayVersion = s.Value
        s = Nothing
    End Function

    ''' <summary>
    ''' Plain title text followed by the version fragment from DisplayVersion.
    ''' </summary>
    Public Function PageTitle() As String
        Dim s As New StringBuilder
        s.Append("draviNor Setup")
        s.Append(DisplayVersion)

        PageTitle = s.ToString
        s = Nothing
    End Function

    ''' <summary>
    ''' Renders the whole settings page into gPageBuilder, which xAP_ASP creates before the call and
    ''' reads afterwards. Order matters: the segment sets and filters must be filled before the
    ''' dropdowns are written, and the data table must be filled before the view is sorted and
    ''' walked. Any exception is logged and leaves whatever HTML was appended up to that point.
    ''' </summary>
    Private Sub FormatScreen()
        Dim i As Short
        ' Starts at -1 so the first increment in the fill loops gives row number 0.
        Dim iReportIndex As Short = -1
        Dim sChecked As String
        Dim dDetected As Date
        Try
            ' Each flag is on only when the stored text is exactly "1". ClientRequest stores the
            ' raw checkbox value, so anything other than the posted value 1 reads back as off.
            bShowRejected = (hs.GetIniSetting("General", "ShowRejected", "0", "draviNorSettings.ini") = "1")
            bShowOnlyAccepted = (hs.GetIniSetting("General", "ShowOnlyAccepted", "0", "draviNorSettings.ini") = "1")

            bShowHomeseerSourced = (hs.GetIniSetting("General", "ShowHomeseerSourced", "0", "draviNorSettings.ini") = "1")
            bShowOtherSourced = (hs.GetIniSetting("General", "ShowOtherSourced", "0", "draviNorSettings.ini") = "1")
            bShowRaw = (hs.GetIniSetting("General", "ShowRaw", "0", "draviNorSettings.ini") = "1")

            ' Client-side helpers. ClearSubmit copies the clicked button's name and value into the
            ' clientinput and clientvalue fields before posting.
            gPageBuilder.Append("<html><head>")
            gPageBuilder.Append("<SCRIPT LANGUAGE=""JavaScript"">")
            gPageBuilder.Append("function SubmitSort(){document.sort.submit();}")
            gPageBuilder.Append("function SubmitCommand(){document.control.submit();}")
            gPageBuilder.Append("function SubmitForm() {")
            gPageBuilder.Append("  SubmitCommand;")
            gPageBuilder.Append("  setTimeout(""SubmitSort()"",5000);}")
            gPageBuilder.Append("function ClearSubmit(button) {")
            gPageBuilder.Append("  document.control.clientvalue.value = button.value;")
            gPageBuilder.Append("  document.control.clientinput.value = button.name;")
            gPageBuilder.Append("  document.control.submit();}")
            gPageBuilder.Append("</script>")
            gPageBuilder.Append(vbCrLf)
            gPageBuilder.Append("<div><center><small>")
            ' The page's form has no action attribute, so it posts back to the same URL. Its
            ' hidden fields route the post into ClientRequest.
            gPageBuilder.Append("<form name='sort' method='post'>")
            gPageBuilder.Append("<input type='hidden' name = 'ref_page' value='xAP'>")
            gPageBuilder.Append("<input type='hidden' name='clientinput' value='yes'>")
            gPageBuilder.Append("<input type='hidden' name='clientvalue' value='yes'>")

            gPageBuilder.Append("<table><tr>")
            gPageBuilder.Append(FormatCell("<input type='submit' name ='UpdateButton' value='Save Changes'>", "TABLEROWEVEN", "1", "Center"))
            gPageBuilder.Append("</table><p>")

            gPageBuilder.Append("<table  border='5' width = '600' frame='box'><tr>")
            gPageBuilder.Append(FormatCell("BSC In", "TABLEHEADER", "1", "Center"))
            ' The BSCQuery, BSCQuery2 and PopulateBSC buttons and the BSCTarget text are read at
            ' the end of ClientRequest, after all settings have been saved.
            gPageBuilder.Append(FormatCell("<input type='submit' name='BSCQuery' value='Query BSC'>", "TABLEHEADER", "2", "Center"))
            gPageBuilder.Append(FormatCell("BSC Target Address Mask<br><input type='text' size='50' name='BSCTarget' value=''>", "TABLEHEADER", "5", "Center"))
            gPageBuilder.Append("</tr><tr>")
            gPageBuilder.Append(FormatCell("&nbsp;", "TABLEHEADER", "1", "Center"))

            ' Checkbox names equal the ini keys they are loaded from here and saved under in
            ' ClientRequest. BooleanToChecked supplies the checked attribute with spaces around
            ' it.
            gPageBuilder.Append(FormatCell("<input type='checkbox' name ='ShowRaw' value='1'" & BooleanToChecked(bShowRaw) & ">&nbsp;Show Other Received xAP Schema", "TABLEHEADER", "4", "Left"))
            gPageBuilder.Append(FormatCell("<input type='checkbox' name ='ShowOtherSourced' value='1'" & BooleanToChecked(bShowOtherSourced) & ">&nbsp;Show Homeseer Received BSC", "TABLEHEADER", "3", "Left"))

            gPageBuilder.Append("</tr><tr>")
            gPageBuilder.Append(FormatCell("BSC Out", "TABLEHEADER", "1", "Center"))
            gPageBuilder.Append(FormatCell("<input type='submit' name='PopulateBSC' value='RePopulate'>" & "<input type='submit' name='BSCQuery2' value='Send BSC'>", "TABLEHEADER", "3", "Center"))
            gPageBuilder.Append(FormatCell("<input type='checkbox' name ='ShowHomeseerSourced' value='1'" & BooleanToChecked(bShowHomeseerSourced) & ">&nbsp;Show Homeseer Sourced BSC", "TABLEHEADER", "4", "Left"))

            gPageBuilder.Append("</tr><tr>")

            gPageBuilder.Append("</tr><tr>")
            gPageBuilder.Append(FormatCell("Display", "TABLEHEADER", "1", "Center"))
            gPageBuilder.Append(FormatCell("<input type='checkbox' name='ShowOnlyAccepted' value='1'" & BooleanToChecked(bShowOnlyAccepted) & ">&nbsp;Show Only Accepted&nbsp;", "TABLEHEADER", "4", "Left"))
            gPageBuilder.Append(FormatCell("<input type='checkbox' name='ShowRejected' value='1'" & BooleanToChecked(bShowRejected) & ">&nbsp;Show Rejected Messages&nbsp;", "TABLEHEADER", "3", "Left"))

            gPageBuilder.Append("</table><p>")

            'Filtering
            For i = 0 To 7
                ' Fresh sets on every render, so the dropdowns list only segments from the
                ' dictionaries currently switched on.
                SegmentDictionary(i) = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            Next i

            ' And evaluates both sides, but the outcome is the same: a dictionary is scanned only
            ' when it has entries and its display switch is on.
            If (xAPReportingDictionary.Count > 0) And bShowOtherSourced Then
                For Each kvp As KeyValuePair(Of String, xAPReport) In xAPReportingDictionary
                    BuildSegmentDictionary(kvp.Value)
                Next
            End If

            If (BSCSendDictionary.Count > 0) And bShowHomeseerSourced Then
                For Each kvp As KeyValuePair(Of String, xAPReport) In BSCSendDictionary
                    BuildSegmentDictionary(kvp.Value)
                Next
            End If

            If (xAPRawDictionary.Count > 0) And bShowRaw Then
                For Each kvp As KeyValuePair(Of String, xAPReport) In xAPRawDictionary
                    BuildSegmentDictionary(kvp.Value)
                Next
            End If

            ' The loop runs 1 to 8 because the ini keys and field names are numbered from 1, while
            ' sFilter is indexed from 0.
            For i = 1 To 8
                sFilter(i - 1) = Replace(hs.getinisetting("General", "SegmentFilter" & i, "", "draviNorSettings.ini"), Chr(34), "")
            Next i

            gPageBuilder.Append("<table  border='5'  frame='box'><tr>")
            gPageBuilder.Append(FormatCell("Filter Displayed Messages by xAP  Address and Subaddress", "TABLEHEADER", "4", "Center"))
            gPageBuilder.Append("</tr><tr>")
            ' FilterPulldown takes a 1-based segment number: 1 to 4 for address segments and 5 to
            ' 8 for subaddress segments. These match the SegmentFilter field names that
            ' ClientRequest saves.
            For i = 1 To 4
                gPageBuilder.Append(FormatCell("Add" & i & "&nbsp;" & FilterPulldown(i, Replace(hs.Getinisetting("General", "SegmentFilter" & i, "", "draviNorSettings.ini"), Chr(34), "")), "TABLEHEADER", "1", "Left"))
            Next i
            gPageBuilder.Append("</tr><tr>")
            For i = 1 To 4
                gPageBuilder.Append(FormatCell("Sub" & i & "&nbsp;" & FilterPulldown(i + 4, Replace(hs.Getinisetting("General", "SegmentFilter" & i + 4, "", "draviNorSettings.ini"), Chr(34), "")), "TABLEHEADER", "1", "Left"))
            Next i
            gPageBuilder.Append("</table><p>")
            gPageBuilder.Append("<table  border='5' width = '600' frame='box'><tr>")
            gPageBuilder.Append(FormatCell("xAP Message Reject / Accept / Rename", "TABLEHEADER", "9", "Center"))

            gPageBuilder.Append("</tr><tr>")
            ' The header buttons double as sort selectors. Only the clicked submit button is
            ' posted, and ClientRequest turns its name into the sort column: DC becomes SortDC,
            ' and the others map to the column of the same name.
            gPageBuilder.Append(FormatCell("<input type='submit' name='Delete' value='D'>", "TABLEHEADER", "1", "Center"))
            gPageBuilder.Append(FormatCell("<input type='submit' name='Reject' value='R'>", "TABLEHEADER", "1", "Center"))
            gPageBuilder.Append(FormatCell("<input type='submit' name='Accept' value='A'>", "TABLEHEADER", "1", "Center"))
            gPageBuilder.Append(FormatCell("<input type='submit' name='Add1' value='Add1'>" & "<input type='submit' name='Add2' value='Add2'>" & "<input type='submit' name='Add3' value='Add3'>" & _
            "<input type='submit' name='Add4' value='Add4'>" & "<input type='submit' name='Sub1' value='Sub1'>" & "<input type='submit' name='Sub2' value='Sub2'>" & _
             "<input type='submit' name='Sub3' value='Sub3'>" & "<input type='submit' name='Sub4' value='Sub4'>", "TABLEHEADER", "1", "Center"))

            gPageBuilder.Append(FormatCell("<input type='submit' name='UID' value='UID'>", "TABLEHEADER", "1", "Center"))
            gPageBuilder.Append(FormatCell("<input type='submit' name='DC' value='DC'>", "TABLEHEADER", "1", "Center"))
            gPageBuilder.Append(FormatCell("<input type='submit' name='Location' value='Location'>", "TABLEHEADER", "1", "Center"))
            gPageBuilder.Append(FormatCell("<input type='submit' name='Name' value='Name'>", "TABLEHEADER", "1", "Center"))
            gPageBuilder.Append(FormatCell("<input type='submit' name='Detected' value='Detected'>", "TABLEHEADER", "1", "Center"))
            gPageBuilder.Append("</tr><tr>")

            ' The columns mirror the report fields, plus helper columns for sorting. SortDC holds
            ' a padded device code, Add1 to Add4 hold the address from each segment onward, and
            ' Sub1 to Sub4 hold the subaddress from each segment onward.
            oDS = New DataSet("Sorter")
            oRS = oDS.Tables.Add("Items")
            With oRS.Columns
                .Add("Reject", Type.GetType("System.Boolean"))
                .Add("Accept", Type.GetType("System.Boolean"))
                .Add("Source", Type.GetType("System.String"))
                .Add("DC", Type.GetType("System.String"))
                .Add("Location", Type.GetType("System.String"))
                .Add("Name", Type.GetType("System.String"))
                .Add("SortDC", Type.GetType("System.String"))
                .Add("UID", Type.GetType("System.String"))
                .Add("Index", Type.GetType("System.String"))
                .Add("Receive", Type.GetType("System.String"))
                .Add("Controllable", Type.GetType("System.Boolean"))
                .Add("Detected", Type.GetType("System.DateTime"))
                .Add("MaxLevel", Type.GetType("System.String"))
                .Add("Add1", Type.GetType("System.String"))
                .Add("Add2", Type.GetType("System.String"))
                .Add("Add3", Type.GetType("System.String"))
                .Add("Add4", Type.GetType("System.String"))
                .Add("Sub1", Type.GetType("System.String"))
                .Add("Sub2", Type.GetType("System.String"))
                .Add("Sub3", Type.GetType("System.String"))
                .Add("Sub4", Type.GetType("System.String"))
            End With

            ' Row numbers become the suffix of every per-row field name. Send rows always start at
            ' the reporting dictionary's count, even when reporting rows are hidden, and raw rows
            ' continue from there. For example, with 3 reporting and 2 send entries the numbers
            ' are 0-2, then 3-4, then raw from 5. Reports that FillSortRecord filters out still
            ' use up a number, so gaps are normal.
            If (xAPReportingDictionary.Count > 0) And bShowOtherSourced Then
                For Each kvp As KeyValuePair(Of String, xAPReport) In xAPReportingDictionary
                    iReportIndex += 1
                    FillSortRecord(kvp.Value, iReportIndex, "0")
                Next
            End If

            If (BSCSendDictionary.Count > 0) And bShowHomeseerSourced Then
                ' Resetting to Count - 1 never lowers the counter, because the reporting loop can
                ' only have reached Count - 1. This keeps numbers unique across the three sources.
                iReportIndex = xAPReportingDictionary.Count - 1
                For Each kvp As KeyValuePair(Of String, xAPReport) In BSCSendDictionary
                    iReportIndex += 1
                    FillSortRecord(kvp.Value, iReportIndex, "1")
                Next kvp
            End If

            If (xAPRawDictionary.Count > 0) And bShowRaw Then
                For Each kvp As KeyValuePair(Of String, xAPReport) In xAPRawDictionary
                    iReportIndex += 1
                    FillSortRecord(kvp.Value, iReportIndex, "2")
                Next
            End If

            ' The table's DefaultView is reused. Its RowFilter is set to empty when Show Only
            ' Accepted is off, so an earlier filter does not linger.
            oDataView = oRS.DefaultView
            If bShowOnlyAccepted Then
                oDataView.RowFilter = "Accept=True"
            Else
                oDataView.RowFilter = ""
            End If

            Try

                ' Builds the sort expression. When there is a different prior key, both keys are
                ' used and the direction applies to the last one: sSort Location, pSort SortDC and
                ' DESC give "Location,SortDC DESC". When the keys match, or there is no prior key,
                ' only the current key and direction are used. ClientRequest sets pSort equal to
                ' sSort on every sort click, so the two-key form appears only when the saved
                ' values differ.
                If (sSort <> pSort) Then
                    If (pSort = "") Then
                        oDataView.Sort = Trim(sSort & " " & sDirection)
                    Else
                        oDataView.Sort = Trim(sSort & "," & pSort & " " & sDirection)
                    End If
                ElseIf (sSort <> "") Then
                    oDataView.Sort = Trim(sSort & " " & sDirection)
                End If

            Catch

                ' A key that names no column makes the Sort setter throw. The page is then shown
                ' unsorted instead of failing.
                oDataView.Sort = ""

            End Try

            Dim sClass As String = "TABLEROWEVEN"
            ' Each visible row becomes one table row whose field names end in the row's Index.
            ' This suffix is how ClientRequest matches posted values back to the report.
            For Each oSortedRow In oDataView
                Dim sIndex As String = oSortedRow("index").ToString
                ' The column value goes through its text form, "True" or "False", to decide
                ' whether the checked attribute is written.
                If oSortedRow("Reject").ToString Then
                    sChecked = " checked"
                Else
                    sChecked = ""
                End If
                ' Delete boxes are always drawn unticked. Reject and Accept reflect the report's
                ' stored flags.
                gPageBuilder.Append(FormatCell("<input type='checkbox' value='1' name='Delete" & sIndex & "'>", sClass, "1", "Center"))
                gPageBuilder.Append(FormatCell("<input type='checkbox' value='1' name='Reject" & sIndex & "'" & sChecked & ">", sClass, "1", "Center"))

                If oSortedRow("Accept").ToString Then
                    sChecked = " checked"
                Else
                    sChecked = ""
                End If
                gPageBuilder.Append(FormatCell("<input type='checkbox' value='1' name='Accept" & sIndex & "'" & sChecked & ">", sClass, "1", "Center"))

                gPageBuilder.Append(FormatCell(HtmlText(oSortedRow("Source").ToString), sClass, "1", "Left"))
                gPageBuilder.Append(FormatCell(HtmlText(oSortedRow("UID").ToString), sClass, "1", "Left"))
                ' Rows with Receive "0" (reported) and "2" (raw) get editable DC, Location and
                ' Name fields plus the detected time. Rows with Receive "1" (send) show these
                ' values as plain text with no time, and ClientRequest handles them in a separate
                ' branch.
                If oSortedRow("Receive").ToString = "0" Then
                    gPageBuilder.Append(FormatCell("<input type='text' name='DC" & sIndex & "' size='2' value='" & HtmlText(oSortedRow("DC").ToString) & "'>", sClass, "1", "Left"))
                    gPageBuilder.Append(FormatCell("<input type='text' name='Location" & sIndex & "'size='17' value='" & HtmlText(oSortedRow("Location").ToString) & "'>", sClass, "1", "Left"))
                    gPageBuilder.Append(FormatCell("<input type='text' name='Name" & sIndex & "' size='17' value='" & HtmlText(oSortedRow("Name").ToString) & "'>", sClass, "1", "Left"))
                    ' The detected time is printed as year-month-day, a slash, then 24-hour hours
                    ' and minutes. A value that is not a date gives an empty cell.
                    If IsDate(oSortedRow("detected")) Then
                        dDetected = oSortedRow("detected")
                        gPageBuilder.Append(FormatCell(dDetected.ToString("yyyy-MM-dd/HH:mm"), sClass, "1", "Left"))
                    Else
                        gPageBuilder.Append(FormatCell("&nbsp;", sClass, "1", "Left"))
                    End If
                ElseIf oSortedRow("Receive").ToString = "1" Then
                    ' Send rows show DC, Location and Name as read-only text.
                    gPageBuilder.Append(FormatCell(HtmlText(oSortedRow("DC").ToString), sClass, "1", "Left"))
                    gPageBuilder.Append(FormatCell(HtmlText(oSortedRow("Location").ToString), sClass, "1", "Left"))
                    gPageBuilder.Append(FormatCell(HtmlText(oSortedRow("Name").ToString), sClass, "1", "Left"))
                    gPageBuilder.Append(FormatCell("&nbsp;", sClass, "1", "Left"))
                Else
                    gPageBuilder.Append(FormatCell("<input type='text' name='DC" & sIndex & "' size='2' value='" & HtmlText(oSortedRow("DC").ToString) & "'>", sClass, "1", "Left"))
                    gPageBuilder.Append(FormatCell("<input type='text' name='Location" & sIndex & "'size='17' value='" & HtmlText(oSortedRow("Location").ToString) & "'>", sClass, "1", "Left"))
                    gPageBuilder.Append(FormatCell("<input type='text' name='Name" & sIndex & "' size='17' value='" & HtmlText(oSortedRow("Name").ToString) & "'>", sClass, "1", "Left"))
                    If IsDate(oSortedRow("detected")) Then
                        dDetected = oSortedRow("detected")
                        gPageBuilder.Append(FormatCell(dDetected.ToString("yyyy-MM-dd/HH:mm"), sClass, "1", "Left"))
                    Else
                        gPageBuilder.Append(FormatCell("&nbsp;", sClass, "1", "Left"))
                    End If
                End If
                gPageBuilder.Append("</tr><tr>")
                ' Alternates the two row classes to stripe the table.
                If sClass = "TABLEROWEVEN" Then
                    sClass = "TABLEROWODD"
                Else
                    sClass = "TABLEROWEVEN"
                End If
            Next

            gPageBuilder.Append("<table width = '600'><tr>&nbsp;</tr><tr><hr></tr></table>")

            ' The option sections follow the message table in this fixed order. Each one writes
            ' its own table into the same builder.
            AddInterface(gPageBuilder)
            AddCallbacks(gPageBuilder)
            AddSchema(gPageBuilder)
            AddNameConvention(gPageBuilder)
            AddVoice(gPageBuilder)
            AddTrigger(gPageBuilder)
            AddMisc(gPageBuilder)
            AddHSLinks(gPageBuilder)

            gPageBuilder.Append("</tr><tr>")
            gPageBuilder.Append("<td>&nbsp;</td>")
            gPageBuilder.Append("</tr><tr>")
            gPageBuilder.Append("<td>&nbsp;</td>")
            ' A second Save Changes button at the bottom posts the same form as the one at the
            ' top.
            gPageBuilder.Append(FormatCell("<input type='submit' name ='UpdateButton' value='Save Changes'>", "TABLEROWEVEN", "1", "Center"))
            gPageBuilder.Append("</tr><tr>")
            gPageBuilder.Append("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'>")
            gPageBuilder.Append("</IFRAME>")
            gPageBuilder.Append("</tr></table></form></small></center></div>")

        Catch ex As Exception
            hsWritelogEx("draviNor", "FormatScreen", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one report's address and subaddress segments to the eight sets. The Source is split at
    ''' its first colon: the part before feeds sets 0 to 3, and the part after is joined with
    ''' Subaddress and feeds sets 4 to 7. For example, Source "a.b.c:x.y" with Subaddress "z" adds
    ''' a, b, c and x, y, z. Errors are logged and that report is skipped.
    ''' </summary>
    Private Sub BuildSegmentDictionary(ByVal oXapReport As xAPReport)

        Dim i As Integer = 0, sValue As String
        Dim sArray() As String

        Try

            With oXapReport

                ' i stays 0 when Source is empty, so only the Subaddress later reaches the
                ' subaddress sets.
                If .Source <> "" Then
                    i = InStr(.Source, ":")
                    If i = 0 Then
                        sArray = Split(.Source, ".")
                    Else
                        sArray = Split(Left(.Source, i - 1), ".")
                    End If
                    ' Forces exactly four slots. Shorter splits are padded with empty entries,
                    ' which the loop skips, and segments beyond the fourth are dropped.
                    ReDim Preserve sArray(3)
                    For j As Short = 0 To 3
                        If sArray(j) <> "" Then
                            If Not SegmentDictionary(j).ContainsKey(sArray(j)) Then
                                SegmentDictionary(j).Add(sArray(j), "")
                            End If
                        End If
                    Next
                End If

                ' With a colon in Source, the text after it comes first and Subaddress is appended
                ' after a dot.
                If i > 0 Then
                    sValue = Mid(.Source, i + 1)
                    If .Subaddress <> "" Then
                        sValue = sValue & "." & .Subaddress
                    End If
                Else
                    sValue = .Subaddress
                End If
                ' Any further colons are treated as segment separators, so "x:y" and "x.y" give
                ' the same segments.
                sValue = Replace(sValue, ":", ".")
                If sValue <> "" Then
                    sArray = Split(sValue, ".")
                    ReDim Preserve sArray(3)
                    For j As Short = 0 To 3
                        If sArray(j) <> "" Then
                            If Not SegmentDictionary(j + 4).ContainsKey(sArray(j)) Then
                                SegmentDictionary(j + 4).Add(sArray(j), "")
                            End If
                        End If
                    Next
                End If


            End With

        Catch ex As Exception
            hsWritelogEx("draviNor", "BuildSegmentDictionary", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one dropdown named SegmentFilter plus the segment number; ClientRequest trims and
    ''' saves its posted value. The first option is blank, and every key from the matching set
    ''' follows. The key equal to sSelected, ignoring case, is marked selected. These options carry
    ''' no value attribute, so the browser posts their text, which is the same key.
    ''' </summary>
    Private Function FilterPulldown(ByVal iSegment As Short, ByVal sSelected As String) As String
        Dim oString As New FastString
        Dim sKey As String
        Try

            With oString
                .Add("<select class='formdropdown' name='SegmentFilter" & iSegment & "' size='1'>")
                If sSelected = "" Then
                    .Add("<option selected=' '> ")
                Else
                    .Add("<option value=' '> ")
                End If
                ' iSegment is 1-based while the sets are 0-based, hence the -1.
                If SegmentDictionary(iSegment - 1).Count > 0 Then
                    For Each kvp As KeyValuePair(Of String, String) In SegmentDictionary(iSegment - 1)
                        sKey = kvp.Key
                        If UCase(sSelected) = UCase(sKey) Then
                            .Add("<option selected='")
                        Else
                            .Add("<option value='")
                        End If
                        .Add(HtmlText(sKey))
                        .Add("'>")
                        .Add(HtmlText(sKey))
                        .Add("</option>")
                    Next
                End If

                .Add("</select>")

            End With

            FilterPulldown = oString.Value

        Catch ex As Exception
            hsWritelogEx("draviNor", "FilterPulldown", ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Adds one report to the table unless a segment filter or the rejected setting excludes it.
    ''' iIndex becomes the row's Index and iReportingSource its Receive code. Besides the displayed
    ''' fields, it fills the helper sort columns and looks up the device named by the report's DC to
    ''' get its current location and name.
    ''' </summary>
    Private Sub FillSortRecord(ByVal oXAPReport As xAPReport, ByVal iIndex As Integer, ByVal iReportingSource As Short)


        Dim i, iColon As Integer
        Dim sTestSource, sDC, sSource, sFirstAdd, sSubAdd As String
        Dim sSegments() As String
        Dim oRow As DataRow
        Dim iDeviceRef As Integer
        Dim device As Object
        Try

            With oXAPReport

                ' Address filtering uses only the part of Source before the first colon,
                ' upper-cased. Each non-empty filter must equal the segment in the same position.
                ' A report with an empty address is excluded as soon as any address filter is set.
                sTestSource = .Source
                iColon = InStr(sTestSource, ":")
                If iColon > 0 Then
                    sTestSource = Left(sTestSource, iColon - 1)
                End If
                sTestSource = UCase(sTestSource)

                For i = 0 To 3
                    If sFilter(i) <> "" Then
                        If sTestSource <> "" Then
                            sSegments = Split(sTestSource, ".")
                            ReDim Preserve sSegments(3)
                            ' Both sides are upper-case, so the match ignores case. A position
                            ' beyond the address's length is empty and never matches a set filter.
                            If UCase(sFilter(i)) <> sSegments(i) Then Exit Sub
                        Else
                            Exit Sub
                        End If
                    End If
                Next

                ' The subaddress used for filtering is the Subaddress field when it is set.
                ' Otherwise it is the Source text after its first colon, with further colons
                ' turned into dots: Source "a.b:c:d" gives "c.d".
                If .Subaddress = "" Then
                    If iColon > 0 Then
                        sSubAdd = Replace(Mid(.Source, iColon + 1), ":", ".")
                    Else
                        sSubAdd = ""
                    End If
                Else
                    sSubAdd = .Subaddress
                End If

                For i = 4 To 7
                    If sFilter(i) <> "" Then
                        If sSubAdd <> "" Then
                            sSegments = Split(Replace(sSubAdd, ":", "."), ".")
                            ReDim Preserve sSegments(3)
                            If UCase(sFilter(i)) <> UCase(sSegments(i - 4)) Then Exit Sub
                        Else
                            Exit Sub
                        End If
                    End If
                Next

                ' Rejected reports are added only when Show Rejected is on.
                If Not .Reject Or bShowRejected Then
                    sDC = .DC
                    oRow = oRS.NewRow

                    ' This combined text is the Source shown in the row. ClientRequest later uses
                    ' it as the dictionary key for Delete and for writing edits back to the
                    ' report.
                    If .Subaddress <> "" Then
                        sSource = .Source & ":" & .Subaddress
                    Else
                        sSource = .Source
                    End If
                    oRow("Source") = sSource

                    ' Add1 is the whole upper-cased source, and Add2 to Add4 each drop one more
                    ' leading address segment. Dot positions come from the address part alone but
                    ' cut the full text, which starts with that same address. Example: Source
                    ' "a.b.c:x" gives Add1 "A.B.C:X", Add2 "B.C:X", Add3 "C:X", and an empty Add4
                    ' because "C" has no further dot.
                    sSource = UCase(sSource)
                    sFirstAdd = sSource
                    oRow("Add1") = sSource

                    i = InStr(sTestSource, ".")
                    If i > 0 Then
                        sTestSource = Mid(sTestSource, i + 1)
                        sSource = Mid(sSource, i + 1)
                        oRow("Add2") = sSource
                        i = InStr(sTestSource, ".")
                        If i > 0 Then
                            sTestSource = Mid(sTestSource, i + 1)
                            sSource = Mid(sSource, i + 1)
                            oRow("Add3") = sSource
                            i = InStr(sTestSource, ".")
                            If i > 0 Then
                                sSource = Mid(sSource, i + 1)
                                oRow("Add4") = sSource
                            Else
                                oRow("Add4") = ""
                            End If
                        Else
                            oRow("Add3") = ""
                            oRow("Add4") = ""
                        End If
                    Else
                        oRow("Add2") = ""
                        oRow("Add3") = ""
                        oRow("Add4") = ""
                    End If

                    ' Sub1 to Sub4 hold the subaddress from each segment onward, with the full
                    ' upper-cased source appended so equal subaddresses then sort by address.
                    ' Example: Source "a.b" with Subaddress "x.y" gives Sub1 "X.YA.B:X.Y", Sub2
                    ' "YA.B:X.Y", and empty Sub3 and Sub4.
                    If sSubAdd = "" Then
                        oRow("Sub1") = ""
                        oRow("Sub2") = ""
                        oRow("Sub3") = ""
                        oRow("Sub4") = ""
                    Else
                        sSource = UCase(sSubAdd)
                        oRow("Sub1") = sSource & sFirstAdd
                        i = InStr(Replace(sSource, ":", "."), ".")
                        If i > 0 Then
                            sSource = Mid(sSource, i + 1)
                            oRow("Sub2") = sSource & sFirstAdd
                            i = InStr(Replace(sSource, ":", "."), ".")
                            If i > 0 Then
                                sSource = Mid(sSource, i + 1)
                                oRow("Sub3") = sSource & sFirstAdd
                                i = InStr(Replace(sSource, ":", "."), ".")
                                If i > 0 Then
                                    sSource = Mid(sSource, i + 1)
                                    oRow("Sub4") = sSource & sFirstAdd
                                Else
                                    oRow("Sub4") = ""
                                End If
                            Else
                                oRow("Sub3") = ""
                                oRow("Sub4") = ""
                            End If
                        Else
                            oRow("Sub2") = ""
                            oRow("Sub3") = ""
                            oRow("Sub4") = ""
                        End If
                    End If

                    ' Send rows show a UID computed from the device code. All other rows show the
                    ' report's own index value.
                    If iReportingSource = "1" Then
                        oRow("UID") = xapGlobal.UID(sDC)
                    Else
                        oRow("UID") = .index
                    End If

                    oRow("Index") = CStr(iIndex)
                    oRow("DC") = sDC
                    oRow("Reject") = .Reject
                    oRow("Accept") = .Accept
                    oRow("Controllable") = .Controllable
                    oRow("Detected") = .DetectedDate
                    oRow("MaxLevel") = .MaxLevel
                    oRow("Receive") = iReportingSource

                    ' The device lookup runs for every DC, but its result is used only when the
                    ' code has at least two characters.
                    iDeviceRef = hsDeviceExists(sDC)
                    If Len(sDC) > 1 Then
                        ' SortDC upper-cases the house letter and pads the number to two digits so
                        ' codes sort in numeric order: "a5" gives "A05" and "B12" stays "B12".
                        oRow("SortDC") = UCase(Left(sDC, 1)) & Right("0" & Mid(sDC, 2), 2)
                        ' If reading the device fails, Location and Name are left blank but the
                        ' code is kept.
                        If iDeviceRef > -1 Then
                            Try
                                device = hsGetDevice(iDeviceRef)
                                oRow("Location") = device.Location
                                oRow("Name") = device.Name
                                device = Nothing
                            Catch
                                oRow("Location") = ""
                                oRow("Name") = ""
                            End Try
                        Else
                            ' When no device exists for the code, the code is blanked in the row
                            ' as well, so the form shows an empty DC field.
                            oRow("Location") = ""
                            oRow("Name") = ""
                            oRow("SortDC") = ""
                            oRow("DC") = ""
                        End If
                    Else
                        oRow("Location") = ""
                        oRow("Name") = ""
                        oRow("SortDC") = ""
                        oRow("DC") = ""
                    End If
                    oRS.Rows.Add(oRow)
                End If
            End With

        Catch ex As Exception
            hsWritelogEx("draviNor", "FillSortRecord", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Appends the miscellaneous options table. Every field name equals the ini key it is read from
    ''' here and saved under in ClientRequest, so a new option needs entries in both places.
    ''' </summary>
    Private Sub AddMisc(ByRef fs As System.Text.StringBuilder)
        Dim sSetBy As String
        Try

            With fs
                .Append("<br><Table width='600' border='5' frame='box'><tr>")
                .Append(FormatCell("Miscellaneous Options", "TABLEHEADER", "2", "Center"))
                .Append("</tr><tr>")
                ' The same pattern repeats for each checkbox: " checked" is written only when the
                ' stored value is "1", and "0" is the default when the key is missing.
                If hs.GetIniSetting("General", "Disconnect", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='Disconnect' value='1'" & sSetBy & ">&nbsp;Disconnect from xAP Network&nbsp;", "TABLEROWODD", "1", "Left"))

                If hs.GetIniSetting("General", "ToWritelog", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='ToWritelog' value='1'" & sSetBy & ">&nbsp;Send Writelog xAP Messages&nbsp;", "TABLEROWODD", "1", "Left"))

                .Append("</tr><tr>")
                If hs.GetIniSetting("General", "RestartOnNoHeartbeat", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='RestartOnNoHeartbeat' value='1'" & sSetBy & ">&nbsp;Restart HS on stopped heartbeat wrap", "TABLEROWODD", "1", "Left"))

                If hs.GetIniSetting("General", "DebugLog", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='DebugLog' value='1'" & sSetBy & ">&nbsp;Enable General Debug&nbsp;", "TABLEROWODD", "1", "Left"))

                .Append("</tr><tr>")
                If hs.GetIniSetting("General", "DisableNewDevices", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If

                ' BackupTime is a hidden field fixed at 0, so ClientRequest always saves 0 for it.
                .Append(FormatCell("<input type='hidden' name='BackupTime' value='0'><input type='checkbox' name='DisableNewDevices' value='1'" & sSetBy & ">&nbsp;Disable New Device Recognition", "TABLEROWODD", "1", "Left"))
                ' IRZones defaults to "1" when unset, and the stored text goes into the value
                ' attribute as it is.
                .Append(FormatCell("Number of IR Zones&nbsp;<input type='text' size='2' name='IRZones' value='" & hs.GetIniSetting("General", "IRZones", "1", "draviNorSettings.ini") & "'>", "TABLEROWODD", "1", "Left"))


                .Append("</tr><tr>")
                .Append(FormatCell("HS Server&nbsp;<input type='text' name='Server' value='" & hs.GetIniSetting("General", "Server", "localhost", "draviNorSettings.ini") & "' size = '20'>", "TABLEROWODD", "1", "Left"))
                ' Shows the space-separated list of house letters held in gHouseCodeString, which
                ' UseNextVirtualDevice can extend.
                .Append(FormatCell("draviNor House Codes are " & gHouseCodeString, "TABLEROWODD", "2", "Left"))

                .Append("</tr><Table>")

            End With
        Catch ex As Exception
            hsWritelogEx("draviNor", "AddMisc", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Lists the saved links as editable title and URL pairs, plus one empty pair for adding
    ''' another. Reading stops at the first empty HSLink key, the same rule ClientRequest uses when
    ''' saving, so the shown list always runs unbroken from 0.
    ''' </summary>
    Private Sub AddHSLinks(ByRef fs As System.Text.StringBuilder)
        Dim iCount As Integer
        Dim sVersion As String
        Try
            With fs
                .Append("<br><Table width='600' border='5' frame='box'><tr>")
                .Append(FormatCell("Homeseer Menu and Browser Links", "TABLEHEADER", "2", "Center"))
                .Append("</tr><tr>")
                ' InMenu and InLinks are hidden fields fixed at 1, so every save stores 1 for
                ' both.
                .Append(FormatCell("&nbsp;<input type='hidden' name='InMenu' value='1'>", "TABLEROWODD", "1", "Left"))
                .Append(FormatCell("&nbsp;<input type='hidden' name='InLinks' value='1'>", "TABLEROWODD", "1", "Left"))
                .Append("</tr><tr>")
                .Append(FormatCell("Button Title", "TABLEHEADER", "1", "Center"))
                .Append(FormatCell("URL", "TABLEHEADER", "1", "Center"))
                .Append("</tr><tr>")
                iCount = 0
                ' Example: with HSLink0 and HSLink1 set and HSLink2 empty, two filled rows are
                ' written and the blank row uses index 2.
                sVersion = hs.GetIniSetting("General", "HSLink0", "", "draviNorSettings.ini")
                Do Until sVersion = ""
                    .Append("</tr><tr>")
                    ' The stored text is HTML-encoded so a quote in a title or URL does not end
                    ' the value attribute early.
                    .Append(FormatCell("<input name='HSLinkName" & iCount & "' type='text' size='20' value='" & System.Net.WebUtility.HtmlEncode(hs.GetIniSetting("General", "HSLinkName" & iCount, "", "draviNorSettings.ini")) & "'>", "TABLEROWODD", "1", "Left"))
                    .Append(FormatCell("<input name='HSLink" & iCount & "' type='text' size='60' value='" & System.Net.WebUtility.HtmlEncode(sVersion) & "'>", "TABLEROWODD", "1", "Left"))
                    iCount = iCount + 1
                    sVersion = hs.GetIniSetting("General", "HSLink" & iCount, "", "draviNorSettings.ini")
                Loop

                .Append("</tr><tr>")
                .Append(FormatCell("<input name='HSLinkName" & iCount & "' type='text' size='20' value=''>", "TABLEROWODD", "1", "Left"))
                .Append(FormatCell("<input name='HSLink" & iCount & "' type='text' size='60' value=''>", "TABLEROWODD", "1", "Left"))


                .Append("</tr><Table>")
            End With
        Catch ex As Exception
            hsWritelogEx("draviNor", "AddHSLinks", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Three independent checkboxes. Each is shown ticked when its ini key is "1", and
    ''' ClientRequest saves it back under the same name.
    ''' </summary>
    Private Sub AddTrigger(ByRef fs As System.Text.StringBuilder)
        Dim sSetBy As String
        Try

            With fs
                .Append("<br><Table width='600' border='5' frame='box'><tr>")
                .Append(FormatCell("Homeseer xAP Event Triggers and Actions", "TABLEHEADER", "3", "Center"))
                .Append("</tr><tr>")
                If hs.GetIniSetting("General", "EnableTrigger", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='EnableTrigger' value='1'" & sSetBy & ">&nbsp;xAP Event Triggers&nbsp;", "TABLEROWODD", "1", "Left"))

                If hs.GetIniSetting("General", "EnableAction", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='EnableAction' value='1'" & sSetBy & ">&nbsp;xAP Event Actions&nbsp;", "TABLEROWODD", "1", "Left"))
                If hs.GetIniSetting("General", "EnableStatus", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='EnableStatus' value='1'" & sSetBy & ">&nbsp;xAP Status Pulse&nbsp;", "TABLEROWODD", "1", "Left"))

                .Append("</tr><Table>")
            End With
        Catch ex As Exception
            hsWritelogEx("draviNor", "AddTrigger", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The hidden PriorSpeak field records the Speak setting as it was when the page was drawn.
    ''' ClientRequest compares it with the posted Speak value to detect a change.
    ''' </summary>
    Private Sub AddVoice(ByRef fs As System.Text.StringBuilder)
        Dim sSetBy As String
        Dim sPreSetBy As String
        Try

            With fs
                .Append("<br><Table width='600' border='5' frame='box'><tr>")
                .Append(FormatCell("Speech and Voice Recognition", "TABLEHEADER", "3", "Center"))
                .Append("</tr><tr>")
                If hs.GetIniSetting("General", "Speak", "0", "draviNorSettings.ini") = "1" Then
                    sPreSetBy = "1"
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                    sPreSetBy = "0"
                End If
                .Append(FormatCell("<input type='checkbox' name='Speak' value='1'" & sSetBy & ">&nbsp;Speak Locally&nbsp;" & "<input type='hidden' name='PriorSpeak' value='" & sPreSetBy & "'>", "TABLEROWODD", "1", "Left"))

                If hs.GetIniSetting("General", "SpeakHS", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='SpeakHS' value='1'" & sSetBy & ">&nbsp;Speak Remotely&nbsp;", "TABLEROWODD", "1", "Left"))

                If hs.GetIniSetting("General", "VR", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='VR' value='1'" & sSetBy & ">&nbsp;Accept Remote Voice Recognition&nbsp;", "TABLEROWODD", "1", "Left"))

                .Append("</tr><Table>")
            End With
        Catch ex As Exception
            hsWritelogEx("draviNor", "AddVoice", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Receive and send options are laid out two per row, receive on the left. The last row pads
    ''' its empty send cell.
    ''' </summary>
    Private Sub AddSchema(ByRef fs As System.Text.StringBuilder)
        Dim sSetBy As String
        Try

            With fs
                .Append("<br><Table width='600' border='5' frame='box'><tr>")

                .Append(FormatCell("Optional xAP Schema", "TABLEHEADER", "2", "Center"))
                .Append("</tr><tr>")
                .Append(FormatCell("Accept xAP Message", "TABLEHEADER", "1", "Center"))
                .Append(FormatCell("Send xAP Message", "TABLEHEADER", "1", "Center"))
                .Append("</tr><tr>")

                If hs.GetIniSetting("General", "SetIORx", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='SetIORx' value='1'" & sSetBy & ">&nbsp;Receive SetIO&nbsp;", "TABLEROWODD", "1", "Left"))

                If hs.GetIniSetting("General", "SetIOTx", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='SetIOTx' value='1'" & sSetBy & ">&nbsp;Transmit SetIO&nbsp;", "TABLEROWODD", "1", "Left"))

                .Append("</tr><tr>")
                If hs.GetIniSetting("General", "BSCRx", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='BSCRx' value='1'" & sSetBy & ">&nbsp;Receive BSC&nbsp;", "TABLEROWODD", "1", "Left"))

                If hs.GetIniSetting("General", "BSCTx", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='BSCTx' value='1'" & sSetBy & ">&nbsp;Transmit BSC&nbsp;", "TABLEROWODD", "1", "Left"))

                .Append("</tr><tr>")
                If hs.GetIniSetting("General", "X10Receive", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='X10Receive' value='1'" & sSetBy & ">&nbsp;Receive X10 Event&nbsp;", "TABLEROWODD", "1", "Left"))

                If hs.GetIniSetting("General", "X10Transmit", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='X10Transmit' value='1'" & sSetBy & ">&nbsp;Transmit X10&nbsp;", "TABLEROWODD", "1", "Left"))
                .Append("</tr><tr>")

                If hs.GetIniSetting("General", "X10ReceiveRequest", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='X10ReceiveRequest' value='1'" & sSetBy & ">&nbsp;Receive X10 Request&nbsp;", "TABLEROWODD", "1", "Left"))
                .Append(FormatCell("&nbsp;", "TABLEROWODD", "1", "Left"))

                .Append("</tr><Table>")

            End With
        Catch ex As Exception
            hsWritelogEx("draviNor", "AddSchema", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Writes one checkbox per arrEvent entry, four to a row, each named Callback plus the entry's
    ''' position.
    ''' </summary>
    Private Sub AddCallbacks(ByRef fs As System.Text.StringBuilder)
        Dim i As Short
        Dim sSetBy As String
        Try

            With fs
                .Append("<br><Table width='600' border='5' frame='box'><tr>")
                .Append(FormatCell("Callback Event Notifications", "TABLEHEADER", "4", "Center"))
                .Append("</tr>")
                For i = 0 To UBound(arrEvent)
                    ' A row opens before positions 0, 4, 8 and so on.
                    If (i Mod 4) = 0 Then
                        .Append("<tr>")
                    End If
                    If hs.GetIniSetting("General", "Callback" & i, "0", "draviNorSettings.ini") = "1" Then
                        sSetBy = " checked"
                    Else
                        sSetBy = ""
                    End If
                    .Append(FormatCell("<input type='checkbox' name='Callback" & i & "' value='1'" & sSetBy & ">" & "&nbsp;" & arrEvent(i), "TABLEROWODD", "1", "Left"))
                Next

                ' Pads the final row with blank cells. With the ten labels, (9 + 1) Mod 4 is 2, so
                ' the loop runs for 3 and 2 and adds two cells, giving three rows of four.
                For i = 3 To ((UBound(arrEvent) + 1) Mod 4) Step -1
                    .Append(FormatCell("&nbsp;", "TABLEROWODD", "1", "Left"))
                Next

                .Append("</tr><Table>")
            End With
        Catch ex As Exception
            hsWritelogEx("draviNor", "AddCallbacks", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the subaddress naming section: one checkbox per arrBSCSegmentName entry, followed by
    ''' help text and a radio pair for BSCShortName.
    ''' </summary>
    Private Sub AddNameConvention(ByRef fs As System.Text.StringBuilder)
        Dim i As Integer
        Dim sSetBy, sSubAddress, sCaption As String
        Try

            sSubAddress = ""
            For i = 0 To UBound(arrBSCSegmentName)
                ' The ini default for each segment comes from arrBSCSegmentDefault at the same
                ' position, so an unset key shows the built-in default. ClientRequest always
                ' writes "0" or "1" for these keys.
                If hs.GetIniSetting("General", "BSCNameSegment" & i, CStr(arrBSCSegmentDefault(i)), "draviNorSettings.ini") = "1" Then
                    sSetBy = "checked"
                Else
                    sSetBy = ""
                End If
                sSubAddress = sSubAddress & "<input type='checkbox' name='BSCNameSegment" & i & "' value='1' " & sSetBy & ">&nbsp;" & arrBSCSegmentName(i) & "&nbsp;&nbsp;&nbsp;&nbsp;"
            Next
            sSubAddress = sSubAddress & "<br>&nbsp;<br>Any change in subaddress settings requires HS restart and reacceptance of HS-sourced devices"
            sSubAddress = sSubAddress & "<br>Only checkboxed segments will be included and Unknown will be used for any blank segment"

            With fs

                .Append("<br><Table width='600' border='5' frame='box'><tr>")
                .Append(FormatCell("Subaddress Convention for Homeseer xAP BSC Devices", "TABLEHEADER", "1", "Center"))

                .Append("</tr><tr>")

                ' sCaption marks the value 1 radio and sSetBy marks the value 0 radio, so exactly
                ' one of the two is checked, with "0" as the default.
                If hs.GetIniSetting("General", "BSCShortName", "0", "draviNorSettings.ini") = "1" Then
                    sCaption = " checked"
                    sSetBy = ""
                Else
                    sSetBy = " checked"
                    sCaption = ""
                End If

                .Append(FormatCell("<input type='radio' name='BSCShortName' value='0'" & sSetBy & ">&nbsp;interface_location_location2_name_dc.16 character ID.type" & _
                                   "<br><input type='radio' name='BSCShortName' value='1'" & sCaption & ">&nbsp;interface.location.location2.name.dc.type<br>" & sSubAddress, "TABLEROWODD", "1", "Center"))

                .Append("</tr><Table>")
            End With

        Catch ex As Exception
            hsWritelogEx("draviNor", "AddNameConvention", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Builds the X10 and IR rows. Each has an enable checkbox with its target address and a
    ''' passthrough text box, and ClientRequest saves them under the same field names.
    ''' </summary>
    Private Sub AddInterface(ByRef fs As System.Text.StringBuilder)
        Dim sSetBy As String
        Try

            With fs
                .Append("<br><Table width='600' border='5' frame='box'><tr>")
                .Append(FormatCell("Interfaces and Passthrough", "TABLEHEADER", "2", "Center"))
                .Append("</tr><tr>")
                .Append(FormatCell("Use xAP Interface", "TABLEHEADER", "1", "Center"))
                .Append(FormatCell("Also Passthrough To Plugin", "TABLEHEADER", "1", "Center"))
                .Append("</tr><tr>")
                If hs.GetIniSetting("General", "X10Interface", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='X10Interface' value='1'" & sSetBy & ">" & "&nbsp;X10&nbsp;" & "<input type='text' size='48' name='X10TargetAddress' value='" & hs.GetIniSetting("General", "X10TargetAddress", "", "draviNorSettings.ini") & "'>", "TABLEROWODD", "1", "Right"))
                ' The X10 passthrough house-code list defaults to the letters A through P when
                ' unset.
                .Append(FormatCell("<input type='text' size='27' name='X10Passthrough' value='" & hs.GetIniSetting("General", "X10Passthrough", "", "draviNorSettings.ini") & "'>" & "<br>Only HC&nbsp;" & "<input type='text' size='22' name='X10PassthroughHC' value='" & hs.GetIniSetting("General", "X10PassthroughHC", "ABCDEFGHIJKLMNOP", "draviNorSettings.ini") & "'>", "TABLEROWODD", "1", "Right"))
                .Append("</tr><tr>")

                'IR
                If hs.GetIniSetting("General", "IRInterface", "0", "draviNorSettings.ini") = "1" Then
                    sSetBy = " checked"
                Else
                    sSetBy = ""
                End If
                .Append(FormatCell("<input type='checkbox' name='IRInterface' value='1'" & sSetBy & ">" & "&nbsp;IR&nbsp;" & "<input type='text' size='48' name='IRTargetAddress' value='" & hs.GetIniSetting("General", "IRTargetAddress", "", "draviNorSettings.ini") & "'>", "TABLEROWODD", "1", "Right"))
                .Append(FormatCell("<input type='text' size='27' name='IRPassthrough' value='" & hs.GetIniSetting("General", "IRPassthrough", "", "draviNorSettings.ini") & "'>", "TABLEROWODD", "1", "Right"))

                .Append("</tr><Table>")
            End With
        Catch ex As Exception
            hsWritelogEx("draviNor", "AddNameConvention", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the device code for a report, creating a device only when none exists at sDC. A code
    ''' such as "Q7" splits into house letter Q and starting number 7 for the free-slot search. A
    ''' code shorter than two characters leaves the letter empty, so the search uses the shared
    ''' letter list and starts at 1. Errors give an empty code.
    ''' </summary>
    Private Function InitNewSensor(ByRef sSourceLocal As String, ByRef sDC As String, ByRef sLocation As String, ByRef sName As String, ByRef bControllable As Boolean, ByRef sMaxLevel As String) As String

        Dim i, iColon As Short, iDevice As Integer, sHC, sMyLocation, sMyName, sType As String

        Try

            If Len(sDC) > 1 Then
                sHC = Left(sDC, 1)
                ' Val reads the leading digits, so "Q7" gives 7, and a code with no digits gives
                ' 0.
                i = Val(Mid(sDC, 2))
            Else
                sHC = ""
                i = 1
            End If

            ' A blank code never matches a device, so the lookup is skipped and the device is
            ' treated as missing.
            If Trim(sDC) <> "" Then
                iDevice = hsDeviceExists(sDC)
            Else
                iDevice = -1
            End If

            If gDebugLog Then
                hsWritelog("draviNor Debug", "InitNewSensor index=" & iDevice & ",DC=" & sDC & ", Source=" & sSourceLocal)
            End If

            If iDevice = -1 Then
                Dim adevice() As String, iIndex As Short
                ' Without a colon, the whole source becomes the device name, with location "xAP"
                ' and type "Text".
                iColon = InStr(sSourceLocal, ":")
                If iColon = 0 Then
                    sMyName = sSourceLocal
                    sMyLocation = "xAP"
                    sType = "Text"
                Else
                    ' The text after the colon is read as location.name.type, or as
                    ' location_name..type in the form RawName produces. Example: "room.lamp.relay"
                    ' gives room, lamp and relay, and "d_z..x_y" gives location d, name z and type
                    ' x_y.
                    adevice = (Mid(sSourceLocal, iColon + 1)).Split(".")
                    ReDim Preserve adevice(2)

                    ' An underscore in the first part splits it into location and name,
                    ' overwriting whatever the second part held. This is why RawName leaves that
                    ' part empty.
                    iIndex = InStr(adevice(0), "_")
                    If iIndex > 0 Then
                        adevice(1) = Mid(adevice(0), iIndex + 1)
                        adevice(0) = Left(adevice(0), iIndex - 1)
                    End If

                    If sLocation = "" Then
                        sMyLocation = adevice(0)
                    Else
                        sMyLocation = sLocation
                    End If
                    ' The name override uses Trim, so a name of only spaces counts as blank, while
                    ' the location override checks only for an empty string.
                    If Trim(sName) = "" Then
                        sMyName = adevice(1)
                    Else
                        sMyName = sName
                    End If
                    ' With fewer than three parts, the type is empty.
                    sType = adevice(2)
                End If
                ' Searches codes from the parsed number up to 99.
                InitNewSensor = UseNextVirtualDevice(sHC, sMyLocation, sMyName, i, 99, sType, bControllable, sSourceLocal, sMaxLevel)
            Else
                InitNewSensor = sDC
            End If

        Catch ex As Exception
            hsWritelogEx("draviNor", "InitNewSensor", ex.Message)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Creates a device at the first free code and returns that code, or "" when none is found.
    ''' Each house letter in the space-separated list is tried in turn, with numbers from StartCode
    ''' to MaxCode. Type and bControllable choose the I/O kind: relay and switch by name, otherwise
    ''' output when controllable and analog input when not. A non-empty sMaxLevel makes the device
    ''' dimmable.
    ''' </summary>
    Private Function UseNextVirtualDevice(ByRef thisHouseCode As String, ByRef Location As String, ByRef Name As String, ByRef StartCode As Short, ByRef MaxCode As Short, ByRef sType As String, ByRef bControllable As Boolean, ByRef sIOMisc As String, ByRef sMaxLevel As String) As String

        Dim iCount As Short
        Dim device
        Dim bFound As Boolean
        Dim iDeviceRef As Integer

        Try

            bFound = False
            UseNextVirtualDevice = ""
            Dim sDevCode As String
            Dim thishousecodes() As String
            Dim sHouseCode As String
            Dim iHCCount As Short

            ' An empty house letter means any letter from the shared list may be used.
            If thisHouseCode = "" Then
                sHouseCode = gHouseCodeString
            Else
                sHouseCode = thisHouseCode
            End If

            ' Example: with list "Q R" and StartCode 1, Q1 to Q99 are tried before R1.
            thishousecodes = sHouseCode.Split(" ")

            For iHCCount = 0 To UBound(thishousecodes)

                sHouseCode = UCase(thishousecodes(iHCCount))

                For iCount = StartCode To MaxCode
                    sDevCode = sHouseCode & iCount
                    If hsDeviceExists(sDevCode) < 0 Then
                        ' The device is created under the given name, then given its location,
                        ' type, house letter, number and the source text in iomisc.
                        iDeviceRef = hsNewDevice(Name)
                        device = hsGetDevice(iDeviceRef)
                        With device
                            .Location = Location
                            .dev_type_string = sType
                            .hc = sHouseCode
                            .interface = "draviNor"
                            .iomisc = sIOMisc
                            ' The number is stored without its house letter, which goes into hc.
                            .DC = CStr(iCount)
                            .can_dim = (sMaxLevel <> "")

                            ' Type names are compared in lower case, so "Relay" and "RELAY" also
                            ' match.
                            If LCase(sType) = "relay" Then
                                .iotype = IOTYPE_OUTPUT
                                .misc = 0
                            ElseIf LCase(sType) = "switch" Then
                                .iotype = IOTYPE_INPUT
                                .misc = 16
                            Else
                                If bControllable Then
                                    .iotype = IOTYPE_OUTPUT
                                    .misc = 1
                                Else
                                    .iotype = IOTYPE_ANALOG_INPUT 'DISPLAY ONLY
                                    .misc = 16
                                End If
                            End If
                        End With
                        device = Nothing
                        bFound = True
                        hs.SetDeviceLastChange(sHouseCode & iCount, Now)
                        UseNextVirtualDevice = sHouseCode & iCount

                        Exit For
                    End If
                Next iCount
                If bFound Then
                    Exit For
                End If
            Next iHCCount

            ' When every code in the shared list is taken, one more letter is requested from
            ' gCallback, added to the list, and given a marker device at code 99 through
            ' NewDevice. The search is then repeated by a recursive call. A returned Chr(0) means
            ' no letter is available, and the result stays "". A caller that named its own house
            ' letter gets "" without a new letter being requested.
            If bFound = False Then

                If thisHouseCode = "" Then
                    sHouseCode = Chr(gCallback.GetNextFreeIOCode)
                    If sHouseCode <> Chr(0) Then
                        ' Trim removes the leading space when the list was empty.
                        gHouseCodeString = Trim(gHouseCodeString & " " & sHouseCode)
                        ' The marker takes code 99 of the new letter, so the repeated search there
                        ' finds a lower number.
                        NewDevice(sHouseCode & "99", "Index")

                        'recursve to check for a new free code
                        UseNextVirtualDevice = UseNextVirtualDevice("", Location, Name, StartCode, MaxCode, sType, bControllable, sIOMisc, sMaxLevel)
                    End If
                End If
            End If

        Catch ex As Exception
            hsWritelogEx("draviNor", "UseNextVirtualDevice", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Creates a marker device at devicecode unless one already exists. The first character is the
    ''' house letter and the rest the number, so "Q99" gives Q and 99. Its string records this
    ''' application's Major.Minor.Revision version, and its status is set to UOFF.
    ''' </summary>
    Private Sub NewDevice(ByRef devicecode As String, ByRef sType As String)
        Dim hspi_device
        Dim iDeviceRef As Integer
        Try
            iDeviceRef = hsDeviceExists(devicecode)
            If iDeviceRef = -1 Then
                iDeviceRef = hsNewDevice("Original Plugin Version")
                hspi_device = hsGetDevice(iDeviceRef)

                With hspi_device
                    .Location = "xAP"
                    .dev_type_string = sType
                    .hc = Left(devicecode, 1)
                    .DC = Mid(devicecode, 2)
                    .interface = "draviNor"
                    .misc = 48
                End With
                hspi_device = Nothing

                hs.SetDeviceString(devicecode, "Original Install Version " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision)
                hs.SetDeviceStatus(devicecode, UOFF)
                hs.SetDeviceLastChange(devicecode, Now)
            End If
        Catch ex As Exception
            hsWritelogEx("draviNor", "NewDevice", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets gHouseCodeString and gBaseCode. With no stored house letters, a new letter is requested
    ''' and marked with a device at 99. Otherwise the stored space-separated list is used, and
    ''' gBaseCode becomes its alphabetically smallest entry, so "R Q S" gives Q.
    ''' </summary>
    Public Sub InitDevices()

        Dim i As Short
        Dim sHouseCode As String
        Dim sArray() As String

        Try

            sHouseCode = GetHouseCode()
            If sHouseCode = "" Then
                gHouseCodeString = Chr(gCallback.GetNextFreeIOCode)
                NewDevice(gHouseCodeString & "99", "Index")
                gBaseCode = gHouseCodeString
            Else
                gHouseCodeString = sHouseCode
                sArray = sHouseCode.Split(" ")
                gBaseCode = sArray(0)
                For i = 0 To UBound(sArray)
                    ' Plain string comparison, so with single letters this picks the earliest in
                    ' the alphabet.
                    If sArray(i) < gBaseCode Then gBaseCode = sArray(i)
                Next
            End If
        Catch ex As Exception
            hsWritelogEx("draviNor", "InitDevices", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Moves the device found at sDC to the house letter and number in sNewDC, "Q12" giving Q and
    ''' 12. Name and location change only when new non-empty values are given. Returns the device
    ''' reference, or -1 when no device has the old code, which ClientRequest takes as the cue to
    ''' create one.
    ''' </summary>
    Private Function RenameLoc(ByRef sDC As String, ByRef sNewDC As String, ByRef sLocation As String, ByRef sName As String) As Integer
        Dim i As Integer
        Dim device
        Try


            i = hsDeviceExists(sDC)
            If i > -1 Then
                device = hsGetDevice(i)
                device.hc = Left(sNewDC, 1)
                device.DC = Mid(sNewDC, 2)
                If sName <> "" Then device.Name = sName
                If sLocation <> "" Then device.Location = sLocation
                device = Nothing
            End If
            Return i
        Catch ex As Exception
            hsWritelogEx("draviNor", "RenameLoc", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Removes every &amp;nbsp; entity, with or without its semicolon and in any case, then
    ''' repeatedly cuts out the first span from "&lt;" to the next "&gt;". For example,
    ''' "a&lt;b&gt;c&lt;/b&gt;&amp;nbsp;" becomes "ac". An unmatched "&lt;" ends the loop and stays
    ''' in the text. Errors give "".
    ''' </summary>
    Public Function StripHTML(ByRef strText As String) As String
        Dim oPos1, oPos2 As Short
        Dim sTmpString As String

        Try

            ' The form with the semicolon is removed first so the shorter form does not leave a
            ' stray semicolon behind.
            sTmpString = Replace(Replace(strText, "&nbsp;", "", , , CompareMethod.Text), "&nbsp", "", , , CompareMethod.Text)
            Do
                oPos1 = InStr(1, sTmpString, "<")
                If oPos1 > 0 Then
                    oPos2 = InStr(oPos1 + 1, sTmpString, ">")
                    If oPos2 > 0 Then
                        If oPos1 = 1 Then
                            'tag at start
                            sTmpString = Mid(sTmpString, oPos2 + 1)
                        ElseIf oPos2 < Len(sTmpString) Then
                            'tag in middle
                            sTmpString = Left(sTmpString, oPos1 - 1) & Mid(sTmpString, oPos2 + 1)
                        Else
                            'tag at end
                            sTmpString = Left(sTmpString, oPos1 - 1)
                        End If
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop

            StripHTML = sTmpString
        Catch ex As Exception
            hsWritelogEx("draviNor", "StripHTML", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Escapes text for HTML content and for single- or double-quoted attributes. The ampersand is
    ''' replaced first so the entities added afterwards are not escaped again: "a&lt;'b'&gt;"
    ''' becomes "a&amp;lt;&amp;#39;b&amp;#39;&amp;gt;".
    ''' </summary>
    Private Function HtmlText(ByVal s As String) As String
        Return Replace(Replace(Replace(Replace(Replace(s, "&", "&amp;"), "<", "&lt;"), ">", "&gt;"), Chr(34), "&quot;"), "'", "&#39;")
    End Function

    Private Function BooleanTo01(ByRef b As Boolean) As String
        If b Then
            BooleanTo01 = "1"
        Else
            BooleanTo01 = "0"
        End If
    End Function
    ''' <summary>
    ''' Padded with spaces so it can sit straight after a value attribute and before the closing
    ''' bracket.
    ''' </summary>
    Private Function BooleanToChecked(ByRef b As Boolean) As String
        If b Then
            BooleanToChecked = " checked "
        Else
            BooleanToChecked = " "
        End If
    End Function

    ''' <summary>
    ''' Turns a colon-separated source into the ":location_name..type" form that InitNewSensor
    ''' parses. The second dot part of the address becomes the location, the fourth colon part (or
    ''' the third when the fourth is empty) becomes the name, and the second colon part, with dots
    ''' turned into underscores, becomes the type. Example: "v.d.i:x.y:z" gives ":d_z..x_y". Errors
    ''' give "".
    ''' </summary>
    Private Function RawName(ByRef sSource As String) As String

        Try

            Dim sArray() As String, sArrayFirst() As String
            sArray = sSource.Split(":")
            ' ReDim Preserve pads both arrays, so a short source yields empty parts instead of
            ' failing on a missing index.
            ReDim Preserve sArray(3)
            sArrayFirst = sArray(0).Split(".")
            ReDim Preserve sArrayFirst(1)
            ' When the fourth colon part is missing, the third is used as the name.
            If sArray(3) = "" Then sArray(3) = sArray(2)

            RawName = ":" & sArrayFirst(1) & "_" & sArray(3) & ".." & Replace(sArray(1), ".", "_")

        Catch ex As Exception
            hsWritelogEx("draviNor", "RawName", ex.Message)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Applies a post from the page. It first walks the rows from the previous render and applies
    ''' each row's Delete, Reject, Accept, DC, Location and Name fields to the devices and report
    ''' dictionaries. It then saves the dictionaries, the sort choice, the filters and every option
    ''' field, and finally runs any BSC button and re-initialises. Returns True on success. Any
    ''' exception is logged and returns False, keeping whatever was saved up to that point.
    ''' </summary>
    Public Function ClientRequest() As Boolean

        Dim sSortKey, sLocation, sName, sIndex, sDC, sSource, sReject, sAccept, sUID As String
        Dim iMatch As Integer
        Dim xAPReport As xAPReport
        Dim bRefresh As Boolean
        Dim iDeviceRef As Integer
        Dim sSpeak As String
        Dim sMatch As String
        Dim device

        Try

            ' Rows come from oDataView as the last FormatScreen left it, so hidden or filtered-out
            ' reports are not touched.
            For Each oSortedRow In oDataView

                'Evaluate if Modify
                sIndex = oSortedRow("Index").ToString
                sDC = hsForm(oRequest, "DC" & sIndex)

                sSource = oSortedRow("Source").ToString
                ' Delete removes the report from whichever of the three dictionaries holds its
                ' Source, without touching devices, and skips every other edit for that row.
                If hsForm(oRequest, "Delete" & sIndex) <> "" Then
                    If xAPReportingDictionary.ContainsKey(sSource) Then xAPReportingDictionary.Remove(sSource)
                    If xAPRawDictionary.ContainsKey(sSource) Then xAPRawDictionary.Remove(sSource)
                    If BSCSendDictionary.ContainsKey(sSource) Then BSCSendDictionary.Remove(sSource)
                Else
                    If hsForm(oRequest, "Reject" & sIndex) <> "" Then
                        sReject = "1"
                    Else
                        sReject = "0"
                    End If
                    If hsForm(oRequest, "Accept" & sIndex) <> "" Then
                        sAccept = "1"
                    Else
                        sAccept = "0"
                    End If

                    'Changes by sensor type
                    If oSortedRow("Receive").ToString <> "1" Then
                        ' In this branch (rows other than send rows), edits may create, move,
                        ' rename or delete the device behind the row; bRefresh records whether a
                        ' rename or move is needed.
                        bRefresh = False
                        sLocation = hsForm(oRequest, "Location" & sIndex)
                        ' A blank Location or Name keeps the current value, while a changed
                        ' non-blank value sets bRefresh.
                        If sLocation <> oSortedRow("Location").ToString Then
                            If sLocation = "" Then
                                sLocation = oSortedRow("Location").ToString
                            Else
                                bRefresh = True
                            End If
                        End If
                        sName = hsForm(oRequest, "Name" & sIndex)
                        If sName <> oSortedRow("Name").ToString Then
                            If sName = "" Then
                                sName = oSortedRow("Name").ToString
                            Else
                                bRefresh = True
                            End If
                        End If
                        ' Clearing the DC field deletes the device at the old code. Entering a
                        ' different code sets bRefresh so the device is moved to it.
                        If sDC <> oSortedRow("DC").ToString Then
                            If sDC = "" Then
                                iDeviceRef = hsDeviceExists(oSortedRow("DC").ToString)
                                If iDeviceRef <> -1 Then
                                    hs.DeleteDevice(hsGetDevice(iDeviceRef).ref)
                                End If
                            Else
                                bRefresh = True
                            End If

                        End If
                        ' Rejecting deletes the device at the posted code and leaves the row with
                        ' no code.
                        If hsForm(oRequest, "Reject" & sIndex) <> "" Then
                            If sDC <> "" Then
                                iDeviceRef = hsDeviceExists(sDC)
                                If iDeviceRef <> -1 Then
                                    hs.DeleteDevice(hsGetDevice(iDeviceRef).ref)
                                End If
                                sDC = ""
                            End If
                        End If

                        If gDebugLog Then
                            hsWritelog("draviNor Debug", "ClientRequest Index=" & sIndex & ", " & hsForm(oRequest, "Accept" & sIndex) & ", DC=" & sDC & ", UserAccept=" & hsForm(oRequest, "Accept" & sIndex) & ", ObjectAccept=" & oSortedRow("accept").ToString)
                        End If

                        ' Ticking Accept on a row not yet accepted creates or finds a device:
                        ' reported rows pass their Source, and raw rows pass it through RawName
                        ' first. Unticking a previously accepted row deletes its device.
                        If hsForm(oRequest, "Accept" & sIndex) <> "" Then
                            If Not CBool(oSortedRow("accept").ToString) Then
                                If oSortedRow("Receive").ToString = "0" Then
                                    ' InitNewSensor keeps an existing device at sDC and otherwise
                                    ' allocates the next free code, starting from sDC's number
                                    ' when it has one.
                                    sDC = InitNewSensor(oSortedRow("Source").ToString, sDC, sLocation, sName, CBool(oSortedRow("Controllable").ToString), oSortedRow("MaxLevel").ToString)
                                Else
                                    sDC = InitNewSensor(RawName(oSortedRow("Source").ToString), sDC, sLocation, sName, CBool(oSortedRow("Controllable").ToString), oSortedRow("MaxLevel").ToString)
                                End If
                                bRefresh = True
                            End If
                        ElseIf CBool(oSortedRow("accept").ToString) Then
                            ' Deletion uses the posted code, which the Reject step above may
                            ' already have cleared.
                            iDeviceRef = hsDeviceExists(sDC)
                            If iDeviceRef <> -1 Then
                                hs.DeleteDevice(hsGetDevice(iDeviceRef).ref)
                                sDC = ""
                            End If
                        End If

                        ' RenameLoc moves the device at the row's old code to the new code, and
                        ' when no device had the old code, a new one is created instead. When the
                        ' device existed, its resulting location and name are read back.
                        If bRefresh Then
                            iDeviceRef = RenameLoc(oSortedRow("DC").ToString, sDC, sLocation, sName)
                            If iDeviceRef = -1 Then
                                If oSortedRow("Receive").ToString = "0" Then
                                    sDC = InitNewSensor(oSortedRow("Source").ToString, sDC, sLocation, sName, CBool(oSortedRow("Controllable").ToString), oSortedRow("MaxLevel").ToString)
                                Else
                                    sDC = InitNewSensor(RawName(oSortedRow("Source").ToString), sDC, sLocation, sName, CBool(oSortedRow("Controllable").ToString), oSortedRow("MaxLevel").ToString)
                                End If
                                iDeviceRef = hsDeviceExists(sDC)
                            Else
                                device = hsGetDevice(iDeviceRef)
                                sLocation = device.Location
                                sName = device.Name
                                device = Nothing
                            End If

                        End If

                        ' The final flags, code, name and location are written back to the report
                        ' in its dictionary. Receive "0" rows live in the reporting dictionary,
                        ' and the other rows in this branch live in the raw dictionary.
                        If oSortedRow("Receive").ToString = "0" Then
                            If xAPReportingDictionary.ContainsKey(sSource) Then
                                xAPReport = xAPReportingDictionary.Item(sSource)
                                xAPReport.Reject = (sReject = "1")
                                xAPReport.Accept = (sAccept = "1")
                                xAPReport.DC = sDC
                                xAPReport.Name = sName
                                xAPReport.Location = sLocation
                                xAPReport = Nothing
                            End If
                        Else
                            If xAPRawDictionary.ContainsKey(sSource) Then
                                xAPReport = xAPRawDictionary.Item(sSource)
                                xAPReport.Reject = (sReject = "1")
                                xAPReport.Accept = (sAccept = "1")
                                xAPReport.DC = sDC
                                xAPReport.Name = sName
                                xAPReport.Location = sLocation
                                xAPReport = Nothing
                            End If
                        End If
                    Else
                        ' Send rows get a UID from the posted code only when accepted and not
                        ' rejected; otherwise the stored index is cleared.
                        If sAccept = "1" Then
                            sUID = UID(sDC)
                        Else
                            sUID = ""
                        End If
                        If sReject = "1" Then
                            sUID = ""
                        End If
                        ' The send dictionary is looked up by the row's Source, and a row whose
                        ' key is no longer present is left alone.
                        If BSCSendDictionary.ContainsKey(sSource) Then
                            xAPReport = BSCSendDictionary.Item(sSource)
                            xAPReport.Reject = (sReject = "1")
                            xAPReport.Accept = (sAccept = "1")
                            xAPReport.index = sUID
                            xAPReport = Nothing
                        End If

                    End If
                End If
            Next

            ' The database backup and the three dictionary saves run once, after all rows are
            ' processed.
            Database.BackupDB(False)
            SaveBSCDictionary()
            SaveRawDictionary()
            SaveSendDictionary()

            ' Only the clicked submit button posts its name, so at most one of these fields is
            ' non-empty. The concatenation then yields that button's value, which is also its
            ' column name. Save Changes posts none of them, leaving the key empty and the sort
            ' unchanged.
            If hsForm(oRequest, "DC") <> "" Then
                sSortKey = "SortDC"
            ElseIf hsForm(oRequest, "Accept") <> "" Then
                sSortKey = "Accept"
            ElseIf hsForm(oRequest, "Reject") <> "" Then
                sSortKey = "Reject"
            ElseIf hsForm(oRequest, "Delete") <> "" Then
                sSortKey = "Delete"
            Else
                sSortKey = hsForm(oRequest, "Location") & hsForm(oRequest, "Name") & hsForm(oRequest, "UID") & hsForm(oRequest, "Detected") & hsForm(oRequest, "Add1") & hsForm(oRequest, "Add2") & hsForm(oRequest, "Add3") & hsForm(oRequest, "Add4") & hsForm(oRequest, "Sub1") & hsForm(oRequest, "Sub2") & hsForm(oRequest, "Sub3") & hsForm(oRequest, "Sub4")
            End If

            ' Clicking the current key again flips between ascending ("") and DESC. A new key
            ' resets to ascending and also becomes the prior key. Example: with Location
            ' ascending, clicking Location gives DESC, and clicking Name then gives Name
            ' ascending. The values are saved in quotes, which xAP_ASP strips when it reloads them
            ' right after this call.
            If sSortKey <> "" Then
                sSort = sSortKey
                If sSort = pSort Then
                    If sDirection = "" Then
                        sDirection = "DESC"
                    Else
                        sDirection = ""
                    End If
                Else
                    pSort = sSort
                    sDirection = ""
                End If
                hs.SaveIniSetting("General", "PriorSortKey", Chr(34) & pSort & Chr(34), "draviNorSettings.ini")
                hs.SaveIniSetting("General", "XAPSortKey", Chr(34) & sSort & Chr(34), "draviNorSettings.ini")
                hs.SaveIniSetting("General", "XAPSortDirection", Chr(34) & sDirection & Chr(34), "draviNorSettings.ini")
            End If

            ' Filters are trimmed, so picking the blank dropdown option saves an empty filter.
            For i As Short = 1 To 8
                sSortKey = Trim(hsForm(oRequest, "SegmentFilter" & i))
                hs.SaveIniSetting("General", "SegmentFilter" & i, Chr(34) & sSortKey & Chr(34), "draviNorSettings.ini")
            Next

            ' Checkbox settings store the posted value as it is: "1" when ticked, and otherwise
            ' whatever hsForm gives for the absent field. The page treats anything but "1" as off.
            hs.SaveIniSetting("General", "ShowRaw", hsForm(oRequest, "ShowRaw"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "ShowOtherSourced", hsForm(oRequest, "ShowOtherSourced"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "ShowHomeseerSourced", hsForm(oRequest, "ShowHomeseerSourced"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "ShowRejected", hsForm(oRequest, "ShowRejected"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "ShowOnlyAccepted", hsForm(oRequest, "ShowOnlyAccepted"), "draviNorSettings.ini")

            hs.SaveIniSetting("General", "InLinks", hsForm(oRequest, "InLinks"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "InMenu", hsForm(oRequest, "InMenu"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "DebugLog", hsForm(oRequest, "DebugLog"), "draviNorSettings.ini")

            hs.SaveIniSetting("General", "DisableNewDevices", hsForm(oRequest, "DisableNewDevices"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "RestartOnNoHeartbeat", hsForm(oRequest, "RestartOnNoHeartbeat"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "ToWritelog", hsForm(oRequest, "ToWritelog"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "Disconnect", hsForm(oRequest, "Disconnect"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "BackupTime", hsForm(oRequest, "BackupTime"), "draviNorSettings.ini")

            sSpeak = hsForm(oRequest, "Speak")
            hs.SaveIniSetting("General", "Speak", sSpeak, "draviNorSettings.ini")
            hs.SaveIniSetting("General", "SpeakHS", hsForm(oRequest, "SpeakHS"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "VR", hsForm(oRequest, "VR"), "draviNorSettings.ini")

            hs.SaveIniSetting("General", "SetIOTx", hsForm(oRequest, "SetIOTx"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "SetIORx", hsForm(oRequest, "SetIORx"), "draviNorSettings.ini")

            hs.SaveIniSetting("General", "BSCTx", hsForm(oRequest, "BSCTx"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "BSCRx", hsForm(oRequest, "BSCRx"), "draviNorSettings.ini")

            hs.SaveIniSetting("General", "X10Transmit", hsForm(oRequest, "X10Transmit"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "X10Receive", hsForm(oRequest, "X10Receive"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "X10ReceiveRequest", hsForm(oRequest, "X10ReceiveRequest"), "draviNorSettings.ini")

            'LINKS
            iMatch = 0
            ' Links are saved from index 0 up to the first empty URL field, then an empty entry is
            ' written at that index to end the list. Clearing one URL therefore drops it and every
            ' link after it from what AddHSLinks shows.
            sMatch = hsForm(oRequest, "HSLink0")
            Do Until sMatch = ""
                hs.SaveIniSetting("General", "HSLink" & iMatch, sMatch, "draviNorSettings.ini")
                hs.SaveIniSetting("General", "HSLinkName" & iMatch, hsForm(oRequest, "HSLinkName" & iMatch), "draviNorSettings.ini")
                iMatch = iMatch + 1
                sMatch = hsForm(oRequest, "HSLink" & iMatch)
            Loop
            'terminate list
            hs.SaveIniSetting("General", "HSLink" & iMatch, "", "draviNorSettings.ini")
            hs.SaveIniSetting("General", "HSLinkName" & iMatch, "", "draviNorSettings.ini")

            ' Callback keys are saved by their position in arrEvent, matching the names
            ' AddCallbacks wrote.
            For i As Short = 0 To UBound(arrEvent)
                hs.SaveIniSetting("General", "Callback" & i, hsForm(oRequest, "Callback" & i), "draviNorSettings.ini")
            Next

            hs.SaveIniSetting("General", "EnableTrigger", hsForm(oRequest, "EnableTrigger"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "EnableAction", hsForm(oRequest, "EnableAction"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "EnableStatus", hsForm(oRequest, "EnableStatus"), "draviNorSettings.ini")

            hs.SaveIniSetting("General", "Server", hsForm(oRequest, "Server"), "draviNorSettings.ini")

            hs.SaveIniSetting("General", "X10Passthrough", hsForm(oRequest, "X10Passthrough"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "IRPassthrough", hsForm(oRequest, "IRPassthrough"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "X10TargetAddress", hsForm(oRequest, "X10TargetAddress"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "X10PassthroughHC", hsForm(oRequest, "X10PassthroughHC"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "IRTargetAddress", hsForm(oRequest, "IRTargetAddress"), "draviNorSettings.ini")

            hs.SaveIniSetting("General", "X10Interface", hsForm(oRequest, "X10Interface"), "draviNorSettings.ini")
            hs.SaveIniSetting("General", "IRInterface", hsForm(oRequest, "IRInterface"), "draviNorSettings.ini")

            hs.SaveIniSetting("General", "IRZones", hsForm(oRequest, "IRZones"), "draviNorSettings.ini")

            hs.SaveIniSetting("General", "BSCShortName", hsForm(oRequest, "BSCShortName"), "draviNorSettings.ini")

            ' Name segments are always stored as "0" or "1" rather than the raw post. An absent
            ' key would fall back to arrBSCSegmentDefault when read, which could turn an unticked
            ' box back on.
            For iMatch = 0 To UBound(arrBSCSegmentName)
                sMatch = hsForm(oRequest, "BSCNameSegment" & iMatch)
                If sMatch <> "1" Then
                    sMatch = "0"
                End If
                hs.SaveIniSetting("General", "BSCNameSegment" & iMatch, sMatch, "draviNorSettings.ini")
            Next

            ' A change to Speak since the page was drawn unregisters the proxy speak registration.
            If hsForm(oRequest, "PriorSpeak") <> sSpeak Then
                gCallback.UnregisterProxySpeakPlug("draviNor")
            End If

            ' Only one BSC action runs per post, checked in this order. Query sends to the address
            ' mask typed in BSCTarget and then blocks this request for 15 seconds before the page
            ' is built. Send BSC and RePopulate hand off to BSCQuery and
            ' PopulateBSCSendDictionary.
            If hsForm(oRequest, "BSCQuery") <> "" Then
                SendXap(hsForm(oRequest, "BSCTarget"), "xAPBSC.Query", "input.state", "ID" & Chr(1) & "*", "", "")
                System.Threading.Thread.Sleep(15000)
            ElseIf hsForm(oRequest, "BSCQuery2") <> "" Then
                BSCQuery(">:>", "*")
            ElseIf hsForm(oRequest, "PopulateBSC") <> "" Then
                PopulateBSCSendDictionary()
            End If

            ' These run on every successful post, after every setting above has been written.
            InitXapPlugin()
            RegisterEvents()

            Return True

        Catch ex As Exception
            hsWritelogEx("draviNor", "ClientRequest", ex.Message)
            Return False
        End Try

    End Function

End Module
