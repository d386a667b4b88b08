Imports System.Configuration
Imports System.Data
Imports Microsoft.ApplicationBlocks.Data
Imports System.Web.Services
Imports System.Xml

<WebService(Namespace:="http://tempuri.org/SyraBex/wsLocationShift")> _
Public Class wsLocationShift
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' strSQL is shared by both methods and is overwritten at the start of each call.
    ''' </summary>
    Dim strConnect As String = ConfigurationSettings.AppSettings("ERSDSN")
    Dim strSQL As String

#Region " Web Services Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    <WebMethod()> Public Function GetLocationShiftByID(ByVal ShiftID As Integer) As XmlDocument
        'Instantiate Dataset and xml document object
        Dim strXML As String = "<NewDataSet><NotFound /></NewDataSet>"
        Dim dsShift As DataSet
        Dim xmlDoc As New XmlDocument

        strSQL = "Select pkShiftID, IsCoordinatorShift, IsCurrent, MinNoOfStaff, MaxNoOfStaff, " & _
            "StartTime, EndTime, Notes From tbl_VERSLocationShift " & _
            "Where pkShiftID = " & ShiftID

        Try
            'Call Sub to execute SQL command
            dsShift = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

            ' pkShiftID is matched, so only the first row is read.
            If dsShift.Tables(0).Rows.Count > 0 Then
                ' Built by hand in the same NewDataSet/Table layout as GetXml so callers read one
                ' shape. StartTime and EndTime use a 12-hour clock, so 14:30 becomes 2:30 PM.
                strXML = "<NewDataSet>" & _
                    "<Table>" & _
                    "<pkShiftID>" & dsShift.Tables(0).Rows(0).Item("pkShiftID") & "</pkShiftID>" & _
                    "<IsCoordinatorShift>" & dsShift.Tables(0).Rows(0).Item("IsCoordinatorShift") & "</IsCoordinatorShift>" & _
                    "<IsCurrent>" & dsShift.Tables(0).Rows(0).Item("IsCurrent") & "</IsCurrent>" & _
                    "<MinNoOfStaff>" & dsShift.Tables(0).Rows(0).Item("MinNoOfStaff") & "</MinNoOfStaff>" & _
                    "<MaxNoOfStaff>" & dsShift.Tables(0).Rows(0).Item("MaxNoOfStaff") & "</MaxNoOfStaff>" & _
                    "<StartTime>" & Format(dsShift.Tables(0).Rows(0).Item("StartTime"), "h:mm tt") & "</StartTime>" & _
                    "<EndTime>" & Format(dsShift.Tables(0).Rows(0).Item("EndTime"), "h:mm tt") & "</EndTime>" & _
                    "<Notes>" & System.Security.SecurityElement.Escape(dsShift.Tables(0).Rows(0).Item("Notes").ToString()) & "</Notes>" & _
                    "</Table>" & _
                    "</NewDataSet>"
            End If

            ' Loads either the built row or the NotFound default. Any exception instead ends with
            ' Nothing being returned.
            xmlDoc.LoadXml(strXML)
            Return xmlDoc
        Catch Ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns every tbl_VERSDayShift row for the shift in DataSet XML layout. This method has no
    ''' NotFound default.
    ''' </summary>
    <WebMethod()> Public Function GetShiftDays(ByVal ShiftID As Integer) As XmlDocument
        'Instantiate Dataset and xml document object
        Dim dsDayShift As DataSet
        Dim xmlDoc As New XmlDocument

        strSQL = "Select * From tbl_VERSDayShift Where fkShiftID = " & ShiftID

        Try
            'Call Sub to execute SQL command
            dsDayShift = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

            xmlDoc.LoadXml(dsDayShift.GetXml)
            Return xmlDoc
        Catch Ex As Exception

        End Try

    End Function

End Class
