' Lists, adds, edits and deletes the rows of tbl_VERSAbsenceType for a logged-in admin user. On
' the first GET, Page_Load reads an optional numeric AbsenceID, loads that row into the text box
' through GetAbsenceDetails, sets the button caption and binds every row to the grid. On postback,
' hdnDelete chooses between Delete_AbsenceType and SaveAbsenceDetails, and the page then redirects
' to itself. The hidden hdnAbsenceID carries the record key across the round trip, and each data
' method overwrites the shared strSQL field.
Imports System.Web.UI.WebControls
Imports system.web.HttpServerUtility
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class ManageAbsenceType
    Inherits System.Web.UI.Page
    Protected WithEvents btnUpdate As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents hdnAbsenceID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents dgAbsenceTypes As System.Web.UI.WebControls.DataGrid
    Protected WithEvents hdnDelete As System.Web.UI.HtmlControls.HtmlInputHidden

    ''' <summary>
    ''' Read from the ERSDSN appSetting for each page instance and passed to every SqlHelper call.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    Dim strSQL As String
    Protected WithEvents txtAbsenceType As System.Web.UI.HtmlControls.HtmlInputText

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If IsNothing(Session("ERS_USER")) Then
            ' With no session user the response is redirected and ended, so nothing below runs.
            Response.Redirect("denied.aspx?ErrorID=1001")
        Else
            ' A SuperUser gets a read-only page with the button disabled, and any user type other
            ' than Admin is redirected away.
            If Session("ERS_USER").UserType = UserType.SuperUser Then
                btnUpdate.Disabled = True
            ElseIf Not Session("ERS_USER").UserType = UserType.Admin Then
                Response.Redirect("denied.aspx")
            End If
        End If

        If Not Page.IsPostBack Then
            ' A numeric key with a matching row puts the form in edit mode. If no row is found,
            ' the key is cleared so that a later save inserts instead. For example, ?AbsenceID=7
            ' with row 7 present shows "Update >>", while ?AbsenceID=abc shows "Add >>".
            If IsNumeric(Request.QueryString("AbsenceID")) = True Then
                hdnAbsenceID.Value = CInt(Request.QueryString("AbsenceID"))
                If Not GetAbsenceDetails() Then
                    btnUpdate.Value = "Add >>"
                    hdnAbsenceID.Value = ""
                Else
                    btnUpdate.Value = "Update >>"
                End If
            Else
                hdnAbsenceID.Value = ""
                btnUpdate.Value = "Add >>"
            End If
            Display_All_Absences()
        Else
            ' Postbacks from a SuperUser change nothing in the database.
            If Not Session("ERS_USER").UserType = UserType.SuperUser Then
                ' When the hidden field holds "1", the row keyed by hdnAbsenceID is deleted, and
                ' otherwise the form is saved.
                If hdnDelete.Value = "1" Then
                    Delete_AbsenceType()
                    hdnDelete.Value = ""
                Else
                    SaveAbsenceDetails()
                End If
            End If
            ' Reloading without a query string gives a fresh GET in add mode with the grid reread.
            Response.Redirect("ManageAbsenceType.aspx")
        End If
    End Sub

    Function Delete_AbsenceType()
        strSQL = "Delete From tbl_VERSAbsenceType Where pkAbsenceTypeID = @AbsenceTypeID"
        Dim deleteParam As New SqlParameter("@AbsenceTypeID", hdnAbsenceID.Value)
        Dim rowsaffected as integer
        rowsaffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, deleteParam)
    End Function

    ''' <summary>
    ''' Returns True only when a row is read. Otherwise the function keeps its default False and the
    ''' text box is left unchanged.
    ''' </summary>
    Function GetAbsenceDetails() As Boolean
        strSQL = "Select * From tbl_VERSAbsenceType Where pkAbsenceTypeID = " & hdnAbsenceID.Value
        Dim myDataReader As SqlClient.SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        If myDataReader.Read() Then
            GetAbsenceDetails = True
            txtAbsenceType.Value = myDataReader("AbsenceType")
        End If
        ' Closing the reader releases the connection behind it.
        myDataReader.Close()
        myDataReader = Nothing
    End Function

    Function SaveAbsenceDetails()
        Dim rowsAffected As Integer
        Dim sqlparam() As SqlParameter
        Dim dateObj as new DateFormat
        dateObj.Region = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))

      ' A numeric key means update, and an empty key means insert. ReDim sqlparam(1) makes two
      ' elements, and ReDim sqlparam(2) in the insert branch makes three.
      If (IsNumeric(hdnAbsenceID.Value) = True) Then
            ReDim sqlparam(1)
            sqlparam(0) = new SqlParameter("@AbsenceType", SqlDbType.nVarChar, 255, "AbsenceType")
            sqlparam(0).Value = txtAbsenceType.Value
        Sqlparam(1) = new SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
        ' The timestamp is the web server's local clock.
        sqlparam(1).Value = now()

        strSQL = "Update tbl_VERSAbsenceType Set AbsenceType = @AbsenceType, LastUpdated = @LastUpdated Where pkAbsenceTypeID = " & hdnAbsenceID.Value
      Else
          ReDim sqlparam(2)
        sqlparam(0) = new SqlParameter("@AbsenceType", SqlDbType.nVarChar, 255, "AbsenceType")
        sqlparam(0).Value = txtAbsenceType.Value
        Sqlparam(1) = new SqlParameter("@DateEntered", SqlDbType.DateTime, 8, "DateEntered")
        sqlparam(1).Value = now()
                Sqlparam(2) = new SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
        sqlparam(2).Value = now()

        Dim strFields, strValues As String

            strFields = "(AbsenceType, DateEntered, LastUpdated)"
            strValues = "(@AbsenceType, @DateEntered, @LastUpdated)"
            strSQL = "Insert Into tbl_VERSAbsenceType " & strFields & " Values " & strValues
        End If
        ' Both branches end in this call, each with its own parameter array.
        rowsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, sqlparam)
    End Function

    Function Display_All_Absences()
        ' Every row is read, with no filter or ordering.
        strSQL = "Select * From tbl_VERSAbsenceType"
        Dim ds As DataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        ' The grid binds to the default view of the first returned table.
        dgAbsenceTypes.DataSource = ds.Tables(0).DefaultView
        dgAbsenceTypes.DataBind()
    End Function
End Class
