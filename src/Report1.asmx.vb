Imports System.Xml
Imports System.Web.Services

<WebService(Namespace:="http://tempuri.org/")> _
Public Class Report1
    Inherits System.Web.Services.WebService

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
        components = New System.ComponentModel.Container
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
    ''' ID must be set before GetReportDetails, which fills Name, Description and Report for that
    ''' ID.
    ''' </summary>
    <WebMethod()> _
    Public Function GetReportByID(ByVal intReportID As Integer) As Xml.XmlDocument

        'Instantiate Objects used
        Dim objReportDetails As New ReportDetails
        Dim xmlDoc As New XmlDocument
        Dim IsError As Boolean = False

        With objReportDetails
            .ID = intReportID
            ' An unknown ID gives no document rather than one with empty fields.
            If Not .GetReportDetails() Then Return Nothing

            ' Name and Description become element text, so ampersands and angle brackets are
            ' escaped before LoadXml. The Report body sits in a CDATA section, split wherever the
            ' body itself holds the ]]> that would end it.
            .Name = Replace(Replace(Replace(.Name, "&", "&amp;"), "<", "&lt;"), ">", "&gt;")
            .Description = Replace(Replace(Replace(.Description, "&", "&amp;"), "<", "&lt;"), ">", "&gt;")

            Dim strReportXml As String

            strReportXml = "<ReportDetails>" & _
                "<ReportID>" & .ID.ToString & "</ReportID>" & _
                "<ReportName>" & .Name & "</ReportName>" & _
                "<Description>" & .Description & "</Description>" & _
                "<Report><![CDATA[" & Replace(.Report, "]]>", "]]]]><![CDATA[>") & "]]></Report>" & _
                "</ReportDetails>"

            ' Callers get SystemReport as the root, with one ReportDetails child holding ReportID,
            ' ReportName, Description and Report.
            strReportXml = "<SystemReport>" & strReportXml & "</SystemReport>"
            xmlDoc.LoadXml(strReportXml)

            Return xmlDoc
        End With

    End Function

End Class
