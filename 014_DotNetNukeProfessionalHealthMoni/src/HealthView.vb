' A module control that lists the current portal's recent health-check log entries and links to
' the full log viewer. On the first, non-postback load it indexes the log type definitions by key,
' binds up to 20 HEALTH_MONITOR entries to the repeater, and then registers the client script.
' GetLogViewerLink relies on BindData having already set the repeater's visibility, so it must run
' after binding.
Imports DotNetNuke.Common
Imports DotNetNuke.Entities.Tabs
Imports DotNetNuke.Framework
Imports DotNetNuke.Professional.Entities.Modules
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Log.EventLog
Imports DotNetNuke.UI.Utilities

Public Class HealthView
    Inherits LicensedModuleBase

#Region " Controls "

    Protected lblLastPing As System.Web.UI.WebControls.Label
    Protected lblLastAppRestart As System.Web.UI.WebControls.Label
    Protected dlLog As System.Web.UI.WebControls.Repeater
    Protected divNoResults As System.Web.UI.WebControls.Panel
    Protected lblNoResults As System.Web.UI.WebControls.Label

#End Region

#Region " Private Shared Members "

    ''' <summary>
    ''' Each control instance creates its own controller, and every log lookup in this class uses
    ''' it.
    ''' </summary>
    Private ReadOnly logCtlr As New LogController

#End Region

#Region " Private Members "

    ''' <summary>
    ''' Both collections are filled only on the first load and stay Nothing on postbacks.
    ''' </summary>
    Private _arrLogTypeInfo As IDictionary(Of String, LogTypeInfo)
    Private _htLogTypeInfo As Hashtable

#End Region

#Region " Event Handlers "

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        Try
            If Not Page.IsPostBack Then
                _arrLogTypeInfo = logCtlr.GetLogTypeInfoDictionary()
                _htLogTypeInfo = New Hashtable
                For Each objLogTypeInfo As LogTypeInfo In _arrLogTypeInfo.Values
                    ' The types are re-indexed by LogTypeKey so that GetMyLogType can find a type
                    ' by its key.
                    _htLogTypeInfo.Add(objLogTypeInfo.LogTypeKey, objLogTypeInfo)
                Next
                BindData()
            End If

            ' The script is registered on every request, including postbacks, so it stays on the
            ' page.
            jQuery.RequestDorvatorPluginsRegistration()
            Dim js As String = String.Format("<script src='{0}js/jquery.healthmonitor.js' type='text/javascript' ></script>", ControlPath)
            ClientAPI.RegisterClientScriptBlock(Page, "healthmonitor", js)
        Catch exc As Exception
            'Module failed to load
            Exceptions.ProcessModuleLoadException(Me, exc)
        End Try
    End Sub

#End Region

#Region " Public Methods "

    Public Function GetPropertiesText(ByVal obj As Object) As String
        ' Each bound item must be a LogInfo, because DirectCast throws on any other type. Property
        ' values are HTML-encoded, while property names are written as they are.
        Dim objLogInfo As LogInfo = DirectCast(obj, LogInfo)
        Dim ppts As LogProperties = objLogInfo.LogProperties
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To ppts.Count - 1
            Dim objPpt As LogDetailInfo = CType(ppts(i), LogDetailInfo)
            sb.AppendFormat("<div><span class='NormalBold'>{0}:</span> {1}</div>", objPpt.PropertyName, Server.HtmlEncode(objPpt.PropertyValue))
        Next
        Return sb.ToString
    End Function

    Protected Function GetMyLogType(ByVal logTypeKey As String) As LogTypeInfo
        ' An unknown key returns an empty LogTypeInfo, not Nothing.
        If _htLogTypeInfo(logTypeKey) IsNot Nothing Then
            Dim objLogTypeInfo As LogTypeInfo = DirectCast(_htLogTypeInfo(logTypeKey), LogTypeInfo)
            Return objLogTypeInfo
        End If
        Return New LogTypeInfo
    End Function

#End Region

#Region " Private Methods "

    Private Sub BindData()
        'Get the entries from the log
        Dim totalRecords As Integer = 0
        Dim lastRecords As Integer = 20
        ' The first page of at most 20 HEALTH_MONITOR entries is requested for the current portal.
        Dim logs As List(Of LogInfo) = logCtlr.GetLogs(PortalSettings.PortalId, "HEALTH_MONITOR", lastRecords, 0, totalRecords)
        ' GetLogViewerLink later reads this Visible flag to choose between the log link and the
        ' no-results panel.
        If logs.Count > 0 Then
            dlLog.Visible = True
            dlLog.DataSource = logs
            dlLog.DataBind()
        Else
            dlLog.Visible = False
        End If
    End Sub

    Protected Function LastCheck(ByVal key As String) As String
        Dim totalRecords As Integer = 1
        ' A single entry is requested for the key; when there is none, the localized "Never" text
        ' is returned in place of a date.
        Dim logs As List(Of LogInfo) = logCtlr.GetLogs(PortalSettings.PortalId, key, 1, 0, totalRecords)
        If logs.Count = 0 Then
            Return LocalizeString("Never")
        End If
        ' The date is formatted with the current culture's default format.
        Return logs(0).LogCreateDate.ToString()
    End Function

    Protected Function GetActivationLink(ByVal messageKey As String) As String
        ' The URL and the link text both come from this control's resource file.
        Dim activationUrl As String = Localization.GetString("Ping.Activation.Url", LocalResourceFile)
        Dim friendlyActivationUrl As String = Localization.GetString(messageKey, LocalResourceFile)
        Return String.Format("<a class=""dorvatorPrimaryAction"" href=""{0}"" >{1}</a>", activationUrl, friendlyActivationUrl)
    End Function

    Protected Function GetLogViewerLink() As String

        ' When nothing was bound, the no-results panel is shown and an activation link is returned
        ' in place of the log viewer link.
        If Not dlLog.Visible Then
            divNoResults.Visible = True
            Return GetActivationLink("Ping.ServerLog.Text")
        End If
        divNoResults.Visible = False
        Dim objTabController As New TabController
        ' This depends on a page named "Log Viewer" existing in this portal.
        Dim objTab As TabInfo = objTabController.GetTabByName("Log Viewer", PortalId)
        Dim tabId As Integer = objTab.TabID
        Dim link As String
        Dim additionalParams(0) As String
        ' The URL carries LogTypeKey=HEALTH_MONITOR, the same key the web service uses when it
        ' logs.
        additionalParams(0) = "LogTypeKey=HEALTH_MONITOR"
        link = Globals.NavigateURL(tabId, String.Empty, additionalParams)
        Return String.Format("<a class=""dorvatorPrimaryAction"" href=""{0}"" >{1}</a>", link, Localization.GetString("Ping.LogViewer.Text", LocalResourceFile))
    End Function

#End Region

End Class
