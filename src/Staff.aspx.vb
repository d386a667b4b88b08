#Region " System Namespaces "
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.ApplicationBlocks.Data
#End Region

''' <summary>
''' Sort, page number and page count are carried between requests in hidden fields and txtPageNum,
''' because the page fields start fresh on every request.
''' </summary>
Public Class Staff
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents hdnArchive As System.Web.UI.HtmlControls.HtmlInputHidden

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub
#End Region

    Private intRegion As Integer = ConfigurationSettings.AppSettings("Region")
    Private strConnect As String = ConfigurationSettings.AppSettings("ERSDSN")
    Private strSQL As String
    Private intMaxPages As Integer = 0 'Max # of pages
    Private intPageSize As Integer = ConfigurationSettings.AppSettings("PageSize") 'Records Per Page
    Private intPageNum As Integer = 1 'Show Page 1
    Private intTotalRecords As Integer = 0 'Initialise to Zero
    Private intDirection As Integer 'Direction to navigate pages
    Private blnAdmin As Boolean = False 'Is Admin
    Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumPages As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumRecords As System.Web.UI.WebControls.Label
    Protected WithEvents dgStaff As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblSysMsg As System.Web.UI.WebControls.Label
    Protected WithEvents hdnSortBy As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnMaxPages As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnDir As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents tblPager As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents btnPrev As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtPageNum As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnNext As System.Web.UI.HtmlControls.HtmlInputButton

    ''' <summary>
    ''' Archiving runs before the refetch so the shown page reflects it, and the page count is only
    ''' worked out after Show_Staff_ByPage has set intTotalRecords.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim intSort As Integer

        'Ensure valid page size
        If intPageSize < 1 Then
            intPageSize = 10
        End If
        If intPageSize > 200 Then
            intPageSize = 200
        End If

        ' UserType 1 or 2 marks an administrator. The flag must be set before ArchiveRecords and
        ' Show_Staff_ByPage, which both depend on it.
        If IsNothing(Session.Item("ERS_USER")) Then
            Response.Redirect("denied.aspx?ErrorID=1001")
        ElseIf Session.Item("ERS_USER").UserType = UserType.Admin Or Session.Item("ERS_USER").UserType = UserType.SuperUser Then
            blnAdmin = True
        End If

        'If this is the first time we are browsing the page
        If Not Page.IsPostBack Then
            'Sort by hdnSortBy from the url
            If IsNumeric(Request.QueryString("SortBy")) Then hdnSortBy.Value = CType(Request.QueryString("SortBy"), Integer)
            ' With no sort in the query string or hidden field, the list sorts by column 1
            ' ascending.
            If hdnSortBy.Value = "" Then 'If Not set yet, set to zero
                intSort = 1
            Else
                intSort = CType(hdnSortBy.Value, Integer)
            End If

            'Show this page
            Show_Staff_ByPage(intSort)

        Else 'if not the first time, we are fetching a new page

            ' The grid still holds the previous page's rows at this point, so the checkboxes match
            ' the records the user saw.
            If IsNumeric(hdnArchive.Value) Then
                If CType(hdnArchive.Value, Integer) = 1 AndAlso blnAdmin Then
                    'Update ArchiveField
                    ArchiveRecords()
                End If
            End If

            intSort = CType(hdnSortBy.Value, Integer)     'Current SortBy
            intMaxPages = CType(hdnMaxPages.Value, Integer)   'Current Max Records
            If Not IsNumeric(txtPageNum.Value) Then txtPageNum.Value = 1
            intPageNum = CType(txtPageNum.Value, Integer) 'Current Page Number
            If IsNumeric(hdnDir.Value) Then intDirection = CType(hdnDir.Value, Integer) 'Current Direction
            ' The new page is the current page plus the direction, so page 3 with direction 1
            ' gives 4. It is then kept within 1 and the previous request's page count.
            intPageNum = CType(txtPageNum.Value, Double) + intDirection  'Set new Page Number
            If intPageNum > intMaxPages Then intPageNum = intMaxPages   'Ensure Within Range
            If intPageNum < 1 Then intPageNum = 1  'Ensure > 0
            Show_Staff_ByPage(intSort) 'Show new Page
        End If

        lblPageNum.Text = intPageNum.ToString()    'Assign Current Page Number to Label
        ' For example 45 records at 20 per page gives 3 pages. Page size is at least 1 here.
        intMaxPages = Math.Ceiling(intTotalRecords / intPageSize)   'Calculate Number of Pages from Total Records and Page Size
        lblNumPages.Text = intMaxPages.ToString()  'Show number of Pages
        lblNumRecords.Text = intTotalRecords.ToString() 'Show number of records on Label
        txtPageNum.Value = intPageNum.ToString()   'Store CurrentPageNumber in TextBox
        hdnMaxPages.Value = intMaxPages.ToString() 'Store Maximum Page Number (=intMaxPages) in HiddenField
        ' Resetting the direction means a postback not made by Prev or Next stays on the same
        ' page.
        hdnDir.Value = "0"                         'Reset PageDirection to 0

        If intMaxPages = 0 Then 'If Number of records is zero, hide the datagrid and show 'No Records Found'
            tblPager.Visible = False   'Hide Pager labels, will show them again when number of records > 0
        End If

        Page.DataBind()

        'Remove border from the datagrid
        dgStaff.Attributes("style") = "border: none"

    End Sub
    Function ArchiveRecords()
        Dim i As Integer = 0
        Dim chkArchive As CheckBox
        Dim hdnStaffID As HtmlInputHidden
        Dim dtgItem As DataGridItem
        Dim intAffected As Integer

        ' i follows the For Each position so Items(i) is the current row. Every row is written, so
        ' an unchecked row is set back to Archive = 0.
        For Each dtgItem In dgStaff.Items
            chkArchive = dgStaff.Items(i).FindControl("chkArchive")
            hdnStaffID = dgStaff.Items(i).FindControl("hdnStaffID")
            If chkArchive.Checked Then
                strSQL = "Update tbl_VERSStaffMember Set Archive = 1" & _
                         "Where pkStaffID = " & CType(hdnStaffID.Value, Integer)
            Else
                strSQL = "Update tbl_VERSStaffMember Set Archive = 0" & _
                         "Where pkStaffID = " & CType(hdnStaffID.Value, Integer)
            End If

            intAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)
            i += 1
        Next

        ' Clearing the flag stops later postbacks from repeating the update.
        hdnArchive.Value = 0

    End Function
    ''' <summary>
    ''' The sign of SortBy gives the direction (negative is descending) and its absolute value picks
    ''' the column, 1 to 6.
    ''' </summary>
    Function Show_Staff_ByPage(ByVal SortBy As Integer)
        Dim intLoop As Integer
        Dim intSortBy As Integer
        Dim strSortImg As String
        Dim arrSortBy(6), arrSortImg(6), arrHeader(6) As String
        Dim ds As DataSet
        Dim sqlParams(5) As SqlParameter
        Dim strWhere As String = ""

        ' Only non-administrators get this filter, so archived staff are left out of both the rows
        ' and the total.
        If Not blnAdmin Then strWhere = " Where Archive <> 1"
        sqlParams(0) = New SqlParameter("@ReqCriteria", strWhere)
        sqlParams(1) = New SqlParameter("@SortBy", Math.Abs(SortBy))
        hdnSortBy.Value = SortBy
        If SortBy < 1 Then
            sqlParams(2) = New SqlParameter("@SortOrder", -1)
        Else
            sqlParams(2) = New SqlParameter("@SortOrder", 1)
        End If
        sqlParams(3) = New SqlParameter("@CurrentPage", intPageNum)
        sqlParams(4) = New SqlParameter("@PageSize", intPageSize)
        sqlParams(5) = New SqlParameter("@TotalRecords", intTotalRecords)
        sqlParams(5).Direction = ParameterDirection.Output
        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_Get_Staffs_By_Page", sqlParams)
        ' TotalRecords is an output parameter and holds its value only after the procedure has
        ' run.
        intTotalRecords = sqlParams(5).Value
        dgStaff.DataSource = ds.Tables(0).DefaultView
        dgStaff.DataBind()


        If intTotalRecords = 0 Then
            lblSysMsg.Visible = True
        End If

        'loop through the columns and determine which column we sorting by
        For intLoop = 1 To 6
            ' The sorted column's link carries the negated value so a second click reverses it.
            ' For example SortBy 2 makes the Last Name link sort by -2, while other columns sort
            ' ascending.
            If intLoop = Math.Abs(SortBy) Then
                intSortBy = SortBy * -1
                If SortBy < 1 Then
                    strSortImg = "<img src=""images/descending.gif"">"
                Else
                    strSortImg = "<img src=""images/ascending.gif"">"
                End If
            Else
                intSortBy = intLoop
                strSortImg = ""
            End If

            arrSortBy(intLoop) = intSortBy.ToString
            arrSortImg(intLoop) = strSortImg
        Next


        arrHeader(1) = "First Name"
        arrHeader(2) = "Last Name"
        arrHeader(3) = "Level"
        arrHeader(4) = "Team Leader"
        arrHeader(5) = "Coordinator"
        arrHeader(6) = "Casual"

        For intLoop = 1 To 6
            ' Grid columns 0 to 5 match array entries 1 to 6. Column 6 is the archive column.
            With dgStaff.Columns(intLoop - 1)
                .HeaderText = "<a  href=""javascript:CmdSort(" & arrSortBy(intLoop) & ");"" class=""bold1"" style=""text-decoration:none""title=""Click to sort"">" & arrHeader(intLoop) & "</a>" & "&nbsp;" & arrSortImg(intLoop)
            End With
        Next

        dgStaff.Columns(6).HeaderText = "<a  href=""javascript:CmdArchive();"" class=""bold1"" style=""text-decoration:none""" & _
        "title=""Click to archive selected records"">Archive</a>"
        'hide archive checkbox if not a supervisor
        If blnAdmin = False Then
            ' Page_Load also checks blnAdmin before archiving, so the update does not depend on
            ' this column being hidden.
            dgStaff.Columns(6).Visible = False
        End If

    End Function
    Sub Bound_Staff(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        ' Header, footer and pager items carry no data row and are skipped.
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim drv As DataRowView = CType(objArgs.Item.DataItem, DataRowView)
            Dim lblLevel As Label = objArgs.Item.FindControl("lblLevel")
            Dim lblFirstName As Label = objArgs.Item.FindControl("lblFirstName")
            Dim lblLastName As Label = objArgs.Item.FindControl("lblLastName")
            Dim imgTeamLeader As HtmlImage = objArgs.Item.FindControl("imgTeamLeader")
            Dim imgCoordinator As HtmlImage = objArgs.Item.FindControl("imgCoordinator")
            Dim imgCasual As HtmlImage = objArgs.Item.FindControl("imgCasual")
            Dim hdnStaffID As HtmlInputHidden = objArgs.Item.FindControl("hdnStaffID")
            Dim chkArchive As CheckBox = objArgs.Item.FindControl("chkArchive")


            objArgs.Item.Attributes("style") = "cursor:default"
            objArgs.Item.Attributes("onclick") = "CmdRecordClick(this);CmdEditStaff('" + drv("pkStaffID").ToString + "');"
            objArgs.Item.Attributes("title") = "Click To Edit Staff"

            lblFirstName.Text = Server.HtmlEncode(drv("FirstName").ToString)
            lblLastName.Text = Server.HtmlEncode(drv("LastName").ToString)
            hdnStaffID.Value = drv("pkStaffID").ToString
            ' A null flag is treated as false, which leaves the checkbox clear and the default
            ' image.
            If Not IsDBNull(drv("Archive")) Then
                If drv("Archive") Then
                    ' Archived rows are highlighted and pre-checked, so they stay archived unless
                    ' the box is cleared.
                    objArgs.Item.Attributes("style") = "cursor:default;color:#FFFFFF;background-color:#007962"
                    chkArchive.Checked = True
                End If
            End If
            If Not IsDBNull(drv("AccessLevel")) Then lblLevel.Text = drv("AccessLevel")
            If Not IsDBNull(drv("IsSupervisor")) Then
                If drv("IsSupervisor") Then imgTeamLeader.Src = "images/true1.gif"

            End If
            If Not IsDBNull(drv("IsCoordinator")) Then
                If drv("IsCoordinator") Then imgCoordinator.Src = "images/true1.gif"

            End If
            If Not IsDBNull(drv("Casual")) Then
                If drv("Casual") Then imgCasual.Src = "images/true1.gif"

            End If
        End If
    End Sub

End Class
