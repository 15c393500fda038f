Imports System.Net
Imports System.Net.Http
Imports TestSupport
Imports Xunit

' The Health Monitor on the running site (SITE_URL): its web service and its module page.
Public Class HealthMonitorTests

    ''' <summary>
    ''' Relative to SiteClient.SiteUrl; the web method's name ends the path of the POST.
    ''' </summary>
    Private Const Service As String = "DesktopModules/DrameTra/HealthMonitor/HealthMonitor.asmx/CheckHealth"

    Private Shared Function HealthChecksLogged() As Integer
        Return CInt(SiteDatabase.Scalar("SELECT COUNT(*) FROM EventLog WHERE LogTypeKey = 'HEALTH_MONITOR'"))
    End Function

    Private Shared Function LastHealthCheckProperties() As String
        Return CStr(SiteDatabase.Scalar("SELECT LogProperties FROM EventLog WHERE LogTypeKey = 'HEALTH_MONITOR' ORDER BY LogEventID DESC LIMIT 1"))
    End Function

    Private Shared Function CheckHealth(saveLog As Boolean) As String
        ' SaveLog is posted as "true" or "false".
        Dim form As New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"SaveLog", saveLog.ToString().ToLowerInvariant()}})
        Using client As New HttpClient(), response = client.PostAsync(SiteClient.SiteUrl & Service, form).Result
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            ' The response is decoded so the health XML, which the service returns as escaped
            ' text, can be matched as markup.
            Return WebUtility.HtmlDecode(response.Content.ReadAsStringAsync().Result)
        End Using
    End Function

    <Fact>
    Public Sub CheckHealth_WithoutSaveLog_ReturnsTheHealthXmlAndLogsNothing()
        ' Nothing may be logged, so the HEALTH_MONITOR count must be unchanged after the call.
        Dim before = HealthChecksLogged()
        Dim xml = CheckHealth(False)
        Assert.Matches("<health><status>OK</status><hostName>[^<]+</hostName><url>http://[^<]+</url><licenseActivated>False</licenseActivated>", xml)
        Assert.Equal(before, HealthChecksLogged())
    End Sub

    <Fact>
    Public Sub CheckHealth_WithSaveLog_LogsTheCheckUnderHealthMonitor()
        Dim before = HealthChecksLogged()
        Dim xml = CheckHealth(True)
        Assert.Contains("<health>", xml)
        Assert.Equal(before + 1, HealthChecksLogged())
        ' The row with the highest LogEventID is taken as the one this call just wrote.
        Dim properties = LastHealthCheckProperties()
        Assert.Contains("License Activated: False", properties)
        Assert.Matches("HostName: [^;]+; URL: http://", properties)
    End Sub

    <Fact>
    Public Sub HealthView_ShowsTheLicenceMessageInsteadOfTheChecks()
        Dim host = SiteClient.SignedIn("host", "host123!")
        Dim page = host.Get(host.PageUrl("Health Monitor"))
        Assert.Contains("This module needs a valid licence or trial.", page)
        Assert.DoesNotContain("An error has occurred", page)
        ' "healthCheckNow" must not appear, which shows the checks themselves are not rendered for
        ' host.
        Assert.DoesNotContain("healthCheckNow", page)
    End Sub

End Class
