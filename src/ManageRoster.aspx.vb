Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Creates a roster, or edits the one in the query's RosterID: its location, name and period,
''' saved through RosterDetails; then back to the roster list. Administrators only.
''' </summary>
Public Class ManageRoster
    Inherits System.Web.UI.Page
    Protected WithEvents hdnRosterID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents selLocation As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents txtRosterName As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtStartDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEndDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents lblMsg As System.Web.UI.WebControls.Label

    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    Private objDateFormat As New DateFormat

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If IsNothing(Session("ERS_USER")) Then
            Response.Redirect("denied.aspx?ErrorID=1001")
        ElseIf Session("ERS_USER").UserType <> UserType.Admin And Session("ERS_USER").UserType <> UserType.SuperUser Then
            Response.Redirect("denied.aspx")
        End If
        objDateFormat.Region = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))

        Dim objRoster As New RosterDetails
        If Not Page.IsPostBack Then
            Dim dr As SqlClient.SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, "Select pkLocationID, LocationName From tbl_VERSLocation Order By LocationName")
            Do While dr.Read()
                selLocation.Items.Add(New ListItem(CStr(dr("LocationName")), CStr(dr("pkLocationID"))))
            Loop
            dr.Close()

            If IsNumeric(Request.QueryString("RosterID")) Then
                objRoster.RosterID = CInt(Request.QueryString("RosterID"))
                If objRoster.GetRosterInfo() Then
                    hdnRosterID.Value = CStr(objRoster.RosterID)
                    selLocation.Value = CStr(objRoster.LocationID)
                    txtRosterName.Value = objRoster.RosterName
                    txtStartDate.Value = objDateFormat.DisplayShortFormat(objRoster.StartDate)
                    txtEndDate.Value = objDateFormat.DisplayShortFormat(objRoster.EndDate)
                End If
            End If
        Else
            Dim strStartDate As String = objDateFormat.CorrectFormat(txtStartDate.Value)
            Dim strEndDate As String = objDateFormat.CorrectFormat(txtEndDate.Value)
            ' A period that does not parse, or ends before it starts, is not saved.
            If strStartDate = "" OrElse strEndDate = "" OrElse CDate(strEndDate) < CDate(strStartDate) Then
                lblMsg.Text = "Enter a start date and an end date on or after it."
            Else
                objRoster.RosterID = Val(hdnRosterID.Value)
                objRoster.LocationID = CInt(selLocation.Value)
                objRoster.RosterName = txtRosterName.Value
                objRoster.StartDate = CDate(strStartDate)
                objRoster.EndDate = CDate(strEndDate)
                objRoster.SetRosterInfo()
                Response.Redirect("SystemRosters.aspx")
            End If
        End If
    End Sub

End Class
