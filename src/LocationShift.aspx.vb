Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data

Public Class LocationShift
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private intRegion As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))
    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")

    Private strSQL As String
    Public intLocationID As Integer = 0
    Public intSortBy As Integer = 1

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        ' Check the user has logged in
        If IsNothing(Session("ERS_USER")) Then
            Response.Redirect("denied.aspx?ErrorID=1001")
        ' Ensure the user is an administrator
        ElseIf Not Session("ERS_USER").UserType = UserType.Admin And Not Session("ERS_USER").UserType = UserType.SuperUser Then
            Response.Redirect("denied.aspx")
        End If

        If Not Page.IsPostBack Then
            '** Populate page with current details

            '** Get Query String parameters
            If IsNumeric(Request.QueryString("SortBy")) Then
                intSortBy = CInt(Request.QueryString("SortBy"))
                hdnSortBy.Value = CStr(intSortBy)
            End If
            If IsNumeric(Request.QueryString("LocationID")) Then
                intLocationID = CInt(Request.QueryString("LocationID"))
                hdnLocationID.Value = CStr(intLocationID)
                Call Show_LocationShift(intLocationID, intSortBy)
            End If

        ElseIf IsNumeric(hdnDelete.Value) AndAlso CInt(hdnDelete.Value) = 1 Then
            Call DeleteLocationShift()
            Call Show_LocationShift(CInt(hdnLocationID.Value), CInt(hdnSortBy.Value))
        End If

        Me.DataBind()
    End Sub
    Public Function DeleteLocationShift()

        If IsNumeric(hdnShiftID.Value) AndAlso IsNumeric(hdnWeekDay.Value) Then

            Dim intRetVal As Integer
            Dim intDayCount As Integer

            strSQL = "Select Count(fkShiftID) As NumRec From tbl_VERSDayShift Where fkShiftID = @ShiftID"
            Dim objResult As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlParameter("@ShiftID", hdnShiftID.Value))
            If objResult.Read Then
                intDayCount = objResult("NumRec")
            End If
            objResult.Close()
            objResult = Nothing

            strSQL = "Delete From tbl_VERSDayShift Where fkShiftID = @ShiftID AND WeekDay = @WeekDay"
            intRetVal = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, New SqlParameter("@ShiftID", hdnShiftID.Value), New SqlParameter("@WeekDay", hdnWeekDay.Value))

            If intDayCount = 1 Then
                ' Remove location shift details
                strSQL = "Delete From tbl_VERSLocationShift Where pkShiftID = @ShiftID"
                intRetVal = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, New SqlParameter("@ShiftID", hdnShiftID.Value))
            End If

            ' Disable delete option
            hdnShiftID.Value = ""
            hdnWeekDay.Value = ""

        End If

    End Function
    Public Function Show_LocationShift(ByVal LocationID As Integer, ByVal SortBy As Integer)

        ' Add parameters to list
        Dim arParams(2) As SqlParameter
        arParams(0) = New SqlParameter("@LocationID", LocationID)   ' Location Identifier
        arParams(1) = New SqlParameter("@SortBy", Math.Abs(SortBy)) ' Sort column index
        ' Sort order
        If SortBy < 0 Then
            arParams(2) = New SqlParameter("@SortOrder", -1)
        Else
            arParams(2) = New SqlParameter("@SortOrder", 1)
        End If

        Dim dsLocationShift As DataSet
        dsLocationShift = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_Get_LocationShift", arParams)

        ' Bind the Container to the DataSet
        dgLocationShift.DataSource = dsLocationShift.Tables(0).DefaultView
        dgLocationShift.DataBind()

        Dim ArColSortBy(6) As String
        Dim ArColImg(6) As String
        Dim I As Integer
        Dim intColSortBy As Integer
        For I = 1 To 6 ' Set up column headers
            If I = Math.Abs(SortBy) Then
                ' Set the column to have image and for reverse sort
                intColSortBy = SortBy * -1

                If SortBy < 1 Then
                    ArColImg(I) = "<img src=""images/descending.gif"">"
                Else
                    ArColImg(I) = "<img src=""images/ascending.gif"">"
                End If
            Else
                intColSortBy = I
                ArColImg(I) = ""
            End If

            ArColSortBy(I) = CStr(intColSortBy)
        Next

        ' Set the Header Text and onClick event
        Dim ArColHead(6) As String
        ArColHead(1) = "ShiftID"
        ArColHead(2) = "Day"
        ArColHead(3) = "Start Time"
        ArColHead(4) = "End Time"
        ArColHead(5) = "Min Staff"
        ArColHead(6) = "Max Staff"
        For I = 1 To 6 ' Make the header text into a link
            With dgLocationShift.Columns.Item(I - 1)
                .HeaderText = "<a " & _
                            " href=""javascript:CmdSort(" & ArColSortBy(I) & ");""" & _
                            " class=" & """" & "bold1" & """" & _
                            " style=" & """" & "text-decoration:none" & """" & _
                            "title=" & """" & "Click to sort" & """" & ">" & _
                                ArColHead(I) & _
                            "</a>&nbsp;" & ArColImg(I)
            End With
        Next
    End Function
    Sub CheckTemplate(ByVal objSender As Object, ByVal objArgs As System.Web.UI.WebControls.DataGridItemEventArgs)

        ' Appends Javascript event to Datagrid row
        If objArgs.Item.ItemType = ListItemType.Item Or _
              objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim drv As DataRowView = objArgs.Item.DataItem
            objArgs.Item.Attributes.Item("onclick") = "cmdRecordClick(this, " & drv("pkShiftID") & ");"
        End If
    End Sub


End Class
