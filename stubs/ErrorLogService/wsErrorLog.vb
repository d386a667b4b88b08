' Stand-in for the outside error-log web service (wserrorlog.asmx) that the application's
' ErrService.wsErrorLog client calls: the same SOAP contract, and each report it receives is
' stored as a file in the folder that the ReportFolder setting names.
Imports System.IO
Imports System.Web.Services

<WebService(Namespace:="http://tempuri.org/EventsWebServices/Service1")> _
<WebServiceBinding(Name:="wsErrorLogSoap")> _
Public Class wsErrorLog
    Inherits WebService

    <WebMethod()> _
    Public Function ComposeErrorReport(ByVal ReportDetails As String) As Object
        Dim strFolder As String = Server.MapPath(System.Configuration.ConfigurationManager.AppSettings("ReportFolder"))
        Directory.CreateDirectory(strFolder)
        Dim strFile As String = Path.Combine(strFolder, DateTime.Now.ToString("yyyyMMddHHmmssfff") & "-" & Guid.NewGuid().ToString("N") & ".htm")
        File.WriteAllText(strFile, ReportDetails)
        Return Path.GetFileName(strFile)
    End Function

End Class
