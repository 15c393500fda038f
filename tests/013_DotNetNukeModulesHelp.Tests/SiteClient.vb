Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

' A visitor of the running site (SITE_URL): cookies, pages and WebForms postbacks.
Public Class SiteClient

    Public Shared ReadOnly SiteUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080/").TrimEnd("/"c) & "/"
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})

    ''' <summary>The last page's HTML and address.</summary>
    Public Property Html As String
    Public Property Url As Uri

    Public Function [Get](ByVal relativeUrl As String) As String
        Return Answer(client.GetAsync(New Uri(If(Url, New Uri(SiteUrl)), WebUtility.HtmlDecode(relativeUrl))).Result)
    End Function

    Public Sub Login(ByVal user As String, ByVal password As String)
        [Get](SiteUrl & "Default.aspx?ctl=Login")
        PostBack("cmdLogin", New Dictionary(Of String, String) From {{"txtUsername", user}, {"txtPassword", password}})
    End Sub

    ''' <summary>
    ''' Posts the last page's form back: its hidden and filled fields, the given fields (named by the end of
    ''' their names; Nothing leaves a field out), and the control whose name ends with target as the submitter
    ''' (a button, image button or link button).
    ''' </summary>
    Public Function PostBack(ByVal target As String, Optional ByVal values As Dictionary(Of String, String) = Nothing) As String
        Dim fields As New List(Of KeyValuePair(Of String, String))
        For Each m As Match In Regex.Matches(Html, "<input[^>]*>")
            Dim name = Attribute(m.Value, "name"), type = Attribute(m.Value, "type").ToLower()
            If name Is Nothing OrElse type = "submit" OrElse type = "image" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not m.Value.Contains("checked") Then Continue For
            fields.Add(New KeyValuePair(Of String, String)(name, If(Attribute(m.Value, "value"), If(type = "checkbox", "on", ""))))
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea[^>]*name=""([^""]+)""[^>]*>([^<]*)</textarea>")
            fields.Add(New KeyValuePair(Of String, String)(m.Groups(1).Value, WebUtility.HtmlDecode(m.Groups(2).Value)))
        Next
        For Each m As Match In Regex.Matches(Html, "<select[^>]*name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            For Each o As Match In Regex.Matches(m.Groups(2).Value, "<option[^>]*selected[^>]*value=""([^""]*)""|<option[^>]*value=""([^""]*)""[^>]*selected")
                fields.Add(New KeyValuePair(Of String, String)(m.Groups(1).Value, WebUtility.HtmlDecode(o.Groups(1).Value & o.Groups(2).Value)))
            Next
        Next
        If values IsNot Nothing Then
            For Each pair In values
                Dim name = FieldName(pair.Key)
                fields.RemoveAll(Function(f) f.Key = name)
                If pair.Value IsNot Nothing Then fields.Add(New KeyValuePair(Of String, String)(name, pair.Value))
            Next
        End If
        Dim targetName = FieldName(target)
        Dim kind = Regex.Match(Html, "<input[^>]*type=""(\w+)""[^>]*name=""" & Regex.Escape(targetName) & """").Groups(1).Value
        If kind = "image" Then
            fields.Add(New KeyValuePair(Of String, String)(targetName & ".x", "1"))
            fields.Add(New KeyValuePair(Of String, String)(targetName & ".y", "1"))
        ElseIf kind = "submit" Then
            fields.Add(New KeyValuePair(Of String, String)(targetName, "x"))
        Else
            fields.RemoveAll(Function(f) f.Key = "__EVENTTARGET")
            fields.Add(New KeyValuePair(Of String, String)("__EVENTTARGET", targetName))
        End If
        Dim action = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
        Return Answer(client.PostAsync(New Uri(Url, action), New FormUrlEncodedContent(fields)).Result)
    End Function

    ''' <summary>The full name of the form field whose name ends with the given name.</summary>
    Public Function FieldName(ByVal endOfName As String) As String
        Dim m = Regex.Match(Html, "(?:name=""|__doPostBack\(&#39;|__doPostBack\(')([^""&']*" & Regex.Escape(endOfName) & ")[""&']")
        Return If(m.Success, m.Groups(1).Value, endOfName)
    End Function

    Private Function Answer(ByVal response As HttpResponseMessage) As String
        Url = response.RequestMessage.RequestUri
        Html = response.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    Private Shared Function Attribute(ByVal tag As String, ByVal name As String) As String
        Dim m = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

End Class
