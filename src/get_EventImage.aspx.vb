Option Explicit On 

Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Configuration.ConfigurationSettings

''' <summary>
''' Streams one stored event file, kept in tbl_EventCalendar, back to the browser as the whole
''' response. On a first request, Page_Load takes EventID from the query string and looks up that
''' row's file name and binary content with a parameterized query. It then gets a MIME type from
''' SetContentType, based on the file name's last three letters, and writes the bytes. Response.End
''' stops all further page output.
''' </summary>
Public Class Get_EventImage
    Inherits System.Web.UI.Page

    Private strSQL As String
    Private strConnect As String = AppSettings("ERSDSN")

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

        Dim strEventID As String = "", _
            arrImage As Object, _
            strContentType As Object = "", _
            strFileName As String = "", _
            intReadBytes As Integer = 0

        If Not Page.IsPostBack Then

            ' If EventID is missing or blank, strEventID stays empty, no query runs, and the
            ' response ends with no body.
            If Request.QueryString("EventID") <> "" Then strEventID = Trim(Request.QueryString("EventID"))

            If strEventID <> "" Then

                strSQL = "Select EventFile1, EventImage1 From tbl_EventCalendar" & _
                    " Where EventID = @EventID"

                Dim reader As SqlDataReader

                reader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlParameter("@EventID", strEventID))

                ' Only the first matching row is used; if none matches, nothing is written.
                If reader.Read() Then

                    If Not IsDbNull(reader("EventFile1")) Then strFileName = reader("EventFile1")
                    If Not IsDbNull(reader("EventImage1")) Then arrImage = reader("EventImage1")

                    strContentType = SetContentType(strFileName)

                    Response.Clear()
                    Response.ContentType = strContentType
                    Response.AddHeader("Content-Disposition", "filename=" & strFileName)
                    Response.BinaryWrite(CType(arrImage, Byte()))

                End If

                reader.Close()

            End If

            ' Ends the response whether or not a row was found, so no page markup follows the
            ' binary data.
            Response.End()

        End If

    End Sub

    Function SetContentType(ByVal strFileName) As String

        SetContentType = ""

        If Len(strFileName) <> 0 Then

            ' Mid from position Len-2 takes the last three characters, compared
            ' case-insensitively. For example, "photo.JPG" (length 9) gives Mid(...,7,3) = "JPG",
            ' which maps to image/jpeg. Any other extension leaves the type empty.
            If UCase(Mid(strFileName, Len(strFileName) - 2, 3)) = "GIF" Then SetContentType = "image/gif"
            If UCase(Mid(strFileName, Len(strFileName) - 2, 3)) = "JPG" Then SetContentType = "image/jpeg"

        End If

    End Function

End Class
