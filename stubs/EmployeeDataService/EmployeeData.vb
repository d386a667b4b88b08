' Stand-in for the outside employee-data web service (getemployeedata.asmx) that the application's
' RalvibexEmployeeData.EmployeeData client calls: the same SOAP contract for the one operation the
' application uses, SelectSQl, which runs the query on the employee database that the EmployeeDSN
' setting names. The Contact table is created there from contacts.sql on first use.
Imports System.Data.SqlClient
Imports System.Web.Services

<WebService(Namespace:="RALVIBEX.EmployeeData")> _
<WebServiceBinding(Name:="EmployeeDataSoap")> _
Public Class EmployeeData
    Inherits WebService

    <WebMethod()> _
    Public Function SelectSQl(ByVal strSelect As String) As DataSet
        Using cn As New SqlConnection(System.Configuration.ConfigurationManager.AppSettings("EmployeeDSN"))
            cn.Open()
            Try
                Call New SqlCommand("SELECT COUNT(*) FROM Contact", cn).ExecuteScalar()
            Catch
                Call New SqlCommand(IO.File.ReadAllText(Server.MapPath("~/contacts.sql")), cn).ExecuteNonQuery()
            End Try
            Dim ds As New DataSet()
            Call New SqlDataAdapter(strSelect, cn).Fill(ds)
            Return ds
        End Using
    End Function

End Class
