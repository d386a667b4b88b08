Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data
Imports System.Math
Imports System.Convert
Public Class SystemRosters
   Inherits System.Web.UI.Page

    ''' <summary>
    ''' Region setting read once per request; Bound_Rosters gives it to DateFormat, so the start and
    ''' end dates are shown according to this setting.
    ''' </summary>
    Private intRegion As Integer = CType(System.Configuration.ConfigurationSettings.AppSettings("Region"), Integer)
   Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
   Private strSQL As String
   ''' <summary>
   ''' On postback this is read back from hdnMaxPages and used to clamp the requested page. After
   ''' the query it is recomputed from intTotalRecords.
   ''' </summary>
   Private intMaxPages As Integer = 0
   ''' <summary>
   ''' A missing PageSize setting converts to 0 and is then raised to 10 in Page_Load.
   ''' </summary>
   Private intPageSize As Integer = CType(System.Configuration.ConfigurationSettings.AppSettings("PageSize"), Integer)
   Private intPageNum As Integer = 1
   Private intTotalRecords As Integer = 0
   ''' <summary>
   ''' Step taken from hdnDir and added to the typed page number. It stays 0 when hdnDir is not
   ''' numeric.
   ''' </summary>
   Private intDirection As Integer
   ''' <summary>
   ''' True only for Admin or SuperUser sessions. It decides whether archived rosters are listed,
   ''' whether the checkbox and archive columns show, and whether archive posts are honoured.
   ''' </summary>
   Private blnAdmin As Boolean = False
    Public oSecurityCheck As New SecurityCheck

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

   Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label
   Protected WithEvents lblNumPages As System.Web.UI.WebControls.Label
   Protected WithEvents lblNumRecords As System.Web.UI.WebControls.Label
   Protected WithEvents dgRosters As System.Web.UI.WebControls.DataGrid
   Protected WithEvents lblSysMsg As System.Web.UI.WebControls.Label
   Protected WithEvents hdnSortBy As System.Web.UI.HtmlControls.HtmlInputHidden
   Protected WithEvents hdnMaxPages As System.Web.UI.HtmlControls.HtmlInputHidden
   Protected WithEvents hdnDir As System.Web.UI.HtmlControls.HtmlInputHidden
   Protected WithEvents tblPager As System.Web.UI.HtmlControls.HtmlTable
   Protected WithEvents btnPrev As System.Web.UI.HtmlControls.HtmlInputButton
   Protected WithEvents txtPageNum As System.Web.UI.HtmlControls.HtmlInputText
   Protected WithEvents btnNext As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents hdnLocationID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnArchive As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents Table1 As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents selLocation As System.Web.UI.HtmlControls.HtmlSelect

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

      ' Clamping keeps every request between 1 and 200 rows: a zero or negative setting becomes
      ' 10, and anything above 200 becomes 200.
      If intPageSize < 1 Then
         intPageSize = 10
      End If
      If intPageSize > 200 Then
         intPageSize = 200
      End If


        'Check security, if not approved redirect.
        If IsNothing(Session("ERS_USER")) Then
            ' Redirect ends the response, so a request without a session user goes no further.
            Response.Redirect("denied.aspx?ErrorID=1001")
        ElseIf Session("ERS_USER").UserType = UserType.Admin Or Session("ERS_USER").UserType = UserType.SuperUser Then
            blnAdmin = True
        End If
        ' Hands the session's user to the check that Setup_Locations asks.
        oSecurityCheck.RunCheck()

        'Check to see if this is the first time the page is being visited.
      If Page.IsPostBack = False Then

         ' The query string is read only on the first visit. The values are stored in hidden
         ' fields so that later postbacks keep the same sort and location.
         If IsNumeric(Request.QueryString("SortBy")) Then
            hdnSortBy.Value = CType(Request.QueryString("SortBy"), Integer)
         End If

         If IsNumeric((Request.QueryString("LocationID"))) Then

            hdnLocationID.Value = CType(Request.QueryString("LocationID"), Integer)

         End If

         Dim intSortBy As Integer

         ' With no SortBy given, the list sorts by column 1 ascending.
         If hdnSortBy.Value = "" Then
            intSortBy = 1
         Else
            intSortBy = CType(hdnSortBy.Value, Integer)
         End If

         Show_SystemRosters_ByPage(intSortBy)

      Else
            ' Only administrators get the archive column, so only their posts archive.
            If IsNumeric(hdnArchive.Value) And blnAdmin Then
                If CType(hdnArchive.Value, Integer) = 1 Then
                    ArchiveRecords()
                End If
            End If


            Dim intSortBy As Integer

            ' On postback, the sort, page count and page come back from the fields written at the
            ' end of the previous load.
            intSortBy = CType(hdnSortBy.Value, Integer)
            intMaxPages = CType(hdnMaxPages.Value, Integer)
            If Not IsNumeric(txtPageNum.Value) Then txtPageNum.Value = 1
            intPageNum = CType(txtPageNum.Value, Integer)

            If IsNumeric(hdnDir.Value) Then intDirection = CType(hdnDir.Value, Integer)
            ' VB adds the text box value and the step as numbers. For example, page "3" with
            ' hdnDir -1 gives page 2, and 115's result is overwritten.
            intPageNum = txtPageNum.Value + intDirection

            If intPageNum < 1 Then intPageNum = 1
            ' Typing a page past the end lands on the last page. For example, 9 with 5 pages gives
            ' 5.
            If intPageNum > intMaxPages Then intPageNum = intMaxPages

            Show_SystemRosters_ByPage(intSortBy)

      End If

      ' These assignments must follow Show_SystemRosters_ByPage, because only that call sets
      ' intTotalRecords.
      lblPageNum.Text = intPageNum.ToString

      ' For example, 45 records at 10 per page gives Ceiling(4.5) = 5 pages, and 0 records gives 0
      ' pages.
      intMaxPages = System.Math.Ceiling(intTotalRecords / intPageSize)

      lblNumPages.Text = intMaxPages.ToString
      lblNumRecords.Text = intTotalRecords.ToString
      txtPageNum.Value = intPageNum.ToString
      hdnMaxPages.Value = intMaxPages.ToString
      ' The step is reset so that a later postback does not move pages again unless the client
      ' sets hdnDir.
      hdnDir.Value = "0"

      If intMaxPages = 0 Then
         tblPager.Visible = False
      End If

        ' The location list is rebuilt on every load, after RunCheck, so its selection follows
        ' hdnLocationID.
        Setup_Locations()
        dgRosters.Attributes("style") = "border: none"

      Page.DataBind()

   End Sub

   ''' <summary>
   ''' Walks the grid rows as they stand before this request rebinds the grid. It writes each row's
   ''' checkbox state to its roster, so unchecked rows are set back to Archive = 0.
   ''' </summary>
   Public Function ArchiveRecords()

      Dim intCount As Integer = 0

      For Each item As DataGridItem In dgRosters.Items

            ' intCount advances with the loop, so it indexes the same row as item.
            Dim chkArchive As CheckBox = CType(dgRosters.Items(intCount).FindControl("chkArchive"), CheckBox)
            Dim lblRosterID As Label = CType(dgRosters.Items(intCount).FindControl("lblRosterID"), Label)

            If chkArchive.Checked Then
                strSQL = "Update tbl_VERSRoster Set Archive = 1" & _
                        "Where pkRosterID = " & CInt(lblRosterID.Text)
            Else
                strSQL = "Update tbl_VERSRoster Set Archive = 0" & _
                        "Where pkRosterID = " & CInt(lblRosterID.Text)
            End If

            ' One UPDATE is run per displayed row, meaning one database call for each row on the
            ' page.
            Dim intRowsAffected As Integer = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)

            intCount += 1
        Next

        ' Clearing the flag keeps a later sort or paging postback from archiving again.
        hdnArchive.Value = CStr(0)

    End Function

   ''' <summary>
   ''' Builds the filter and paging parameters and fetches one page of rosters through the stored
   ''' procedure. It then rewrites the column headers so that each one sorts, and the current sort
   ''' column toggles direction.
   ''' </summary>
   Public Function Show_SystemRosters_ByPage(ByVal SortBy As Integer)

        Dim sWhereLocation As String = ""

      Dim objParams(5) As SqlParameter

        If IsNumeric(hdnLocationID.Value) = True Then

             ' The location ID passes through Integer before joining the criteria text. The clause
             ' is sent as @ReqCriteria for the procedure to apply.
             sWhereLocation = " Where fkLocationID = " & CType(hdnLocationID.Value, Integer).ToString()

        End If

        ' Non-administrators never see archived rosters. The condition is joined with AND when a
        ' location filter already exists.
        If blnAdmin = False Then
            If sWhereLocation <> "" Then
                sWhereLocation = sWhereLocation & " AND tbl_VERSRoster.Archive <> 1"
            Else
                sWhereLocation = " Where tbl_VERSRoster.Archive <> 1"

            End If

        End If

        objParams(0) = New SqlParameter("@ReqCriteria", sWhereLocation)
        ' The sign of SortBy carries the direction: -3 becomes @SortBy 3 with @SortOrder -1, and 3
        ' becomes @SortBy 3 with @SortOrder 1.
        objParams(1) = New SqlParameter("@SortBy", Abs(SortBy))

        ' Stored so the next postback reads it at 112 and keeps the same sort.
        hdnSortBy.Value = SortBy
      If SortBy < 0 Then
         objParams(2) = New SqlParameter("@SortOrder", -1)
      Else
         objParams(2) = New SqlParameter("@SortOrder", 1)
      End If

      objParams(3) = New SqlParameter("@CurrentPage", intPageNum)
      objParams(4) = New SqlParameter("@PageSize", intPageSize)
      objParams(5) = New SqlParameter("@TotalRecords", intTotalRecords)
      objParams(5).Direction = ParameterDirection.Output

      Dim dsTemp As DataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_Get_SystemRosters_By_Page", objParams)
      ' The output parameter is read only after the procedure has run.
      intTotalRecords = objParams(5).Value

      dgRosters.DataSource = dsTemp.Tables(0).DefaultView
      dgRosters.DataBind()

      ' The no-records message appears only when the procedure reports a total of 0.
      If intTotalRecords = 0 Then
         lblSysMsg.Visible = True
      End If

      Dim strColNumbers(5) As String
      Dim strArrows(5) As String
      Dim intColumnSortBy As Integer
      Dim i As Integer

      ' Each of columns 1 to 5 gets a sort value. The current column gets the negated value so
      ' that clicking flips direction; for example, SortBy 2 gives column 2 CmdSort(-2) with the
      ' ascending arrow, and the other columns get CmdSort(i).
      For i = 1 To 5

         If i = Abs(SortBy) Then

            intColumnSortBy = SortBy * -1

            If SortBy < 1 Then
               strArrows(i) = "<img src=""images/descending.gif"">"
            Else
               strArrows(i) = "<img src=""images/ascending.gif"">"
            End If


         Else
            intColumnSortBy = i
            strArrows(i) = ""
         End If


         strColNumbers(i) = intColumnSortBy

      Next

        Dim dgc As DataGridColumn
        Dim strHeaders(5) As String

        strHeaders(1) = "RosterID"
        strHeaders(2) = "Location Name"
        strHeaders(3) = "Roster Name"
        strHeaders(4) = "Start Date"
        strHeaders(5) = "End Date"

        ' Grid columns 1 to 5 receive the sort links built above; columns 0 and 6 are handled
        ' separately.
        For i = 1 To 5

            dgc = dgRosters.Columns.Item(i)
            dgc.HeaderText = "<a  href=""javascript:CmdSort(" & strColNumbers(i) & ");" & """ class=" & """" & "bold1" & """" & " style=" & """" & "text-decoration:none" & """" & "title=" & """" & "Click to sort" & """" & ">" & strHeaders(i) & "</a>&nbsp;" & strArrows(i)

        Next

      ' The archive column header calls CmdArchive on the client.
      dgRosters.Columns(6).HeaderText= "<a  href=""javascript:CmdArchive();" & """ class=" & """" & "bold1" & """" & " style=" & """" & "text-decoration:none" & """" & "title=" & """" & "Click to archive selected records" & """" & ">Archive</a>"


        ' Columns 0 and 6 are shown only to administrators.
        If blnAdmin = False Then
            dgRosters.Columns(0).Visible = False
            dgRosters.Columns(6).Visible = False
        End If

   End Function

   ''' <summary>
   ''' Runs for each data row, not for headers or footers. It wires the row click to view the roster
   ''' and the image click to edit it, marks archived rows, and fills the labels.
   ''' </summary>
   Public Sub Bound_Rosters(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)

      If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then

         Dim drView As DataRowView = CType(objArgs.Item.DataItem, DataRowView)

         Dim lblRosterID As Label = CType(objArgs.Item.FindControl("lblRosterID"), Label)
            Dim lblLocation As Label = CType(objArgs.Item.FindControl("lblLocation"), Label)
            Dim lblStartDate As Label = CType(objArgs.Item.FindControl("lblStartDate"), Label)
            Dim lblEndDate As Label = CType(objArgs.Item.FindControl("lblEndDate"), Label)
        Dim lblRosterName As Label = CType(objArgs.Item.FindControl("lblRosterName"), Label)
        Dim chkArchive As CheckBox = CType(objArgs.Item.FindControl("chkArchive"), CheckBox)
        Dim imgEdit As Image = CType(objArgs.Item.FindControl("imgEdit"), Image)
        Dim objDateFormat As New DateFormat

        objDateFormat.Region = intRegion

        objArgs.Item.Attributes("style") = "cursor:default"
            ' Clicking a row highlights it and opens the roster by its ID.
            objArgs.Item.Attributes("onclick") = "CmdRecordClick(this);CmdViewRoster('" & drView("pkRosterID").ToString() & "');"
        objArgs.Item.Attributes("title") = "Click To View Roster"

            ' An archived row is coloured and its checkbox pre-checked, so a later archive post
            ' keeps it archived unless the box is cleared.
            If Not IsDBNull(drView("Archive")) Then
                If CBool(drView("Archive")) = True Then
                    objArgs.Item.Attributes("style") = "cursor:default;color:#FFFFFF;background-color:#007962"
                    chkArchive.Checked = True
                End If
            End If

            imgEdit.Attributes("style") = "cursor:'hand'"
            imgEdit.Attributes("onclick") = "CmdEditRoster('" & drView("pkRosterID").ToString() & "');"
            imgEdit.Attributes("title") = "Click To Edit Roster"

        lblRosterID.Text = drView("pkRosterID").ToString()
        lblLocation.Text = drView("LocationName").ToString()

        ' Null name or date fields leave their labels untouched.
        If Not IsDBNull(drView("RosterName")) Then lblRosterName.Text = CStr(drView("RosterName"))
        If Not IsDBNull(drView("StartDate")) Then lblStartDate.Text = objDateFormat.DisplayShortFormat(CDate(drView("StartDate")))
        If Not IsDBNull(drView("EndDate")) Then lblEndDate.Text = objDateFormat.DisplayShortFormat(CDate(drView("EndDate")))

      End If

   End Sub

    ''' <summary>
    ''' Refills the location drop-down from tbl_VERSLocation and selects the entry whose ID matches
    ''' hdnLocationID.
    ''' </summary>
    Public Function Setup_Locations()

        ' Clearing first keeps repeated loads from duplicating entries.
        selLocation.Items.Clear()

        Dim intCount As Integer = 0

        strSQL = "Select pkLocationID, LocationName, DisplayName From tbl_VERSLocation "

        ' Archived locations are left out for users who are not administrators according to
        ' oSecurityCheck.
        If oSecurityCheck.IsAdministrator() = False Then
            strSQL = strSQL & "Where Archive <> 1"
        End If

        Dim dr As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        Do While dr.Read()

            Dim strName As String

            ' DisplayName is used when present and non-empty; otherwise LocationName is used.
            If IsDBNull(dr.Item("DisplayName")) = False AndAlso CType(dr.Item("DisplayName"), String) <> "" Then

                strName = CType(dr.Item("DisplayName"), String)

            Else

                strName = CType(dr.Item("LocationName"), String)

            End If

            selLocation.Items.Add(New ListItem(strName, CType(dr.Item("pkLocationID"), String)))

            If IsNumeric(hdnLocationID.Value) = True Then

                ' intCount equals the index of the item just added, so the match selects that
                ' item.
                If CType(hdnLocationID.Value, Integer) = CType(dr.Item("pkLocationID"), Integer) Then

                    selLocation.Items(intCount).Selected = True

                End If

            End If

            intCount = intCount + 1

        Loop

        ' Closes the reader opened by ExecuteReader once every location has been read.
        dr.Close()

    End Function

End Class
