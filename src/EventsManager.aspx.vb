Imports System.IO
Imports System.Drawing
Imports System.Web
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

''' <summary>
''' Creates and edits one event calendar row through a form backed by tbl_EventCalendar,
''' tbl_EventPublish and the publishing site tables. Every request rebuilds the category and
''' available site lists. A first visit with a valid EventID fills the form from the database. Each
''' postback saves the form (insert when hdnEventID is empty, update otherwise), replaces the
''' event's publishing rows, stores any uploaded image, then reloads the site list and fields from
''' the stored data. hdnEventID carries the event ID between postbacks, hdnSiteID carries the
''' comma-separated site IDs read when saving, and the shared strSQL field is overwritten by each
''' method before it runs a query.
''' </summary>
Public Class EventsManager
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Connection string taken from the ERSDSN app setting; every SqlHelper call on the page passes
    ''' it.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    ''' <summary>
    ''' Region setting converted to Integer and handed to each DateFormat instance, which formats
    ''' dates for saving and for display.
    ''' </summary>
    Dim intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    ''' <summary>
    ''' One query buffer shared by all methods; each method assigns it just before executing, so its
    ''' value is meaningful only right after that assignment.
    ''' </summary>
    Dim strSQL As String

    ''' <summary>
    ''' Holds the current event ID across postbacks; an empty value makes Save_EventCalendar insert
    ''' a new row instead of updating.
    ''' </summary>
    Protected WithEvents hdnEventID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents chkPublish As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents btnAdd As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnRemove As System.Web.UI.HtmlControls.HtmlInputButton

    Protected WithEvents ltrImage As System.Web.UI.WebControls.Literal
    Protected WithEvents txtEventTitle As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEventID As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents selCategory As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents txtEnteredDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtReviewDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtLocation As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEventLink As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEventEmail As System.Web.UI.HtmlControls.HtmlInputText

    Protected WithEvents txtSDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSummary As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEventDetails As System.Web.UI.WebControls.TextBox
    Protected WithEvents File1 As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents txtAltTag As System.Web.UI.HtmlControls.HtmlInputText

    Protected WithEvents txtEventTime As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEventCost As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtContacts As System.Web.UI.WebControls.TextBox
    Protected WithEvents selASites As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents selPSites As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents hdnNewsID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblReadonly As System.Web.UI.WebControls.Label
    Protected WithEvents hdnVMode As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnCheckSites As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Comma-separated publishing site IDs: Set_PublishSites writes it from the database, and the
    ''' posted value decides which rows Save_PublishSite inserts.
    ''' </summary>
    Protected WithEvents hdnSiteID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents chkNonWorking As System.Web.UI.HtmlControls.HtmlInputCheckBox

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

        ' Without an ERS_USER session entry the request is redirected away, and the
        ' single-argument Redirect ends the response before any data is touched.
        If IsNothing(Session("ERS_USER")) Then
            Response.Redirect("../../denied.aspx?ErrorID=1001")
        End If

        Dim strEventID As String
        Dim strOwner As String

        selASites.Items.Clear()
        ' The lists and default fields are rebuilt on every request, postbacks included, so
        ' Set_EventCalendar must run afterwards to put stored values back over the defaults.
        Set_AvailableSites()
        Set_EventCategory()
        Set_EventFields()

        ' On a first visit only the query string is used; a missing EventID leaves the blank form
        ' for a new event.
        If Not Page.IsPostBack Then

            strEventID = Trim(Request.QueryString("EventID"))
            strOwner = Trim(Request.QueryString("Owner"))
            hdnVMode.Value = Trim(Request.QueryString("EMode"))

            If strEventID <> "" Then
                If IsNumeric(strEventID) Then
                    ' The ID must be numeric and must match an existing row; otherwise the user is
                    ' sent to the denied page.
                    If Check_EventID(strEventID) Then

                        hdnEventID.Value = CInt(strEventID)
                        ' strAction=Delete clears the stored image before the form loads, so the
                        ' page shows the event without it.
                        If Request.QueryString("strAction") = "Delete" Then
                            Delete_Image(hdnEventID.Value)
                        End If

                        Set_PublishSites(strEventID)
                        Set_EventCalendar(strEventID)

                        If strOwner = "0" And Not Request.QueryString("strAction") = "Delete" Then
                        End If

                    Else
                        Response.Redirect("../../denied.aspx")
                    End If
                Else
                    Response.Redirect("../../denied.aspx")
                End If
            End If

        Else

            ' Save runs first and writes the resulting ID back into hdnEventID, so the two reloads
            ' that follow read the row just inserted or updated.
            Save_EventCalendar(hdnEventID.Value)
            ' Must follow the save, because it clears hdnSiteID and rebuilds it from the
            ' tbl_EventPublish rows that the save just wrote.
            Set_PublishSites(hdnEventID.Value)
            Set_EventCalendar(hdnEventID.Value)

        End If

    End Sub

    Function Disable_Page()
        lblReadonly.Text = "READONLY"
    End Function

    ''' <summary>
    ''' True when a row with this ID exists. The ID is joined into the SQL text, so callers check
    ''' IsNumeric first.
    ''' </summary>
    Function Check_EventID(ByVal EventID) As Boolean
        Dim rsData As SqlDataReader
        Check_EventID = False

        strSQL = "Select EventID From tbl_EventCalendar Where EventID = " & EventID
        rsData = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        If rsData.Read Then Check_EventID = True

        rsData.Close()
        rsData = Nothing
    End Function

    ''' <summary>
    ''' Collects the form values into arrDetails, runs one INSERT or UPDATE, gets the event ID, then
    ''' saves publishing sites and attachments with that ID. Slots 1 to 16 follow the column order,
    ''' and slot 0 is never used.
    ''' </summary>
    Function Save_EventCalendar(ByVal EventID)

        Dim blnInsert As Boolean = True
        Dim datEntered As DateTime = Now
        Dim arrDetails(16) As String
        Dim intID As Integer
        Dim rsData As SqlDataReader

        Dim objDate As New DateFormat
        objDate.Region = intRegion

        ' Quotes are doubled because the values are placed inside quoted SQL literals, e.g. Joe's
        ' Bar becomes Joe''s Bar.
        arrDetails(1) = Replace(txtEventTitle.Value, "'", "''")
        ' Read from the raw form field because Page_Load has already cleared and refilled
        ' selCategory, which drops the posted selection from the control.
        arrDetails(2) = Request.Form("selCategory")
        ' One timestamp fills both DateEntered and LastEdit on insert; on update only LastEdit is
        ' set.
        arrDetails(3) = objDate.CorrectFormat(datEntered)
        arrDetails(4) = Replace(txtLocation.Value, "'", "''")
        arrDetails(5) = Replace(txtEventLink.Value, "'", "''")
        arrDetails(6) = Replace(txtEventEmail.Value, "'", "''")
        ' A blank date leaves the slot Nothing, which concatenates as an empty quoted string in
        ' the SQL.
        If txtSDate.Value <> "" Then arrDetails(7) = objDate.CorrectFormat(Trim(txtSDate.Value))
        If txtEDate.Value <> "" Then arrDetails(8) = objDate.CorrectFormat(Trim(txtEDate.Value))
        arrDetails(9) = Replace(txtSummary.Text, "'", "''")
        arrDetails(10) = Replace(txtEventDetails.Text, "'", "''")
        arrDetails(11) = Replace(txtAltTag.Value, "'", "''")

        arrDetails(12) = Replace(txtEventTime.Text, "'", "''")
        arrDetails(13) = Replace(txtEventCost.Text, "'", "''")
        arrDetails(14) = Replace(txtContacts.Text, "'", "''")

        ' The flags are stored as 1 or 0 and placed unquoted into the SQL.
        If chkPublish.Checked = True Then
            arrDetails(15) = 1
        Else
            arrDetails(15) = 0
        End If

        If chkNonWorking.Checked = True Then
            arrDetails(16) = 1
        Else
            arrDetails(16) = 0
        End If

        ' A non-empty hdnEventID switches to update mode and is converted implicitly to the
        ' integer ID.
        If Not EventID = "" Then
            intID = EventID
            blnInsert = False
        End If

        ' The category is the only value sent as a parameter; the placeholder option posts an
        ' empty string.
        Dim objCategory As New SqlParameter("@CategoryID", arrDetails(2))

        If blnInsert = True Then
            Dim strFields As String = "(EventTitle, CategoryID, DateEntered, LastEdit, EventLocation, EventLink, EventEmail, EventStartDate, EventEndDate, EventSummary, EventDetails, EventInst, EventTime, EventCost, EventContact, EventPublish, NonWorkingEvent)"
            Dim strValues As String = "('" & arrDetails(1) & "', @CategoryID, '" & arrDetails(3) & "', '" & arrDetails(3) & "', '" & arrDetails(4) & "', '" & arrDetails(5) & "', '" & arrDetails(6) & "', '" & arrDetails(7) & "', '" & arrDetails(8) & "', '" & arrDetails(9) & "', '" & arrDetails(10) & "', '" & arrDetails(11) & "', '" & arrDetails(12) & "', '" & arrDetails(13) & "', '" & arrDetails(14) & "', " & arrDetails(15) & ", " & arrDetails(16) & ")"

            ' The SELECT in the same batch returns the new identity, so the reader below yields
            ' the inserted ID.
            strSQL = "Insert Into tbl_EventCalendar " & strFields & " Values " & strValues & "; Select EventID From tbl_EventCalendar Where (EventID = @@IDENTITY)"
        Else
            strSQL = "Update tbl_EventCalendar Set EventTitle = '" & arrDetails(1) & "', CategoryID = @CategoryID, LastEdit = '" & arrDetails(3) & "', EventLocation = '" & arrDetails(4) & "', EventLink = '" & arrDetails(5) & "', EventEmail = '" & arrDetails(6) & "', EventStartDate = '" & arrDetails(7) & "', EventEndDate = '" & arrDetails(8) & "', EventSummary = '" & arrDetails(9) & "', EventDetails = '" & arrDetails(10) & "', EventInst = '" & arrDetails(11) & "', EventTime = '" & arrDetails(12) & "', EventCost = '" & arrDetails(13) & "', EventContact = '" & arrDetails(14) & "', EventPublish = " & arrDetails(15) & ", NonWorkingEvent = " & arrDetails(16) & " Where EventID = " & intID
        End If

        rsData = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, objCategory)
        ' After an UPDATE the batch returns no rows, so intID keeps the ID that was passed in.
        If rsData.Read Then
            intID = rsData("EventID")
        End If
        rsData.Close()
        rsData = Nothing

        'Publishing Sites
        If hdnSiteID.Value <> "" Then
            ' Runs only when hdnSiteID has a value; an empty value leaves the event's existing
            ' publishing rows as they are.
            Save_PublishSite(intID)
        End If

        'Save Pictures and/or Icons
        Save_Attachments(intID)

        ' Storing the ID here makes the next postback update this row instead of inserting a
        ' duplicate.
        hdnEventID.Value = intID
    End Function

    ''' <summary>
    ''' Replaces the event's publishing rows: deletes all of them, then inserts one row per numeric
    ''' entry in hdnSiteID. For "3, 7, ,x" the entries "3" and " 7" are inserted, while " " and "x"
    ''' fail IsNumeric and are skipped.
    ''' </summary>
    Function Save_PublishSite(ByVal EventID)
        Dim arrSites() As String
        Dim intSite As Integer
        Dim intRows As Integer

        strSQL = "Delete From tbl_EventPublish Where EventID = " & EventID
        intRows = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)

        arrSites = Split(hdnSiteID.Value, ",")

        For intSite = 0 To UBound(arrSites)
            If Not arrSites(intSite) = "" Then
                If IsNumeric(arrSites(intSite)) Then
                    strSQL = "Insert Into tbl_EventPublish (ItemID, EventID) Values (" & arrSites(intSite) & ", '" & EventID & "')"
                    intRows = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Loads every category, then inserts a "{Select Below}" item with an empty value at index 0,
    ''' so a new event starts with no category chosen.
    ''' </summary>
    Function Set_EventCategory()
        Dim rsData As SqlDataReader
        selCategory.Items.Clear()

        strSQL = "SELECT CategoryID, CategoryTitle FROM tbl_EventCategory"
        rsData = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        While rsData.Read
            selCategory.Items.Add(New ListItem(rsData("CategoryTitle"), rsData("CategoryID")))
        End While
        rsData.Close()
        rsData = Nothing

        selCategory.Items.Insert(0, New ListItem("{Select Below}", ""))
        selCategory.DataBind()
    End Function

    ''' <summary>
    ''' Defaults for a new event; for an existing row Set_EventCalendar overwrites both fields.
    ''' </summary>
    Function Set_EventFields()
        Dim objDate As New DateFormat
        objDate.Region = intRegion
        txtEventID.Value = "Auto"
        txtEnteredDate.Value = objDate.DisplayShortFormat(Now)
    End Function

    ''' <summary>
    ''' Fills selASites in two passes. The first lists sites found in tbl_PublishingGroupMembers,
    ''' with names in brackets, and collects their IDs. The second lists the remaining
    ''' tbl_PublishingList sites without brackets.
    ''' </summary>
    Function Set_AvailableSites()
        selASites.Items.Clear()
        Dim rsData As SqlDataReader
        Dim strUsed As String
        Try
            strSQL = "SELECT DISTINCT dbo.tbl_PublishingList.ItemName, dbo.tbl_PublishingList.ItemID FROM dbo.tbl_PublishingGroupMembers LEFT OUTER JOIN dbo.tbl_PublishingList ON dbo.tbl_PublishingGroupMembers.ItemID = dbo.tbl_PublishingList.ItemID ORDER BY dbo.tbl_PublishingList.ItemID"
            rsData = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
            While rsData.Read
                selASites.Items.Add(New ListItem("[" & rsData("ItemName") & "]", rsData("ItemID")))
                strUsed = strUsed & rsData("ItemID") & ", "
            End While
            ' The trailing 0 keeps the NOT IN list from being empty; with no group sites it
            ' becomes "0", and with sites 1 and 4 it becomes "1, 4, 0".
            strUsed = strUsed & "0"
            rsData.Close()
            rsData = Nothing

            strSQL = "SELECT * From tbl_PublishingList Where ItemID Not In (" & strUsed & ") ORDER BY dbo.tbl_PublishingList.ItemID"
            rsData = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
            While rsData.Read
                selASites.Items.Add(New ListItem(rsData("ItemName"), rsData("ItemID")))
            End While
            rsData.Close()
            rsData = Nothing

        Catch objError As Exception
            ' Any failure in either query sends the user to the error page, with the exception
            ' source and message in the query string.
            Response.Redirect("../../Error.aspx?Source=""" & objError.Source & """" & "&Error=""" & objError.Message & """")
        End Try
    End Function

    ''' <summary>
    ''' Uses the same two-pass layout as Set_AvailableSites, limited to the event's tbl_EventPublish
    ''' rows. It also rebuilds hdnSiteID from the same IDs, so the next save writes back what is
    ''' shown.
    ''' </summary>
    Function Set_PublishSites(ByVal EventID)
        Dim rsData As SqlDataReader
        Dim strUsed As String
        selPSites.Items.Clear()
        hdnSiteID.Value = ""

        strSQL = "SELECT DISTINCT dbo.tbl_PublishingList.ItemName, dbo.tbl_PublishingList.ItemID FROM dbo.tbl_PublishingGroupMembers INNER JOIN dbo.tbl_EventPublish ON dbo.tbl_PublishingGroupMembers.ItemID = dbo.tbl_EventPublish.ItemID LEFT OUTER JOIN dbo.tbl_PublishingList ON dbo.tbl_PublishingGroupMembers.ItemID = dbo.tbl_PublishingList.ItemID WHERE EventID = " & EventID & " ORDER BY dbo.tbl_PublishingList.ItemID"
        rsData = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        While rsData.Read
            selPSites.Items.Add(New ListItem("[" & rsData("ItemName") & "]", rsData("ItemID")))
            strUsed = strUsed & rsData("ItemID") & ", "
            hdnSiteID.Value = hdnSiteID.Value & rsData("ItemID") & ", "
        End While
        rsData.Close()
        rsData = Nothing

        strUsed = strUsed & "0"
        strSQL = "SELECT DISTINCT dbo.tbl_PublishingList.ItemName, dbo.tbl_PublishingList.ItemID FROM dbo.tbl_EventPublish INNER JOIN dbo.tbl_PublishingList ON dbo.tbl_EventPublish.ItemID = dbo.tbl_PublishingList.ItemID WHERE EventID = " & EventID & " AND dbo.tbl_PublishingList.ItemID Not In (" & strUsed & ") ORDER BY dbo.tbl_PublishingList.ItemID "
        rsData = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        While rsData.Read
            selPSites.Items.Add(New ListItem(rsData("ItemName"), rsData("ItemID")))
            hdnSiteID.Value = hdnSiteID.Value & rsData("ItemID") & ", "
        End While
        rsData.Close()
        rsData = Nothing

        ' The loops leave a trailing ", " (for example "3, 7, "), and removing two characters
        ' gives "3, 7". The length check keeps Left from getting a negative count.
        If Not hdnSiteID.Value = "" Then
            If Len(hdnSiteID.Value) > 2 Then
                hdnSiteID.Value = Left(hdnSiteID.Value, Len(hdnSiteID.Value) - 2)
            End If
        End If

    End Function

    ''' <summary>
    ''' Loads the row into the form. When no row matches, the form keeps the defaults set earlier in
    ''' Page_Load.
    ''' </summary>
    Function Set_EventCalendar(ByVal EventID)
        Dim rsData As SqlDataReader
        Dim intField As Integer
        Dim objDate As New DateFormat
        objDate.Region = intRegion

        strSQL = "SELECT * FROM tbl_EventCalendar WHERE EventID = " & EventID
        rsData = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        If rsData.Read() Then
            txtEventID.Value = rsData("EventID")
            txtEventTitle.Value = rsData("EventTitle")
            For intField = 0 To selCategory.Items.Count - 1
                ' Concatenating with "" turns a null CategoryID into an empty string, which then
                ' selects the placeholder item.
                If selCategory.Items(intField).Value = "" & rsData("CategoryID") Then
                    selCategory.SelectedIndex = intField
                End If
            Next
            txtEnteredDate.Value = objDate.DisplayShortFormat(rsData("DateEntered"))
            txtReviewDate.Value = objDate.DisplayShortFormat(rsData("LastEdit"))
            ' Title, location and details are assigned without a null check, unlike the optional
            ' columns around them.
            txtLocation.Value = rsData("EventLocation")
            If Not IsDBNull(rsData("EventLink")) Then txtEventLink.Value = rsData("EventLink")
            If Not IsDBNull(rsData("EventEmail")) Then txtEventEmail.Value = rsData("EventEmail")
            txtSDate.Value = objDate.DisplayShortFormat(rsData("EventStartDate"))
            txtEDate.Value = objDate.DisplayShortFormat(rsData("EventEndDate"))
            If Not IsDBNull(rsData("EventSummary")) Then txtSummary.Text = rsData("EventSummary")
            txtEventDetails.Text = rsData("EventDetails")

            ' The image link and Delete button appear only when EventFile1 holds a non-empty name.
            ' The name is HTML-encoded, and both client script calls receive the event ID.
            If Not IsDBNull(rsData("EventFile1")) Then
                If rsData("EventFile1") <> "" Then
                    If Not IsDBNull(rsData("EventInst")) Then
                        txtAltTag.Value = rsData("EventInst")
                    End If
                    Dim strTrueFileName As String = Trim(rsData("EventFile1"))
                    ltrImage.Text = "<span class=""style1"">&lt;&lt;&nbsp;" & vbNewLine & _
                    "<a href=""Javascript:cmdOpenImage('" & EventID & "');"">" & _
                    Server.HtmlEncode(strTrueFileName) & "</a>" & vbNewLine & "&nbsp;&gt;&gt;</span>&nbsp;" & vbNewLine & _
                    "<input type=""button"" value=""Delete"" onClick=""Javascript:cmdDeleteImage('" & EventID & "', 0);"">"
                End If
            End If


            If Not IsDBNull(rsData("EventTime")) Then
                txtEventTime.Text = rsData("EventTime")
            End If

            If Not IsDBNull(rsData("EventCost")) Then
                txtEventCost.Text = rsData("EventCost")
            End If

            If Not IsDBNull(rsData("EventContact")) Then
                txtContacts.Text = rsData("EventContact")
            End If

            If rsData("EventPublish") = True Then
                chkPublish.Checked = True
            Else
                chkPublish.Checked = False
            End If

            ' A null NonWorkingEvent leaves the checkbox in whatever state it already had.
            If Not IsDBNull(rsData("NonWorkingEvent")) Then
                If rsData("NonWorkingEvent") = True Then
                    chkNonWorking.Checked = True
                Else
                    chkNonWorking.Checked = False
                End If
            End If

        End If
        rsData.Close()
        rsData = Nothing
    End Function

    ''' <summary>
    ''' Clears the file name and alt text. Set_EventCalendar decides whether to show an image from
    ''' EventFile1 alone, so the image disappears from the form. Errors are written into the
    ''' response instead of being raised.
    ''' </summary>
    Function Delete_Image(ByVal EventID)
        Try
            Dim intAffected As Integer
            strSQL = "Update tbl_EventCalendar Set EventFile1 = NULL, EventInst = '' Where EventID = " & EventID
            intAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)
        Catch objError As Exception
            Response.Write(objError.Message)
        End Try
    End Function

    ''' <summary>
    ''' Stores each posted GIF or JPEG file, with its name, bytes, size and pixel dimensions, in the
    ''' event row. Other content types are ignored. Each file gets its own try, so a failing file is
    ''' reported and the loop moves on to the next.
    ''' </summary>
    Function Save_Attachments(ByVal EventID)
        Dim objFile As HttpPostedFile
        Dim strFile As String
        Dim arrFields(4) As SqlParameter
        Dim intFileSize As Integer
        Dim intWidth As Integer
        Dim intHeight As Integer
        Dim intFile As Integer
        Dim intAffected As Integer
        Dim intStart As Integer

        Dim intLength As Integer
        Dim imgUpload As System.Drawing.Image
        Dim objStream As Stream

        Dim files As HttpFileCollection = Request.Files
        For intFile = 0 To files.Count - 1
            objFile = files(intFile)
            Try
                Select Case objFile.ContentType
                    Case "image/gif", "image/pjpeg", "image/jpeg"

                        intFileSize = objFile.ContentLength
                        ' The upper bound ContentLength - 1 gives exactly ContentLength bytes; a
                        ' zero-length upload gives an empty array.
                        Dim bytStream(intFileSize - 1) As Byte

                        strFile = objFile.FileName
                        intLength = Len(strFile)
                        intStart = InStrRev(strFile, "\")
                        ' Keeps only the text after the last backslash. "C:\pics\a.jpg" has its
                        ' last backslash at position 8, so Mid takes 5 characters from position 9,
                        ' giving "a.jpg". A name without a backslash is kept whole.
                        strFile = Mid(strFile, intStart + 1, intLength - intStart)

                        objStream = objFile.InputStream
                        objStream.Read(bytStream, 0, intFileSize)
                        ' Read leaves the stream at its end, so it is rewound before
                        ' Image.FromStream decodes it to measure width and height.
                        objStream.Position = 0
                        imgUpload = System.Drawing.Image.FromStream(objStream)
                        intWidth = imgUpload.Width
                        intHeight = imgUpload.Height
                        ' Only the dimensions are needed, so the decoded image is disposed at once
                        ' to release its resources.
                        imgUpload.Dispose()

                        ' Every accepted file writes to the same EventFile1/EventImage1 columns,
                        ' so when several images are posted the last one processed is the one that
                        ' stays.
                        strSQL = "UPDATE tbl_EventCalendar Set EventFile1 = @EventFile1, EventImage1 = @EventImage1, EventSize1 = @EventSize1, EventWidth1 = @EventWidth1, EventHeight1 = @EventHeight1 Where EventID = " & EventID

                        arrFields(0) = New SqlClient.SqlParameter("@EventFile1", SqlDbType.NVarChar, 250, "EventFile1")
                        arrFields(0).Value = strFile
                        ' The raw bytes go in as an Image-typed parameter whose size is the buffer
                        ' length.
                        arrFields(1) = New SqlClient.SqlParameter("@EventImage1", SqlDbType.Image, bytStream.Length, "EventImage1")
                        arrFields(1).Value = bytStream
                        arrFields(2) = New SqlClient.SqlParameter("@EventSize1", SqlDbType.Int, 4, "EventSize1")
                        arrFields(2).Value = intFileSize
                        arrFields(3) = New SqlClient.SqlParameter("@EventWidth1", SqlDbType.Int, 4, "EventWidth1")
                        arrFields(3).Value = intWidth
                        arrFields(4) = New SqlClient.SqlParameter("@EventHeight1", SqlDbType.Int, 4, "EventHeight1")
                        arrFields(4).Value = intHeight

                        intAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, arrFields)
                End Select

            Catch objError As Exception
                Response.Write(objError.Message)
            End Try
        Next

    End Function

End Class
