Imports System.Configuration
Imports System.Data
Imports Microsoft.ApplicationBlocks.Data
Imports System.Xml
Imports System.Web.Services

<WebService(Namespace:="http://tempuri.org/SyraBex/wsLocationRoster")> _
Public Class wsLocationRoster
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' The connection string is read from the ERSDSN app setting each time a service instance is
    ''' created.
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

    ''' <summary>
    ''' Returns every tbl_VERSRoster row for the location in DataSet XML layout, with a NewDataSet
    ''' root and one Table element per row.
    ''' </summary>
    <WebMethod()> Public Function GetLocationRoster(ByVal LocationID As Integer) As XmlDocument
        'Instantiate Dataset and xml document object
        Dim dsLocRoster As DataSet
        Dim xmlDoc As New XmlDocument

        strSQL = "Select * From tbl_VERSRoster Where fkLocationID = " & LocationID

        ' If the query or the load throws, control falls past the Try and the function returns
        ' Nothing.
        Try
            'Call Sub to execute SQL command
            dsLocRoster = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

            xmlDoc.LoadXml(dsLocRoster.GetXml)
            Return xmlDoc
        Catch Ex As Exception

        End Try

    End Function

End Class
