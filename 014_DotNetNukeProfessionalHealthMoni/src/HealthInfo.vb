Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Xml
Imports DotNetNuke.Common
Imports DotNetNuke.Professional.Application

''' <summary>
''' The health of the running site at the moment of the check.
''' </summary>
Public Class HealthInfo

    ''' <summary>
    ''' Every value is read once in the constructor and never changed afterwards, so an instance
    ''' describes the moment it was built.
    ''' </summary>
    Private ReadOnly _isActivated As Boolean
    Private ReadOnly _hostName As String
    Private ReadOnly _url As String
    Private ReadOnly _checkDate As DateTime

    Public Sub New()
        ' TryCast yields Nothing when the application is not a ProApplication, which leaves
        ' _isActivated False instead of throwing.
        Dim proApp As ProApplication = TryCast(DotNetNukeContext.Current.Application, ProApplication)
        ' Only an activated licence counts; a trial does not.
        _isActivated = proApp IsNot Nothing AndAlso proApp.HasValidLicense
        _hostName = Dns.GetHostName()
        ' The constructor reads HttpContext.Current, so it must run during a web request.
        Dim request As HttpRequest = HttpContext.Current.Request
        ' The result keeps the scheme, host and port followed by the application path. The page
        ' path and the query string are dropped.
        _url = request.Url.GetLeftPart(UriPartial.Authority) & request.ApplicationPath
        _checkDate = DateTime.Now
    End Sub

    Public ReadOnly Property IsActivated() As Boolean
        Get
            Return _isActivated
        End Get
    End Property

    Public ReadOnly Property HostName() As String
        Get
            Return _hostName
        End Get
    End Property

    Public ReadOnly Property Url() As String
        Get
            Return _url
        End Get
    End Property

    Public Function ToXml() As String
        Dim sw As New StringWriter
        ' Omitting the declaration makes the returned string begin directly with the health
        ' element.
        Using writer As XmlWriter = XmlWriter.Create(sw, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            writer.WriteStartElement("health")
            writer.WriteElementString("status", "OK")
            writer.WriteElementString("hostName", HostName)
            writer.WriteElementString("url", Url)
            writer.WriteElementString("licenseActivated", IsActivated.ToString())
            ' The "s" format writes yyyy-MM-ddTHH:mm:ss in local time with no offset.
            writer.WriteElementString("checkDate", _checkDate.ToString("s"))
            writer.WriteEndElement()
        End Using
        ' Leaving the Using block disposes the writer, which flushes it into sw before sw is read.
        Return sw.ToString()
    End Function

End Class
