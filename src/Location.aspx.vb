' Shows a paged, sortable grid of locations to Admin and SuperUser accounts and lets them flag
' rows as archived. Page_Load checks the session user and clamps the page size. It then reads the
' sort, page and direction state that the previous render left in hidden fields and the page box,
' and calls Show_Location_ByPage. That method runs a stored procedure for one page, binds the grid
' and builds its sort headers, while Bound_Locations fills each row as it binds. Page number and
' total record count are page-level fields shared across these methods, so the labels and page
' count at the end of Page_Load depend on the stored procedure having run first.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class Location
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' A posted value of 1 makes the postback save the archive checkboxes before the grid is
    ''' rebound; ArchiveRecords sets it back to 0.
    ''' </summary>
    Protected WithEvents hdnArchive As System.Web.UI.HtmlControls.HtmlInputHidden

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumPages As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumRecords As System.Web.UI.WebControls.Label
    Protected WithEvents dgLocation As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblSysMsg As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Holds the signed sort column carried between requests: the magnitude picks a column from 1
    ''' to 4 and a negative sign means descending.
    ''' </summary>
    Protected WithEvents hdnSortBy As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Page count from the previous render, used on postback to cap the requested page number.
    ''' </summary>
    Protected WithEvents hdnMaxPages As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' A step added to the typed page number on postback; Page_Load resets it to 0 after every
    ''' request.
    ''' </summary>
    Protected WithEvents hdnDir As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents tblPager As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents btnPrev As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtPageNum As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnNext As System.Web.UI.HtmlControls.HtmlInputButton

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Dim intRegion As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    Dim strSQL As String
    Dim intMaxPages As Integer = 0
    ''' <summary>
    ''' Page size from configuration, clamped in Page_Load to the range 1 to 200.
    ''' </summary>
    Dim intPageSize As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("PageSize"))
    ''' <summary>
    ''' Stays 1 on the first request; on postback it comes from the page box plus hdnDir, and it is
    ''' passed to the stored procedure as the current page.
    ''' </summary>
    Dim intPageNum As Integer = 1
    ''' <summary>
    ''' Filled from the stored procedure's output parameter and then used for the page count and
    ''' record label.
    ''' </summary>
    Dim intTotalRecords As Integer = 0
    Dim intDirection As Integer

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'User Security
        If IsNothing(Session("ERS_USER")) Then
            Response.Redirect("denied.aspx?ErrorID=1001")
        ElseIf Session("ERS_USER").UserType <> UserType.Admin And _
        Session("ERS_USER").UserType <> UserType.SuperUser Then
            Response.Redirect("denied.aspx")
        End If

        'check page size
        If intPageSize < 1 Then
            intPageSize = 10
        End If
        If intPageSize > 200 Then
            intPageSize = 200
        End If

        'User must log on to view this page
        If IsNothing(Session("ERS_USER")) Then
            Response.Redirect("denied.aspx?ErrorID=1001")
        End If

        Dim intSortBy As Integer

        If Not Page.IsPostBack Then

            ' On the first request, a numeric SortBy in the query string sets the sort; otherwise
            ' column 1 ascending is used.
            If IsNumeric(Request.QueryString("SortBy")) Then
                hdnSortBy.Value = CInt(Request.QueryString("SortBy"))
            End If

            If hdnSortBy.Value = "" Then
                intSortBy = 1
            Else
                intSortBy = CInt(hdnSortBy.Value)
            End If

            'Display
            Show_Location_ByPage(intSortBy)
        Else
            ' Archiving runs before Show_Location_ByPage rebinds the grid, because it reads the
            ' checkbox states from the rows restored from the postback; rebinding first would
            ' replace them.
            If IsNumeric(hdnArchive.Value) Then
                If CInt(hdnArchive.Value) = 1 Then
                    ArchiveRecords()
                End If
            End If
            intSortBy = CInt(hdnSortBy.Value)
            intMaxPages = CInt(hdnMaxPages.Value)
            If Not IsNumeric(txtPageNum.Value) Then txtPageNum.Value = 1
            intPageNum = CInt(txtPageNum.Value)
            If IsNumeric(hdnDir.Value) Then
                intDirection = CInt(hdnDir.Value)
            End If
            ' Example: page box 3 and hdnDir -1 give page 2, which is then clamped between 1 and
            ' the previous page count.
            intPageNum = CDbl(txtPageNum.Value) + intDirection
            If intPageNum < 1 Then
                intPageNum = 1
            End If
            If intPageNum > intMaxPages Then
                intPageNum = intMaxPages
            End If
            Show_Location_ByPage(intSortBy)
        End If
        lblPageNum.Text = intPageNum.ToString
        ' Example: 45 records with a page size of 10 give Math.Ceiling(4.5) = 5 pages.
        intMaxPages = CInt(Math.Ceiling(intTotalRecords / intPageSize))
        lblNumPages.Text = intMaxPages.ToString
        lblNumRecords.Text = intTotalRecords.ToString
        txtPageNum.Value = intPageNum.ToString
        hdnMaxPages.Value = intMaxPages.ToString
        ' Cleared so that a later postback without a page step stays on the same page.
        hdnDir.Value = "0"
        ' With no records there are no pages, so the pager table is hidden.
        If intMaxPages = 0 Then tblPager.Visible = False
        Page.DataBind()
        dgLocation.Attributes("style") = "border: none"
    End Sub


    ''' <summary>
    ''' Goes through every grid row and runs one UPDATE per row: checked rows get Archive = 1 and
    ''' unchecked rows get Archive = 0, so clearing a box un-archives that location. intCurRow
    ''' follows the For Each position to index the same item.
    ''' </summary>
    Function ArchiveRecords()
        ''' =====================================================================
        ''' = Procedure Name: ArchiveRecords   11/2002
        ''' = Arguments passed: None
        ''' = Returns: None
        ''' = Comments:  Function is called when the user clicks archive on the grid
        ''' =            Will set all rows to Archive = 0 the rows with checks will
        ''' =            be set to Archive = 1
        ''' =====================================================================
        Dim dgd As DataGridItem
        Dim intReturn As Integer
        Dim intCurRow As Integer = 0
        Dim chkArchive As CheckBox
        Dim hdnLocationID As HtmlInputHidden

        For Each dgd In dgLocation.Items

            'Find the rows for this item
            chkArchive = dgLocation.Items(intCurRow).FindControl("chkArchive")
            ' The hidden field holds the row's pkLocationID, which Bound_Locations wrote when the
            ' row was bound.
            hdnLocationID = dgLocation.Items(intCurRow).FindControl("hdnLocationID")

            If chkArchive.Checked = True Then

                'Set The Archive field to 1 for this row
                strSQL = "Update tbl_VERSLocation Set Archive = 1" & _
                    "Where pkLocationID = " & CInt(hdnLocationID.Value)

            Else

                'Set The Archive field to 0 for this row
                strSQL = "Update tbl_VERSLocation Set Archive = 0" & _
                    "Where pkLocationID = " & CInt(hdnLocationID.Value)

            End If
            'Execute the sql statement
            intReturn = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)

            'goto the next row
            intCurRow = intCurRow + 1

        Next

        'Reset the archive flag on the page
        hdnArchive.Value = 0

    End Function

    ''' <summary>
    ''' Fetches one page of locations through sp_Get_Locations_By_Page, passing the sort column
    ''' (Math.Abs of SortBy), the direction from the sign of SortBy, intPageNum and intPageSize. It
    ''' binds the result to the grid and rewrites the header links. The total count returns through
    ''' an output parameter.
    ''' </summary>
    Function Show_Location_ByPage(ByVal SortBy As Integer)
        ''' =====================================================================
        ''' = Procedure Name: Show_Location_ByPage   11/2002
        ''' = Arguments passed: Sort By this column
        ''' = Returns: None
        ''' = Comments:  Function is called when the user chooses to sort by one of the columns
        ''' =            or when the user changes the page number between pages
        ''' =====================================================================
        Dim myDataSet As DataSet
        Dim intLoopCount As Integer
        Dim arrColumns(4) As String
        Dim arrHDRColumns(4) As String
        Dim arrField(4) As String
        Dim strArrow As String
        Dim arrSortBy(4) As String
        Dim strReqCriteria As String = ""

        'Set up the Parameters to pass to the Stored Procedure

        Dim Params(5) As SqlParameter
        Params(0) = New SqlParameter("@ReqCriteria", strReqCriteria)
        Params(1) = New SqlParameter("@SortBy", Math.Abs(SortBy))
        ' Stores the signed value so the next postback keeps the same sort column and direction.
        hdnSortBy.Value = SortBy
        If SortBy < 0 Then
            Params(2) = New SqlParameter("@SortOrder", -1)
        Else
            Params(2) = New SqlParameter("@SortOrder", 1)
        End If
        Params(3) = New SqlParameter("@CurrentPage", intPageNum)
        Params(4) = New SqlParameter("@PageSize", intPageSize)
        Params(5) = New SqlParameter("@TotalRecords", intTotalRecords)
        ' The output value is read only after ExecuteDataset returns.
        Params(5).Direction = ParameterDirection.Output

        'Return the dataset form the SP
        myDataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_Get_Locations_By_Page", Params)

        intTotalRecords = Params(5).Value
        dgLocation.DataSource = myDataSet.Tables(0).DefaultView
        dgLocation.DataBind()
        ' lblSysMsg is shown only when the query matched no rows.
        If intTotalRecords = 0 Then
            lblSysMsg.Visible = True
        End If
        'Display the datagrid headings
        For intLoopCount = 1 To 4
            ' The sorted column's link carries the negated SortBy, so clicking it reverses the
            ' order; the other columns link to their own number, ascending. Example: SortBy = -2
            ' gives column 2 the link CmdSort(2) with a descending arrow, and column 1 gets
            ' CmdSort(1).
            If intLoopCount = Math.Abs(SortBy) Then
                arrSortBy(intLoopCount) = SortBy * -1
                ' Zero never reaches this branch from the loop, so only negative values show the
                ' descending arrow.
                If SortBy < 1 Then
                    strArrow = "<img src=""images/descending.gif"">"
                Else
                    strArrow = "<img src=""images/ascending.gif"">"
                End If
            Else
                arrSortBy(intLoopCount) = intLoopCount
                strArrow = ""
            End If
            arrColumns(intLoopCount) = arrSortBy(intLoopCount)
            arrHDRColumns(intLoopCount) = strArrow
        Next
        arrField(1) = "Location"
        arrField(2) = "Street"
        arrField(3) = "Suburb"
        arrField(4) = "Phone"
        For intLoopCount = 1 To 4
            ' Grid columns 0 to 3 take fields 1 to 4, because the arrays are indexed from 1.
            dgLocation.Columns(intLoopCount - 1).HeaderText = "<a  href=""javascript:CmdSort(" & arrColumns(intLoopCount) & ");" & """ class=""bold1"" style=""text-decoration:none""" & "title=""" & "Click to sort" & """>" & arrField(intLoopCount) & "</a>&nbsp;" & arrHDRColumns(intLoopCount)
        Next
        ' The fifth column's header calls the client-side archive command rather than a sort.
        dgLocation.Columns(4).HeaderText = "<a  href=""javascript:CmdArchive();"" class=""bold1"" style=""text-decoration:none""" & "title=""" & "Click to archive selected records" & """>" & "Archive" & "</a>"

    End Function


    ''' <summary>
    ''' Runs for each bound grid item but only fills data rows, skipping header and footer. It sets
    ''' the row's click handler with pkLocationID and writes the ID into the hidden field that
    ''' ArchiveRecords reads. Archived rows are highlighted and their box is pre-checked, so they
    ''' stay archived unless the user clears the box.
    ''' </summary>
    Public Sub Bound_Locations(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)

        'check the item to see if its the header, footer, a special item, or a regular row.
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim drvLocation As DataRowView = CType(objArgs.Item.DataItem, DataRowView)

            Dim lblLocation As Label = CType(objArgs.Item.FindControl("lblLocation"), Label)
            Dim lblStreet As Label = CType(objArgs.Item.FindControl("lblStreet"), Label)
            Dim lblSuburb As Label = CType(objArgs.Item.FindControl("lblSuburb"), Label)
            Dim lblPhone As Label = CType(objArgs.Item.FindControl("lblPhone"), Label)
            Dim hdnLocationID As HtmlInputHidden = CType(objArgs.Item.FindControl("hdnLocationID"), HtmlInputHidden)
            Dim chkArchive As CheckBox = CType(objArgs.Item.FindControl("chkArchive"), CheckBox)

            objArgs.Item.Attributes("style") = "cursor:default"
            objArgs.Item.Attributes("onclick") = "CmdRecordClick(this);CmdEditLocation('" & drvLocation("pkLocationID").ToString() & "');"
            objArgs.Item.Attributes("title") = "Click To Edit Location"
            'Set up color if record has been archived
            If IsDBNull(drvLocation("Archive")) = False Then
                If CBool(drvLocation("Archive")) Then
                    objArgs.Item.Attributes("style") = "cursor:default;color:#FFFFFF;background-color:#007962"
                    chkArchive.Checked = True
                End If
            End If
            hdnLocationID.Value = drvLocation("pkLocationID").ToString()
            ' The values are HTML-encoded so stored text is shown as text rather than read as
            ' markup.
            lblLocation.Text = Server.HtmlEncode(drvLocation("LocationName").ToString())
            ' For a null address, city or phone, the label keeps its template text.
            If IsDBNull(drvLocation("Address1")) = False Then
                lblStreet.Text = Server.HtmlEncode(drvLocation("Address1").ToString())
            End If
            If IsDBNull(drvLocation("City")) = False Then
                lblSuburb.Text = Server.HtmlEncode(drvLocation("City").ToString())
            End If
            If IsDBNull(drvLocation("Phone1")) = False Then
                lblPhone.Text = Server.HtmlEncode(drvLocation("Phone1").ToString())
            End If
        End If
    End Sub

End Class
