Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data
Imports System.Math
Imports System.Convert
Imports System.web.mail

Public Class user_list
   Inherits System.Web.UI.Page

   Private strSQL As String
   Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
   Private oSecurityCheck As New SecurityCheck

#Region " Web Form Designer Generated Code "

   'This call is required by the Web Form Designer.
   <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

   End Sub

   Protected WithEvents dgUsers As System.Web.UI.WebControls.DataGrid

   Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
      'CODEGEN: This method call is required by the Web Form Designer
      'Do not modify it using the code editor.
      InitializeComponent()
   End Sub

#End Region

   Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

      ' The list is bound on the first visit, and again on any post carrying a numeric del value.
      ' Other postbacks leave the grid as it was.
      If Page.IsPostBack = False Or IsNumeric(Request.Form("del")) Then

         ' A user is removed only by this page's own form post (cmdDelete), never by a link.
         If Page.IsPostBack And IsNumeric(Request.Form("del")) Then
            If CType(Request.Form("del"), Integer) = 1 Then
               If IsNumeric(Request.Form("userid")) Then
                  ' The delete needs every condition to hold: del equal to 1, a numeric userid, a
                  ' passing security check and administrator rights.
                  If oSecurityCheck.RunCheck() = True Then
                     If oSecurityCheck.IsAdministrator() = True Then
                        Delete_SystemUser(CType(Request.Form("userid"), Integer))
                     End If
                  End If
               End If
            End If
         End If

         ' The list is rebound after any delete, so the removed user disappears from the grid.
         Set_SystemUsers()
      End If

   End Sub

   Public Function Delete_SystemUser(ByVal intUserID As Integer)

      Dim intRowsAffected As Integer
      ' The ID arrives as an Integer, so only a number enters the statement.
      Dim strDeleteUser As String = "DELETE FROM tbl_VERSUsers WHERE UserID = " & intUserID

      intRowsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strDeleteUser)

   End Function

   Public Function Set_SystemUsers()

      ' Lists all users ordered by last name.
      strSQL = "SELECT UserID, Username, FirstName, LastName " & _
               "FROM tbl_VERSUsers ORDER BY LastName"

      Dim dsTemp As DataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

      dgUsers.DataSource = dsTemp.Tables(0).DefaultView
      dgUsers.DataBind()

   End Function

   Public Sub CheckUser(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)

      If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then

         Dim drView As DataRowView = CType(objArgs.Item.DataItem, DataRowView)
         Dim lblUserFullName As Label = CType(objArgs.Item.FindControl("lblUserFullName"), Label)

         ' A null UserID leaves 0 in the row's click handler.
         Dim UserID As Integer = 0
         Dim strUserName As String = ""

         If IsDBNull(drView("UserID")) = False Then
            UserID = CType(drView("UserID"), Integer)
         End If

         ' The name is shown as "Last, First".
         strUserName = "" & drView("LastName") & ", " & drView("FirstName")

         ' The name is encoded twice for its two destinations: as a JavaScript string literal for
         ' the onclick call and as HTML for the label.
         Dim strUserParsed As String = System.Web.HttpUtility.JavaScriptStringEncode(strUserName)

         lblUserFullName.Text = Server.HtmlEncode(strUserName)

         ' Clicking a row passes its user ID and name to the client-side cmdSelect.
         objArgs.Item.Attributes("onclick") = "cmdSelect(this, '" & UserID.ToString & "', '" & strUserParsed & "');"

      End If

   End Sub

End Class
