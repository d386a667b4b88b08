Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data

Public Class EventsMain
    Inherits System.Web.UI.Page

    Protected WithEvents dgEventCalendar As DataGrid
    Protected WithEvents hdnDay As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnMonth As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnYear As System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents hdnCategory As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnKeywords As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnSortBy As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnMaxPages As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnDir As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnDelete As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumPages As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumRecords As System.Web.UI.WebControls.Label
    Protected WithEvents tblPager As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents Table1 As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents btnPrev As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtPageNum As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnNext As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents lblSysMsg As System.Web.UI.WebControls.Label
    Protected WithEvents tblSysMsg As System.Web.UI.HtmlControls.HtmlTable

    ''' <summary>
    ''' Both settings are read each time the page object is created, so once per request; intRegion
    ''' is later handed to DateFormat for every grid row in Check_Events.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    Dim intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    Dim strSQL As String
    ''' <summary>
    ''' These fields carry paging state between methods: Page_Load sets intPageNum and intPageSize
    ''' before Show_Events_By_Page turns them into procedure parameters, and intTotalRecords is
    ''' filled from that procedure's output parameter and read back in Page_Load to work out the
    ''' page count.
    ''' </summary>
    Dim intMaxPages As Integer = 0
    Dim intPageSize As Integer
    Dim intPageNum As Integer = 1
    Dim intTotalRecords As Integer = 0
    Dim intDirection As Integer


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, _
                          ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs the whole request: it resolves the filters, page size, sort and page number, optionally
    ''' deletes ticked rows, queries one page, then updates the pager labels and hidden fields that
    ''' the next postback reads.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim intSort As Integer
        Dim strWhere As String = ""

        'Check to see if user went through login form
        If IsNothing(Session("ERS_USER")) = True Then
            Response.Redirect("../../denied.aspx?ErrorID=1001")
        End If

        ' A request with no body resets the filters to the current month and year, any day and all
        ' categories. A post keeps whatever the hidden fields already hold, and copies in the
        ' search form's fields only when hdnSearchForm was posted.
        If Request.TotalBytes <> 0 Then
            If Request.Form("hdnSearchForm") <> "" Then
                hdnDay.Value = Request.Form("hdnSDay")
                hdnMonth.Value = Request.Form("hdnSMonth")
                hdnYear.Value = Request.Form("hdnSYear")
                hdnCategory.Value = Request.Form("hdnSCategory")
                hdnKeywords.Value = Request.Form("hdnSKeywords")
            End If
        Else
            hdnDay.Value = ""
            hdnMonth.Value = Month(Now)
            hdnYear.Value = Year(Now)
            hdnCategory.Value = "All"
        End If
        ' Criteria are built only when both month and year are set; otherwise strWhere stays empty
        ' and the procedure gets an empty criteria string.
        If hdnMonth.Value <> "" And hdnYear.Value <> "" Then
            strWhere = Get_SearchCriteria()
        End If

        ' Page size defaults to 10 and a numeric setting is kept within 1 to 200, so 0 becomes 10,
        ' 500 becomes 200 and a non-numeric value leaves 10.
        intPageSize = 10
        If IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("PageSize")) Then
            intPageSize = System.Configuration.ConfigurationSettings.AppSettings("PageSize")
            If intPageSize < 1 Then
                intPageSize = 10
            End If
            If intPageSize > 200 Then
                intPageSize = 200
            End If
        End If
        ' On first load the sort comes from the SortBy query string if it is numeric; with nothing
        ' stored, -1 is used, meaning sort column 1 in descending order.
        If Page.IsPostBack = False Then
            If IsNumeric(Request.QueryString("SortBy")) = True Then
                hdnSortBy.Value = CInt(Request.QueryString("SortBy"))
            End If
            If hdnSortBy.Value = "" Then
                intSort = -1
            Else
                intSort = hdnSortBy.Value
            End If
            Show_Events_By_Page(intSort, strWhere)
        Else
            ' On postback the new page is the text box value plus the direction in hdnDir; for
            ' example page 3 with hdnDir -1 gives page 2. The result is then held between 1 and
            ' the page count stored by the previous render.
            intSort = hdnSortBy.Value
            intMaxPages = hdnMaxPages.Value
            If Not IsNumeric(txtPageNum.Value) Then txtPageNum.Value = 1
            intPageNum = txtPageNum.Value
            If IsNumeric(hdnDir.Value) Then
                intDirection = hdnDir.Value
            End If
            intPageNum = txtPageNum.Value + intDirection
            If intPageNum < 1 Then
                intPageNum = 1
            End If
            If intPageNum > intMaxPages Then
                intPageNum = intMaxPages
            End If
            ' Deletion runs before the query so the page that is shown no longer lists the removed
            ' rows.
            If hdnDelete.Value = 1 Then
                Delete_Events()
            End If
            Show_Events_By_Page(intSort, strWhere)
        End If
        lblPageNum.Text = intPageNum.ToString()
        ' The page count is worked out after the query has filled intTotalRecords; for example 23
        ' records at 10 per page gives 2.3, which rounds up to 3 pages.
        intMaxPages = Math.Ceiling(intTotalRecords / intPageSize)
        lblNumPages.Text = intMaxPages.ToString()
        lblNumRecords.Text = intTotalRecords.ToString()
        txtPageNum.Value = intPageNum.ToString()
        hdnMaxPages.Value = intMaxPages.ToString()
        ' Resetting the direction means a later postback that does not set hdnDir keeps the
        ' current page.
        hdnDir.Value = "0"
        Me.tblSysMsg.Visible = False
        ' Zero pages means nothing matched, so the message table is shown and the pager is hidden.
        If intMaxPages = 0 Then
            Me.tblSysMsg.Visible = True
            Me.lblSysMsg.Text = "&nbsp;No Records To Display"
            Me.tblPager.Visible = False
        End If
        Me.Page.DataBind()
    End Sub

    ''' <summary>
    ''' Builds the WHERE text from the hidden filter fields, using one of three date modes: a single
    ''' day, a whole month, or a whole year when the month value is 13. Category and keyword
    ''' conditions are then appended to it.
    ''' </summary>
    Public Function Get_SearchCriteria() As String
        Dim strKeywords As String = hdnKeywords.Value
        Dim strDate As String
        Dim strSearchDate As String

        Dim strMonth As String
        Dim intMonth As Integer
        Dim intYear As Integer
        Dim strYear As String
        Dim strCategory As String

        Dim strCriteria As String
        Dim strResult As String
        Dim strTempDate As String
        Dim arrTemp() As String

        strDate = hdnDay.Value
        intMonth = hdnMonth.Value
        intYear = hdnYear.Value
        strCategory = hdnCategory.Value

        ' A specific day is used only when a day is given and the month is not 13.
        If strDate <> "" And intMonth <> 13 Then
            strSearchDate = intYear & "-" & intMonth & "-" & strDate
        End If

        ' Passing the date through Year, Month and Day normalizes it, so a day of "05" becomes
        ' "5"; a day that does not exist in that month makes these calls throw.
        If strSearchDate <> "" Then
            intYear = Year(strSearchDate)
            intMonth = Month(strSearchDate)
            strDate = Day(strSearchDate)
            strSearchDate = intYear.ToString() & "-" & intMonth.ToString() & "-" & CInt(strDate).ToString()
            ' An event matches a day when it starts on or before that day and ends on or after it.
            strCriteria = "Where (DateDiff(d,EventStartDate,'" & strSearchDate & "') >= 0 And DateDiff(d,EventEndDate,'" & strSearchDate & "') <= 0) "
        ElseIf intMonth <> 13 Then

            ' Month mode matches events that span the first of the month, or that start or end
            ' within the month, so events crossing either month boundary are included.
            strTempDate = intYear & "-" & intMonth & "-01"
            ReDim arrTemp(5)
            arrTemp(0) = " Where ((DateDiff(d,EventStartDate,'" & strTempDate & "') >=0 And DateDiff(d,EventEndDate,'" & strTempDate & "') <=0 )"
            arrTemp(1) = " OR (Month(EventStartDate) = " & intMonth & " AND Year(EventStartDate) = " & intYear & ")"
            arrTemp(2) = " OR (Month(EventEndDate) = " & intMonth & " AND Year(EventEndDate) = " & intYear & ")) "
            strCriteria = arrTemp(0) & arrTemp(1) & arrTemp(2)
        Else
            ' Year mode matches events whose start year or end year equals the selected year.
            ReDim arrTemp(4)
            arrTemp(0) = " Where (Year(EventStartDate) = " & intYear
            arrTemp(1) = " Or Year(EventEndDate) = " & intYear & ") "
            strCriteria = arrTemp(0) & arrTemp(1)
        End If
        If strCategory <> "All" Then
            ' CInt makes the category a number before it is appended; a non-numeric category
            ' throws here.
            strCriteria &= " And tbl_EventCalendar.CategoryID = " & CInt(Trim(strCategory))
        End If
        If strKeywords <> "" Then
            strCriteria = strCriteria & "And " & GetKeywords(strKeywords)
        End If
        Return strCriteria
    End Function
    ''' <summary>
    ''' Returns a parenthesised OR of LIKE tests covering every space-separated word against each of
    ''' the title, summary and details fields. Single quotes are doubled first. For the input "a b"
    ''' the result is (EventTitle Like '%a%' Or EventTitle Like '%b%' Or EventSummary ... ), and so
    ''' on through EventDetails.
    ''' </summary>
    Public Function GetKeywords(ByVal Keywords As Object)
        Dim arrFields(3)
        Dim intCount As Integer = 0
        Dim i, j
        Dim strTempKeywords As String
        Dim strKeywords
        Dim strSQL

        ' Index 0 is left empty because the field loop below runs from 1 to 3.
        arrFields(1) = "EventTitle"
        arrFields(2) = "EventSummary"
        arrFields(3) = "EventDetails"
        strTempKeywords = Replace(Keywords, "'", "''")
        strKeywords = Split(strTempKeywords, " ")
        strSQL = "("
        For j = 1 To 3
        For i = 0 To UBound(strKeywords)
            strSQL = strSQL & arrFields(j) & " Like '%" & strKeywords(i) & "%' "
            ' Inserts " Or " between the words of one field but not after the last word; a single
            ' word gets none.
            If Not (i = UBound(strKeywords)) And Not (UBound(strKeywords) = 0) Then
                strSQL = strSQL & " Or "

            End If
        Next

        ' Joins the three field groups with " Or ", with none after the third.
        If j <> 3 Then
            strSQL = strSQL & " Or "
        End If
        Next
        strSQL = strSQL & ") "
        Return strSQL

    End Function

    ''' <summary>
    ''' Builds an inline SELECT joined to the category table, appends any criteria, and puts SortBy
    ''' and OrderBy directly after ORDER BY. It then binds the DataSet table named "EventCalendar"
    ''' to the grid.
    ''' </summary>
    Public Function Show_Events(ByVal SortBy, ByVal OrderBy, ByVal Criterias)

        strSQL = "SELECT tbl_EventCalendar.EventID, tbl_EventCalendar.EventTitle, tbl_EventCalendar.EventStartDate, tbl_EventCalendar.EventEndDate, tbl_EventCalendar.EventContact, tbl_EventCalendar.EventPublish, tbl_EventCategory.CategoryTitle From tbl_EventCalendar INNER JOIN tbl_EventCategory ON tbl_EventCategory.CategoryID = tbl_EventCalendar.CategoryID "
        If Criterias <> "" Then
            strSQL = strSQL & Criterias
        End If
        strSQL = strSQL & " ORDER BY " & SortBy & OrderBy

        Dim objDataSet As DataSet
        objDataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        dgEventCalendar.DataSource = objDataSet.Tables("EventCalendar").DefaultView
        dgEventCalendar.DataBind()

    End Function

    Public Function Show_Events_By_Page(ByVal SortBy, ByVal Criterias)
        Dim dtEvents As DataSet
        Dim arrOrder(6, 2) As String
        Dim intCounter As Integer
        Dim intOrder As Integer
        Dim ParmArray() As SqlParameter
        Dim ParmReqCriteria As SqlParameter
        Dim ParmSortBy As SqlParameter
        Dim ParmSortOrder As SqlParameter
        Dim ParmCurrentPage As SqlParameter
        Dim ParmPageSize As SqlParameter
        Dim ParmTotalRecords As SqlParameter
        Dim strOrder As String
        Dim strImage As String
        Dim arrImage(6) As String

        ReDim ParmArray(5)
        ParmReqCriteria = New SqlParameter("@ReqCriteria", Criterias)
        ParmArray(0) = ParmReqCriteria
        ParmSortBy = New SqlParameter("@SortBy", Math.Abs(SortBy))
        ParmArray(1) = ParmSortBy
        ' The signed sort code is stored so the next postback sorts the same way.
        hdnSortBy.Value = SortBy
        If SortBy < 1 Then
            ParmSortOrder = New SqlParameter("@SortOrder", -1)
        Else
            ParmSortOrder = New SqlParameter("@SortOrder", 1)
        End If
        ParmArray(2) = ParmSortOrder
        ParmCurrentPage = New SqlParameter("@CurrentPage", intPageNum)
        ParmArray(3) = ParmCurrentPage
        ParmPageSize = New SqlParameter("@PageSize", intPageSize)
        ParmArray(4) = ParmPageSize
        ' @TotalRecords is an output parameter, and its value is read from index 5 after the
        ' procedure runs; Page_Load needs it to compute the page count.
        ParmTotalRecords = New SqlParameter("@TotalRecords", intTotalRecords)
        ParmTotalRecords.Direction = ParameterDirection.Output
        ParmArray(5) = ParmTotalRecords


        dtEvents = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_Get_Events_By_Page", ParmArray)
        intTotalRecords = ParmArray(5).Value
        dgEventCalendar.DataSource = dtEvents.Tables(0).DefaultView
        dgEventCalendar.DataBind()
        ' The header for the active column carries the negated code, so clicking it reverses the
        ' direction, while every other header carries its own positive number. For example, with
        ' SortBy 4 the Start Date link calls cmdSort(-4) and shows the ascending image, and the
        ' others call cmdSort(1), cmdSort(2) and so on.
        For intCounter = 1 To 6
            If intCounter = Math.Abs(SortBy) Then
                intOrder = SortBy * -1
                If SortBy < 1 Then
                    strImage = "<img src=""../../images/descending.gif"">"
                Else
                    strImage = "<img src=""../../images/ascending.gif"">"
                End If
            Else
                intOrder = intCounter
                strImage = ""
            End If
            arrOrder(intCounter, 1) = intOrder
            arrOrder(intCounter, 2) = strOrder
            arrImage(intCounter) = strImage
        Next

        ' Grid columns 2 to 7 map to sort codes 1 to 6, and column 8 triggers deletion rather than
        ' sorting.
        dgEventCalendar.Columns(2).HeaderText = "<a href='javascript:cmdSort(" & arrOrder(1, 1) & ");' class='bold1' style='text-decoration:none' title='Click to sort'>EventID</a>&nbsp;<span class='footer1'>" & arrOrder(1, 2) & "</span>" & arrImage(1)
        dgEventCalendar.Columns(3).HeaderText = "<a href='javascript:cmdSort(" & arrOrder(2, 1) & ");' class='bold1' style='text-decoration:none' title='Click to sort'>Event Title</a>&nbsp;<span class='footer1'>" & arrOrder(2, 2) & "</span>" & arrImage(2)
        dgEventCalendar.Columns(4).HeaderText = "<a href='javascript:cmdSort(" & arrOrder(3, 1) & ");' class='bold1' style='text-decoration:none' title='Click to sort'>Event Category</a>&nbsp;<span class='footer1'>" & arrOrder(3, 2) & "</span>" & arrImage(3)
        dgEventCalendar.Columns(5).HeaderText = "<a href='javascript:cmdSort(" & arrOrder(4, 1) & ");' class='bold1' style='text-decoration:none' title='Click to sort'>Start Date</a>&nbsp;<span class='footer1'>" & arrOrder(4, 2) & "</span>" & arrImage(4)
        dgEventCalendar.Columns(6).HeaderText = "<a href='javascript:cmdSort(" & arrOrder(5, 1) & ");' class='bold1' style='text-decoration:none' title='Click to sort'>End Date</a>&nbsp;<span class='footer1'>" & arrOrder(5, 2) & "</span>" & arrImage(5)
        dgEventCalendar.Columns(7).HeaderText = "<a href='javascript:cmdSort(" & arrOrder(6, 1) & ");' class='bold1' style='text-decoration:none' title='Click to sort'>Published</a>&nbsp;<span class='footer1'>" & arrOrder(5, 2) & "</span>" & arrImage(6)
        dgEventCalendar.Columns(8).HeaderText = "<a href='javascript:cmdDelete();' class='bold1' style='text-decoration:none' title='Click to archive'>Delete</a>"


    End Function


    ''' <summary>
    ''' Formats each data row, leaving header, footer and other item types untouched. For each row
    ''' it sets the edit flag, enables the delete box, and fills in the client handlers, short
    ''' dates, publish icon, shortened title and category, and attachment icon.
    ''' </summary>
    Public Sub Check_Events(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim objRowView As DataRowView
            Dim objFormat As DateFormat = New DateFormat()
            Dim intCanEdit As Integer
            Dim imgEdit As System.Web.UI.WebControls.Image
            Dim strTempTitle As String
            Dim strTempCategory As String
            Dim chkDelete As CheckBox
            Dim lblEventID As Label
            Dim lblStartDate As Label
            Dim lblEndDate As Label
            Dim lblStatus As Label
            Dim lblTitle As Label
            Dim lblCategory As Label
            Dim ltrAttach As Literal

            objRowView = objArgs.Item.DataItem()
            objFormat.Region = intRegion
            intCanEdit = 0
            imgEdit = objArgs.Item.FindControl("imgEdit")
            chkDelete = objArgs.Item.FindControl("chkDelete")
            lblEventID = objArgs.Item.FindControl("lblEventID")
            lblStartDate = objArgs.Item.FindControl("lblStartDate")
            lblEndDate = objArgs.Item.FindControl("lblEndDate")
            lblStatus = objArgs.Item.FindControl("lblStatus")
            lblTitle = objArgs.Item.FindControl("lblTitle")
            lblCategory = objArgs.Item.FindControl("lblCategory")
            ltrAttach = objArgs.Item.FindControl("ltrAttach")
            ' A row is editable when its UserName equals the session user's Username, or when the
            ' ADMIN2 session flag is True.
            If IsDBNull(objRowView("UserName")) = False Then
                If objRowView("UserName") = Session("ERS_USER").Username Then
                    intCanEdit = 1
                End If
            End If
            If Session("ADMIN2") = True Then
                intCanEdit = 1
            End If
            'Only events the user may edit, or that have no owner, can be ticked for deletion
            chkDelete.Enabled = (intCanEdit = 1 Or IsDBNull(objRowView("UserName")))
            objArgs.Item.Attributes("onMouseOver") = "this.style.cursor='default'"
            ' The client handlers receive the event ID together with the edit flag, as 0 or 1.
            objArgs.Item.Attributes("onClick") = "cmdRecordClick(this, '" & objRowView("EventID") & "', '" & intCanEdit & "')"
            objArgs.Item.Attributes("ondblClick") = "cmdEditEvents('" & objRowView("EventID") & "', '" & intCanEdit & "')"
            If IsDBNull(objRowView("EventID")) = False Then
                Dim strID As String = objRowView("EventID")
                lblEventID.Text = strID
                Dim strTempID As String = "cmdViewEvents('" & strID & "');"
                imgEdit.Attributes.Add("onMouseOver", "this.style.cursor='hand'")
                imgEdit.Attributes.Add("onClick", strTempID)
                ' Dates are formatted by DateFormat using the configured region value.
                lblStartDate.Text = objFormat.DisplayShortFormat(objRowView("EventStartDate"))
                lblEndDate.Text = objFormat.DisplayShortFormat(objRowView("EventEndDate"))
                If objRowView("EventPublish") = True Then
                    lblStatus.Text = "<img src=""../../images/true1.gif"">"
                Else
                    lblStatus.Text = "<img src=""../../images/false1.gif"">"
                End If
                ' The title is cut to 33 characters and trimmed; if the cut is a full 33
                ' characters and contains a space, it is cut again after the last space so no word
                ' is split. " ..." is then added when the trimmed original is longer than 33
                ' characters.
                strTempTitle = Trim(Mid(objRowView("EventTitle"), 1, 33))
                If Len(strTempTitle) = 33 And InStr(strTempTitle, " ") > 0 Then
                    strTempTitle = Mid(strTempTitle, 1, InStrRev(strTempTitle, " ", -1, CompareMethod.Text))
                End If
                If Len(Trim(objRowView("EventTitle"))) > 33 Then
                    strTempTitle &= " ..."
                End If
                ' The category follows the same rule with an 18-character limit and a " ... "
                ' suffix.
                strTempCategory = Trim(Mid(objRowView("CategoryTitle"), 1, 18))
                If Len(strTempCategory) = 18 And InStr(strTempCategory, " ") > 0 Then
                    strTempCategory = Mid(strTempCategory, 1, InStrRev(strTempCategory, " ", -1, CompareMethod.Text))
                End If
                If Len(Trim(objRowView("CategoryTitle"))) > 18 Then
                    strTempCategory &= " ... "
                End If
                ' Encoding happens after truncation, so the length limits count raw characters,
                ' not HTML entities.
                lblTitle.Text = Server.HtmlEncode(strTempTitle)
                lblCategory.Text = Server.HtmlEncode(strTempCategory)

                ' The attachment icon appears only when EventFile1 is neither null nor empty.
                If IsDBNull(objRowView("EventFile1")) = False Then
                    If objRowView("EventFile1") <> "" Then
                        ltrAttach.Text = "<img src=""../../images/image.gif"" width=""22"" height=""22"" align=""center"" hspace=""0"" vspace=""0"" border=""0"">"
                    End If
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Walks the grid rows as they were restored on postback, keeping an index counter in step with
    ''' the For Each loop. Each row whose delete box is both checked and enabled is deleted by the
    ''' EventID taken from its label, using a parameterized command. It must run before
    ''' Show_Events_By_Page rebinds the grid, because rebinding replaces the rows it reads.
    ''' </summary>
    Public Sub Delete_Events()
        Dim objItem As DataGridItem
        Dim intRows As Integer
        Dim chkDelete As CheckBox
        Dim lblEventID As Label
        Dim intCounter As Integer = 0

        For Each objItem In dgEventCalendar.Items
            chkDelete = dgEventCalendar.Items(intCounter).FindControl("chkDelete")
            lblEventID = dgEventCalendar.Items(intCounter).FindControl("lblEventID")
            If chkDelete.Checked = True And chkDelete.Enabled = True Then
                strSQL = "Delete From tbl_EventCalendar Where EventID = @EventID"
                intRows = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, New SqlParameter("@EventID", lblEventID.Text))
            End If
            intCounter = intCounter + 1
        Next
        ' The flag is cleared so the next postback does not repeat the deletion.
        hdnDelete.Value = 0
    End Sub

End Class
