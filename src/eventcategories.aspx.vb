Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Web.UI.WebControls
Partial Public Class eventcategories
    Inherits System.Web.UI.Page

    '******* some global form variables **************
    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    ''' <summary>
    ''' Shared by every helper on the page, and each one overwrites it. A helper must call any other
    ''' helper before setting its own statement, as Delete_PublishingGroups does with
    ''' PublishingListExists.
    ''' </summary>
    Private strSQL As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'make sure that the user has logged in first
        If IsNothing(Session("ERS_USER")) Then
            ' Redirect ends the response here, so nothing below runs for a visitor without a
            ' session.
            Response.Redirect("../../denied.aspx?ErrorID=1001")
        End If


        ' Every postback ends in a delete or a save followed by a redirect. No postback only
        ' redisplays the page.
        If Page.IsPostBack Then

            'check if delete was clicked
            If hdnDelete.Value = "1" Then
                'delete the category
                Delete_Category()
                'if the publishing list was not updated, so need to delete the groupID from list and members
                Delete_PublishingGroups()
                hdnDelete.Value = ""
            Else
                'Add the category to the DB or Update the existing one
                Update_Category()

                'Update the Publishing engine (both list and members table)
                Update_PublishingGroups()
            End If

            'redirect the page so that there are no postbacks
            Response.Redirect("EventCategories.aspx")

        Else

            'check if a category ID was sent to the page.. If yes, then we should show the details for it
            If IsNumeric(Request.QueryString("CategoryID")) Then

                'need to get the details of this category
                hdnCategoryID.Value = CInt(Request.QueryString("CategoryID"))

                ' Clearing the ID makes the next submit insert a new category instead of updating
                ' one.
                If Not GetCategoryDetails() Then
                    'no data with that categoryID , so can not get its details
                    hdnCategoryID.Value = ""
                End If

            End If
        End If

        '***** Code to show appropriate mail groups categories
        Display_All_Categories()

    End Sub

    ' ***********************************************************
    ' *
    ' * Function to get category details from DB
    ' * and display it on the form
    ' *
    ' **********************************************************
    Function GetCategoryDetails() As Boolean

        'select the category which we have recieved from the DB
        strSQL = "Select * From tbl_EventCategory Where CategoryID = @CategoryID"

        ' Expects at most one row for the ID. The reader is closed below once that row is read.
        Dim DR As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlParameter("@CategoryID", hdnCategoryID.Value))

        'read the values if possible
        If DR.Read Then

            'change the function value
            GetCategoryDetails = True ' means we did find the data

            txtCategoryName.Value = DR("CategoryTitle")

            ' The description may be NULL, and assigning DBNull to Text would fail. In that case
            ' the box keeps its current text.
            If Not IsDBNull(DR("CategoryDesc")) Then txtCategoryDesc.Text = DR("CategoryDesc")

            'show the update button
            btnAdd.Value = "Update >>"

        Else
            GetCategoryDetails = False ' means data not present

        End If

        'finally close the datareader
        DR.Close()

        DR = Nothing

    End Function

    ' ***********************************************************
    ' *
    ' * Function to update category details in DB
    ' *
    ' **********************************************************


    Function Delete_Category()

        'select the category which we have to delete from the DB
        strSQL = "Delete From tbl_EventCategory Where CategoryID = @CategoryID"

        ' Removes the category before its publishing rows. Each statement runs on its own, so a
        ' later failure leaves those rows in place.
        Dim intRows As Integer = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, New SqlParameter("@CategoryID", hdnCategoryID.Value))

    End Function

    Function Update_Category()


        'declare the genric vars
        Dim sqlArray(1) As SqlParameter

        ' The sizes cap what is sent: text longer than 100 characters (250 for the description) is
        ' cut to that length.
        sqlArray(0) = New SqlParameter("@CategoryTitle", SqlDbType.NVarChar, 100, "CategoryTitle")
        sqlArray(0).Value = txtCategoryName.Value

        sqlArray(1) = New SqlParameter("@CategoryDesc", SqlDbType.NVarChar, 250, "CategoryDesc")
        sqlArray(1).Value = txtCategoryDesc.Text


        'check if we need to update or insert
        If IsNumeric(hdnCategoryID.Value) Then
            'we need to update the table
            strSQL = "Update tbl_EventCategory Set CategoryTitle = @CategoryTitle, CategoryDesc = @CategoryDesc  Where CategoryID = @CategoryID"

            ' Grows the array to three while keeping the title and description parameters.
            ReDim Preserve sqlArray(2)
            sqlArray(2) = New SqlParameter("@CategoryID", hdnCategoryID.Value)

        Else
            'we need to use the insert query
            Dim Cols As String
            Dim Vals As String

            Cols = "(CategoryTitle, CategoryDesc)"

            Vals = "(@CategoryTitle, @CategoryDesc)"

            strSQL = "Insert Into tbl_EventCategory " & Cols & " Values " & Vals

        End If

        Dim intRows As Integer = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, sqlArray)
        ' A new category's ID is read back, so that its publishing rows are written under it.
        If Not IsNumeric(hdnCategoryID.Value) Then hdnCategoryID.Value = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, "Select Max(CategoryID) From tbl_EventCategory Where CategoryTitle = @CategoryTitle", New SqlParameter("@CategoryTitle", SqlDbType.NVarChar, 100) With {.Value = txtCategoryName.Value}).Tables(0).Rows(0)(0)


    End Function

    ' ***********************************************************
    ' *
    ' * Function to maintain the Publishing Engine groups based
    ' * on the type of input recieved.
    ' *
    ' * Delete - if delete, then remove that groupID from both
    ' *          the group list. Also remove it from the members
    ' *          table
    ' *
    ' * Add/Edit - if edit, then nothing to do. If new record check
    ' *            if present in the list. (Better to keep in check
    ' *            as many versions of code may interfere.. This will
    ' *            prove to be a useful bug resolver)
    ' *
    ' **********************************************************

    Function Delete_PublishingGroups()

        ' Member rows are removed only when a list row exists for this ID. Members without a list
        ' row are left.
        If PublishingListExists() Then

            'delete the groupID from the list table
            strSQL = "Delete From tbl_PublishingList Where ItemID = @ItemID"

            Dim intRows As Integer = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, New SqlParameter("@ItemID", hdnCategoryID.Value))

            'now that list is deleted, check if it has any members which might be stil aassigned to that groups
            'if yes, then we need to remove those entries from the DB

            If Group_MemberExists() Then

                'delete entries from that list
                strSQL = "Delete From tbl_PublishingGroupMembers Where ItemID = @ItemID"

                intRows = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, New SqlParameter("@ItemID", hdnCategoryID.Value))

            End If

        End If

    End Function

    Function Update_PublishingGroups()

        'declare the genric vars
        Dim sqlArray() As SqlParameter
        Dim intRows As Integer


        ' Only a missing list row gets inserted. An existing row keeps its ItemName when the
        ' category is renamed.
        If Not PublishingListExists() Then

            ReDim sqlArray(5)

            ' The list row reuses the CategoryID as its ItemID, which is what ties it to the
            ' category.
            sqlArray(0) = New SqlParameter("@ItemID", SqlDbType.Int, 4, "ItemID")
            sqlArray(0).Value = hdnCategoryID.Value

            sqlArray(1) = New SqlParameter("@ItemName", SqlDbType.NVarChar, 255, "ItemName")
            sqlArray(1).Value = txtCategoryName.Value

            sqlArray(2) = New SqlParameter("@ItemCode", SqlDbType.NVarChar, 3, "ItemCode")
            sqlArray(2).Value = DBNull.Value

            sqlArray(3) = New SqlParameter("@DateEntered", SqlDbType.DateTime, 8, "DateEntered")
            ' Sent as a string and converted to DateTime, so seconds are kept but milliseconds are
            ' lost.
            sqlArray(3).Value = Format(Date.Now, "yyyy/MM/dd hh:mm:ss tt")

            sqlArray(4) = New SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
            sqlArray(4).Value = Format(Date.Now, "yyyy/MM/dd hh:mm:ss tt")

            ' Source column names, and sizes on Int and DateTime parameters, have no effect with
            ' ExecuteNonQuery; only name, type and value matter.
            sqlArray(5) = New SqlParameter("@PublishStatus", SqlDbType.Int, 8, "PublishingStatus")
            sqlArray(5).Value = 1

            Dim Cols As String
            Dim Vals As String

            Cols = "(ItemID, ItemName, ItemCode, DateEntered, LastUpdated, PublishStatus)"

            Vals = "(@ItemID, @ItemName, @ItemCode, @DateEntered, @LastUpdated, @PublishStatus)"

            strSQL = "Insert Into tbl_PublishingList " & Cols & " Values " & Vals

            intRows = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, sqlArray)

            ' Checked only when the list row was just added, so member rows are never created for
            ' an existing list row.
            If Not Group_MemberExists() Then

                ReDim sqlArray(1)

                sqlArray(0) = New SqlParameter("@ItemID", SqlDbType.Int, 4, "ItemID")
                sqlArray(0).Value = hdnCategoryID.Value

                sqlArray(1) = New SqlParameter("@MemberID", SqlDbType.Int, 4, "MemberID")
                ' The group's single member is the category's own ID.
                sqlArray(1).Value = hdnCategoryID.Value

                Cols = "(ItemID, MemberID)"

                Vals = "(@ItemID, @MemberID)"

                strSQL = "Insert Into tbl_PublishingGroupMembers " & Cols & " Values " & Vals

                intRows = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, sqlArray)

            End If

        End If


    End Function
    ' ***********************************************************
    ' *
    ' * Function to check if the category is added to the
    ' * member list
    ' *
    ' **********************************************************

    Function Group_MemberExists()

        Dim blnFlag As Boolean = False

        strSQL = "Select ItemID From tbl_PublishingGroupMembers Where ItemID = @ItemID"

        Dim drTable As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlParameter("@ItemID", hdnCategoryID.Value))

        ' True on the first row found; several rows for the same ID give the same result.
        If drTable.Read Then

            blnFlag = True

        End If

        drTable.Close()

        drTable = Nothing

        Return blnFlag
    End Function

    ' ***********************************************************
    ' *
    ' * Function to check if the category is added to the
    ' * publishing list
    ' *
    ' **********************************************************

    Function PublishingListExists() As Boolean

        Dim blnFlag As Boolean = False

        strSQL = "Select ItemID From tbl_PublishingList Where ItemID = @ItemID"

        Dim drTable As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlParameter("@ItemID", hdnCategoryID.Value))

        If drTable.Read Then

            blnFlag = True

        End If

        drTable.Close()

        drTable = Nothing

        Return blnFlag
    End Function

    ' ***********************************************************
    ' *
    ' * Function to show all categories in the datagrid for easier
    ' * access..
    ' *
    ' **********************************************************

    Function Display_All_Categories()

        'get all the existing categories from the DB
        strSQL = "Select * From tbl_EventCategory"

        ' There is no ORDER BY, so the grid shows rows in whatever order the server returns them.
        Dim dsTemp As DataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        'now bind the datagrid for showing the categories
        dgCategories.DataSource = dsTemp.Tables(0).DefaultView
        dgCategories.DataBind()
        'Titles and descriptions are shown as text
        For Each objItem As DataGridItem In dgCategories.Items
            CType(objItem.Cells(0).Controls(0), HyperLink).Text = Server.HtmlEncode(CType(objItem.Cells(0).Controls(0), HyperLink).Text)
            objItem.Cells(1).Text = Server.HtmlEncode("" & dsTemp.Tables(0).Rows(objItem.ItemIndex)("CategoryDesc"))
        Next

    End Function

End Class
