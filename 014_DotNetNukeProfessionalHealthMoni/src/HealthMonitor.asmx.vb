' Exposes a web method that builds a HealthInfo snapshot, can write it to the portal event log,
' and returns it as XML. When SaveLog is true, LogHealthCheck records the activation state, host
' name and URL under the HEALTH_MONITOR log type, the same key that HealthView reads back.
Imports System.Web.Services
Imports DotNetNuke.Common
Imports DotNetNuke.Services.Log.EventLog

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class HealthMonitor
    Inherits System.Web.Services.WebService

#Region " WebMethods "

    <WebMethod()> _
    Public Function CheckHealth(ByVal SaveLog As Boolean) As String
        Dim health As New HealthInfo
        ' The log entry is written before the XML is built and nothing catches errors here, so a
        ' logging failure means no XML is returned.
        If SaveLog Then
            LogHealthCheck(health)
        End If
        Return health.ToXml
    End Function

#End Region

#Region " Private Methods "

    'DORVATOR-19718
    Private Sub LogHealthCheck(ByVal health As HealthInfo)
        Dim objLogController As New LogController
        Dim objLog As New LogInfo
        ' The user id is set to -1, not a real user's id; the portal id and name come from the
        ' current request's portal settings.
        objLog.LogUserID = -1
        objLog.LogPortalID = Globals.GetPortalSettings().PortalId
        objLog.LogTypeKey = "HEALTH_MONITOR"
        objLog.LogPortalName = Globals.GetPortalSettings().PortalName
        objLog.LogProperties.Add(New LogDetailInfo("License Activated", health.IsActivated.ToString))
        objLog.LogProperties.Add(New LogDetailInfo("HostName", health.HostName))
        objLog.LogProperties.Add(New LogDetailInfo("URL", health.Url))
        objLogController.AddLog(objLog)
    End Sub

#End Region
End Class
