Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' Drives the running site as a browser would: keeps its cookies, follows redirects, and posts
''' a page's form back with the page's hidden fields (__VIEWSTATE, __EVENTVALIDATION, ...).
''' </summary>
Public Class Browser
    Public Const BaseUrl As String = "http://127.0.0.1:8080/"
    Public Const ConnectionString As String = "Data Source=127.0.0.1,1433;Initial Catalog=ERS;User ID=ers;Password=ers;"
    Public Shared ReadOnly RepositoryRoot As String = FindRoot()
    Public ReadOnly objClient As HttpClient
    Public Html As String
    Public Url As Uri

    ''' <summary>With a user agent, Mono also writes the validators' browser script.</summary>
    Public Sub New(Optional ByVal strUserAgent As String = Nothing)
        Dim objHandler As New HttpClientHandler With {.CookieContainer = New CookieContainer()}
        objClient = New HttpClient(objHandler) With {.BaseAddress = New Uri(BaseUrl)}
        If strUserAgent IsNot Nothing Then objClient.DefaultRequestHeaders.UserAgent.ParseAdd(strUserAgent)
    End Sub

    Public Function [Get](ByVal strPath As String) As String
        Return Read(objClient.GetAsync(strPath).Result)
    End Function

    ''' <summary>Posts the current page's form: its hidden fields, then the given values.</summary>
    Public Function Post(ByVal colFields As Dictionary(Of String, String)) As String
        Dim colValues As New Dictionary(Of String, String)
        For Each objInput As Match In Regex.Matches(Html, "<input[^>]*type=""hidden""[^>]*>", RegexOptions.IgnoreCase)
            Dim strName As String = Attribute(objInput.Value, "name")
            If strName <> "" Then colValues(strName) = Attribute(objInput.Value, "value")
        Next
        For Each objField As KeyValuePair(Of String, String) In colFields
            colValues(objField.Key) = objField.Value
        Next
        Dim strAction As String = Attribute(Regex.Match(Html, "<form[^>]*>", RegexOptions.IgnoreCase).Value, "action")
        Return Read(objClient.PostAsync(New Uri(Url, strAction), New FormUrlEncodedContent(colValues)).Result)
    End Function

    Public Function LogOn(Optional ByVal strUsername As String = "admin", Optional ByVal strPassword As String = "admin") As String
        [Get]("logon1.aspx")
        Return Post(New Dictionary(Of String, String) From {{"txtUsername", strUsername}, {"txtPassword", strPassword}, {"btnLogon", "Log On"}})
    End Function

    Public Shared Function Attribute(ByVal strTag As String, ByVal strName As String) As String
        Dim objMatch As Match = Regex.Match(strTag, "\s" & strName & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(objMatch.Success, WebUtility.HtmlDecode(objMatch.Groups(1).Value), "")
    End Function

    Private Shared Function FindRoot() As String
        Dim strFolder As String = AppContext.BaseDirectory
        Do Until IO.File.Exists(IO.Path.Combine(strFolder, "start.sh"))
            strFolder = IO.Path.GetDirectoryName(strFolder.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        Return strFolder
    End Function

    Private Function Read(ByVal objResponse As HttpResponseMessage) As String
        Url = objResponse.RequestMessage.RequestUri
        Html = objResponse.Content.ReadAsStringAsync().Result
        Return Html
    End Function
End Class

''' <summary>Test data that no page makes, written straight to the database.</summary>
Public Module Database
    Public Function Scalar(ByVal strSQL As String, ByVal ParamArray arrValues() As Object) As Object
        Using cn As New System.Data.SqlClient.SqlConnection(Browser.ConnectionString)
            cn.Open()
            Dim cmd As New System.Data.SqlClient.SqlCommand(strSQL, cn)
            For i As Integer = 0 To arrValues.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Inserts a row and returns its new identity.</summary>
    Public Function NewID(ByVal strSQL As String, ByVal ParamArray arrValues() As Object) As Integer
        Return CInt(Scalar(strSQL & "; SELECT SCOPE_IDENTITY()", arrValues))
    End Function

    ''' <summary>A short unique text, so that a test's rows do not meet another run's.</summary>
    Public Function Tag() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function
End Module
