' Lets a visitor submit a new event. The first request fills the category list and seeds the link
' box. A postback then runs Save_EventDetails, which checks that the start date is not after the
' end date. It inserts the row with EventPublish set to 0 and reads back the new EventID into a
' field, then hands that ID to Save_Image, which stores an uploaded picture on the same row. The
' ID must be set before Save_Image runs. Only after a successful save does the page email the
' administrator and emit a closing alert script.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class RecordEvent
    Inherits System.Web.UI.Page

    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("ERSDSN")
    Dim strSQL As String
    ''' <summary>
    ''' Set by Save_EventDetails from the inserted row and read by the Save_Image call that follows;
    ''' it stays 0 if no ID was read back.
    ''' </summary>
    Dim intEventID As Integer

    Protected WithEvents selCategory As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents txtLocation As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtDetails As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtSDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtTime As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtCost As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtURL As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEmail As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtContacts As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtTitle As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents File1 As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents btnSubmit As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton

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
        Dim objLiteral As LiteralControl

        ' Every postback is treated as a submission, because no check is made of which button
        ' caused it.
        If Page.IsPostBack = False Then
            lblMessage.Text = "Record your own event and publish it on the site."
            txtURL.Value = "http://"
            Display_Categories()
        Else
            If Save_EventDetails() Then
                'Email Administrator
                Try
                    SendNotificationEmail()
                Catch
                End Try
                objLiteral = New LiteralControl
                ' Added as the last page control, so the script is emitted after the form and runs
                ' once the page loads.
                objLiteral.Text = "<script>alert('Event recorded successfully. It will be publish within a few hours');CmdClose();</script>"
                Page.Controls.Add(objLiteral)
            Else
                ' Save_EventDetails returns False only when the date check fails, so this message
                ' covers no other failure.
                lblMessage.CssClass = "bold1"
                lblMessage.Attributes("style") = "color: #FF0000"
                lblMessage.Text = "Event start date, must occur before the end date."
            End If

        End If
    End Sub

    ''' <summary>
    ''' Adds one list item per category row, then closes the reader before the placeholder is
    ''' inserted.
    ''' </summary>
    Public Function Display_Categories()
        'Display Categories
        strSQL = "Select CategoryID, CategoryTitle From tbl_EventCategory"
        Dim dtrMain As SqlClient.SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        While dtrMain.Read
            selCategory.Items.Add(New ListItem(dtrMain("CategoryTitle"), dtrMain("CategoryID")))
        End While
        dtrMain.Close()
        ' Inserted after the loop so the placeholder sits first whatever the query returned. Its
        ' empty value is what CategoryID receives if the visitor leaves it selected.
        selCategory.Items.Insert(0, New ListItem("{Select Below}", ""))

    End Function

    Function Save_EventDetails() As Boolean
        Dim strEventDetails(13), strFields, strValues, strCurrentDate As String
        Dim objDateFormat As New DateFormat
        objDateFormat.Region = System.Configuration.ConfigurationSettings.AppSettings("Region")
        strCurrentDate = Now
        strCurrentDate = objDateFormat.CorrectFormat(strCurrentDate)
        'Check Dates
        If DateDiff("d", objDateFormat.CorrectFormat(txtSDate.Value), objDateFormat.CorrectFormat(txtEDate.Value)) >= 0 Then
            strEventDetails(0) = txtTitle.Value
            strEventDetails(1) = selCategory.Items(selCategory.SelectedIndex).Value
            strEventDetails(2) = txtLocation.Value
            strEventDetails(3) = objDateFormat.CorrectFormat(txtSDate.Value)
            strEventDetails(4) = objDateFormat.CorrectFormat(txtEDate.Value)
            strEventDetails(5) = txtDetails.Value
            ' The full details are copied to index 6 before index 5 is cut down to the summary
            ' below, so EventDetails keeps the whole text.
            strEventDetails(6) = strEventDetails(5)
            strEventDetails(7) = txtTime.Value
            strEventDetails(8) = txtCost.Value
            If txtURL.Value <> "http://" Then
                strEventDetails(9) = txtURL.Value
            End If
            strEventDetails(10) = txtEmail.Value
            strEventDetails(11) = txtContacts.Value
            strEventDetails(12) = strCurrentDate

            ' Stored as the string "0", which is sent as the EventPublish value of the new row.
            strEventDetails(13) = 0


            'Generate summary,
            strEventDetails(5) = Trim(Mid(strEventDetails(5), 1, 40))
            ' When exactly 40 characters remain, the text is cut back to its last space, keeping
            ' that space. If the last space is at position 35, the first 35 characters are kept.
            ' If there is no space, InStrRev returns 0 and the summary becomes empty.
            If Len(strEventDetails(5)) = 40 Then strEventDetails(5) = Mid(strEventDetails(5), 1, InStrRev(strEventDetails(5), " ", -1, CompareMethod.Text))

            strFields = "(EventTitle, CategoryID, EventLocation, EventStartDate, EventEndDate, EventSummary, EventDetails, EventTime, EventCost, EventLink, EventEmail, EventContact, DateEntered, LastEdit, EventPublish)"
            strValues = "(@EventTitle, @CategoryID, @EventLocation, @EventStartDate, @EventEndDate, @EventSummary, @EventDetails, @EventTime, @EventCost, @EventLink, @EventEmail, @EventContact, @DateEntered, @LastEdit, @EventPublish)"
            ' Fifteen parameters match the fifteen names in strValues by name. DateEntered and
            ' LastEdit both take the same current-date string from index 12.
            Dim sqlParams(14) As SqlClient.SqlParameter
            sqlParams(0) = New SqlClient.SqlParameter("@EventTitle", strEventDetails(0))
            sqlParams(1) = New SqlClient.SqlParameter("@CategoryID", strEventDetails(1))
            sqlParams(2) = New SqlClient.SqlParameter("@EventLocation", strEventDetails(2))
            sqlParams(3) = New SqlClient.SqlParameter("@EventStartDate", strEventDetails(3))
            sqlParams(4) = New SqlClient.SqlParameter("@EventEndDate", strEventDetails(4))
            sqlParams(5) = New SqlClient.SqlParameter("@EventSummary", strEventDetails(5))
            sqlParams(6) = New SqlClient.SqlParameter("@EventDetails", strEventDetails(6))
            sqlParams(7) = New SqlClient.SqlParameter("@EventTime", strEventDetails(7))
            sqlParams(8) = New SqlClient.SqlParameter("@EventCost", strEventDetails(8))
            sqlParams(9) = New SqlClient.SqlParameter("@EventLink", If(strEventDetails(9), ""))
            sqlParams(10) = New SqlClient.SqlParameter("@EventEmail", strEventDetails(10))
            sqlParams(11) = New SqlClient.SqlParameter("@EventContact", strEventDetails(11))
            sqlParams(12) = New SqlClient.SqlParameter("@DateEntered", strEventDetails(12))
            sqlParams(13) = New SqlClient.SqlParameter("@LastEdit", strEventDetails(12))
            sqlParams(14) = New SqlClient.SqlParameter("@EventPublish", strEventDetails(13))
            ' The insert and the ID lookup run as one batch on one connection, so @@IDENTITY
            ' refers to the insert just made. The reader returns the new EventID.
            strSQL = "Insert Into tbl_EventCalendar " & strFields & " Values " & strValues & ";Select EventID From tbl_EventCalendar Where EventID = @@IDENTITY"
            Dim dtrIDCheck As SqlClient.SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, sqlParams)

            'Retrieve Event ID
            If dtrIDCheck.Read Then
                intEventID = dtrIDCheck("EventID")
            End If
            dtrIDCheck.Close()
            dtrIDCheck = Nothing

            'Ready to save Image if added
            Save_Image(intEventID)

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Loops over every posted file and handles only GIF and JPEG content types. Each accepted file
    ''' is measured by decoding it, then written with its name, size and bytes to the event's row.
    ''' </summary>
    Function Save_Image(ByVal EventID)
        Dim intLoop, intFileSize As Integer
        Dim mbyFile1() As Byte
        Dim strFileName, strFileType, strTemp As String
        Dim intFileStartPos, intFileEndPos, intLength As Integer
        Dim objStream As System.IO.Stream
        Dim intHeight, intWidth As Integer
        Dim imgTemp As System.Drawing.Image
        Dim intAllowedFileSize As Integer = System.Configuration.ConfigurationSettings.AppSettings("UploadSize")
        Dim myFiles As Web.HttpFileCollection
        Dim myPostedFile As Web.HttpPostedFile
        Dim sqlParam(4) As SqlClient.SqlParameter

        myFiles = Request.Files

        For intLoop = 0 To myFiles.Count - 1
            myPostedFile = myFiles.Item(intLoop)
            Select Case myPostedFile.ContentType
                Case "image/gif", "image/pjpeg", "image/jpeg"
                    intFileSize = myPostedFile.ContentLength
                    ' The size in KB is rounded by CInt (to even on .5) before it is compared with
                    ' the UploadSize setting. With a setting of 100, a 102,900-byte file gives
                    ' 100.49, rounds to 100 and is accepted; 103,000 bytes gives 100.59, rounds to
                    ' 101 and is skipped.
                    If CInt(intFileSize / 1024) <= intAllowedFileSize Then
                        ReDim mbyFile1(0 To intFileSize - 1)
                        strFileName = myPostedFile.FileName
                        intFileEndPos = Len(strFileName)
                        ' Keeps only the part after the last backslash of the client path:
                        ' "C:\pics\a.jpg" has length 13 and its last backslash at 8, so Mid takes
                        ' 5 characters from position 9, giving "a.jpg". A name without a backslash
                        ' is kept whole.
                        intFileStartPos = InStrRev(strFileName, "\")
                        strFileName = Mid(strFileName, intFileStartPos + 1, intFileEndPos - intFileStartPos)
                        objStream = myPostedFile.InputStream
                        objStream.Read(mbyFile1, 0, intFileSize)

                        Select Case myPostedFile.ContentType
                            Case "image/gif", "image/pjpeg", "image/jpeg"
                                Try
                                    ' Reading the bytes moved the stream to its end, so it is
                                    ' rewound before Image.FromStream decodes it to get the width
                                    ' and height.
                                    objStream.Position = 0
                                    imgTemp = System.Drawing.Image.FromStream(objStream)
                                    intWidth = imgTemp.Width
                                    intHeight = imgTemp.Height
                                    imgTemp.Dispose()
                                Catch objErr As Exception
                                    ' When decoding fails, the message is written into the page
                                    ' and the name is cleared, so that the bytes are not stored.
                                    Response.Write(objErr.Message)
                                    strFileName = ""
                                End Try

                        End Select
                        If strFileName <> "" Then
                            ' Every accepted file writes to the same EventFile1 to EventImage1
                            ' columns of one row, so with several uploads the last one processed
                            ' is what remains.
                            strSQL = "UPDATE tbl_EventCalendar Set EventFile1 = @EventFile1, EventWidth1 = @EventWidth1, EventHeight1 = @EventHeight1, EventSize1 = @EventSize1, EventImage1 = @EventImage1 Where EventID = " & EventID
                            sqlParam(0) = New SqlClient.SqlParameter("@EventFile1", SqlDbType.NVarChar, 255, "EventFile1")
                            sqlParam(0).Value = strFileName
                            sqlParam(1) = New SqlClient.SqlParameter("@EventWidth1", SqlDbType.Int, 4, "EventWidth1")
                            sqlParam(1).Value = intWidth
                            sqlParam(2) = New SqlClient.SqlParameter("@EventHeight1", SqlDbType.Int, 4, "EventHeight1")
                            sqlParam(2).Value = intHeight
                            sqlParam(3) = New SqlClient.SqlParameter("@EventSize1", SqlDbType.Int, 4, "EventSize1")
                            sqlParam(3).Value = intFileSize
                            sqlParam(4) = New SqlClient.SqlParameter("@EventImage1", SqlDbType.Image, mbyFile1.Length, "EventImage1")
                            sqlParam(4).Value = mbyFile1

                            Dim intRows As Integer = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, sqlParam)
                        End If
                    End If
            End Select
        Next
    End Function

    ''' <summary>
    ''' Builds an HTML message and sends it from and to the SysAdminEmail address in the
    ''' configuration. Any exception it raises reaches the empty Catch in Page_Load.
    ''' </summary>
    Function SendNotificationEmail()
        Dim objSendMail As SendEmail
        Dim strMessage, strText, strFrom As String

        Dim strEmailTo As String = System.Configuration.ConfigurationSettings.AppSettings("SysAdminEmail")

        objSendMail = New SendEmail
        objSendMail.EmailFormat = "HTML"
        objSendMail.FromEmail = strEmailTo
        objSendMail.FromName = "Administrator"
        objSendMail.RecipientEmail = strEmailTo
        objSendMail.RecipientName = "Administrator"
        objSendMail.EmailRecipientType = "To"

        strMessage = "New event posted for publishing, please review!"
        objSendMail.EmailMessage = objSendMail.ReplaceTags(strMessage, strEmailTo)
        objSendMail.EmailSubject = "New Event Posted"
        objSendMail.SendEmailTo()

    End Function
End Class
