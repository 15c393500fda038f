Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports MySqlConnector
Imports Xunit

' The Health Monitor on the running site (SITE_URL): its web service and its module page.
Public Class HealthMonitorTests

    Private Shared ReadOnly SiteUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080/").TrimEnd("/"c) & "/"
    Private Shared ReadOnly ConnectionString As String = "Server=127.0.0.1;Port=" & If(Environment.GetEnvironmentVariable("DB_PORT"), "3307") & ";Database=dnn;User ID=dnn;Password=dnn"
    Private Const Service As String = "DesktopModules/DrameTra/HealthMonitor/HealthMonitor.asmx/CheckHealth"

    Private Shared Function HealthChecksLogged() As Integer
        Using connection As New MySqlConnection(ConnectionString)
            connection.Open()
            Return CInt(New MySqlCommand("SELECT COUNT(*) FROM EventLog WHERE LogTypeKey = 'HEALTH_MONITOR'", connection).ExecuteScalar())
        End Using
    End Function

    Private Shared Function LastHealthCheckProperties() As String
        Using connection As New MySqlConnection(ConnectionString)
            connection.Open()
            Return CStr(New MySqlCommand("SELECT LogProperties FROM EventLog WHERE LogTypeKey = 'HEALTH_MONITOR' ORDER BY LogEventID DESC LIMIT 1", connection).ExecuteScalar())
        End Using
    End Function

    Private Shared Function CheckHealth(client As HttpClient, saveLog As Boolean) As String
        Dim form As New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"SaveLog", saveLog.ToString().ToLowerInvariant()}})
        Using response = client.PostAsync(SiteUrl & Service, form).Result
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            Return WebUtility.HtmlDecode(response.Content.ReadAsStringAsync().Result)
        End Using
    End Function

    <Fact>
    Public Sub CheckHealth_WithoutSaveLog_ReturnsTheHealthXmlAndLogsNothing()
        Dim before = HealthChecksLogged()
        Dim xml = CheckHealth(New HttpClient(), False)
        Assert.Matches("<health><status>OK</status><hostName>[^<]+</hostName><url>http://[^<]+</url><licenseActivated>False</licenseActivated>", xml)
        Assert.Equal(before, HealthChecksLogged())
    End Sub

    <Fact>
    Public Sub CheckHealth_WithSaveLog_LogsTheCheckUnderHealthMonitor()
        Dim before = HealthChecksLogged()
        Dim xml = CheckHealth(New HttpClient(), True)
        Assert.Contains("<health>", xml)
        Assert.Equal(before + 1, HealthChecksLogged())
        Dim properties = LastHealthCheckProperties()
        Assert.Contains("License Activated: False", properties)
        Assert.Matches("HostName: [^;]+; URL: http://", properties)
    End Sub

    <Fact>
    Public Sub HealthView_ShowsTheLicenceMessageInsteadOfTheChecks()
        Dim client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
        Dim login = client.GetStringAsync(SiteUrl & "Default.aspx?ctl=Login").Result
        Dim fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(login, "<input[^>]*type=""hidden""[^>]*name=""([^""]+)""[^>]*value=""([^""]*)""")
            fields(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For Each id In {"txtUsername", "txtPassword", "cmdLogin"}
            Dim name = Regex.Match(login, "name=""([^""]*" & id & ")""").Groups(1).Value
            fields(name) = If(id = "txtUsername", "host", If(id = "txtPassword", "host123!", "Login"))
        Next
        Dim action = WebUtility.HtmlDecode(Regex.Match(login, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
        client.PostAsync(New Uri(New Uri(SiteUrl & "Default.aspx"), action), New FormUrlEncodedContent(fields)).Wait()
        Dim home = client.GetStringAsync(SiteUrl & "Default.aspx").Result
        Dim link = WebUtility.HtmlDecode(Regex.Match(home, "<a[^>]*href=""([^""]*)""[^>]*>\s*Health Monitor\s*</a>").Groups(1).Value)
        Dim page = client.GetStringAsync(New Uri(New Uri(SiteUrl), link)).Result
        Assert.Contains("This module needs a valid licence or trial.", page)
        Assert.DoesNotContain("An error has occurred", page)
        Assert.DoesNotContain("healthCheckNow", page)
    End Sub

End Class
