' Role provider built on SqlRoleProvider that keeps its application name per request in
' HttpContext.Current.Items rather than on the provider instance.
Imports System.Web
Imports System.Web.Security

Public Class DNNSQLRoleProvider
    Inherits SqlRoleProvider

    Public Sub New()
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Override ApplicationName to safely retrieve the application name from HTTPContext.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Property ApplicationName() As String
        Get
            ' A missing or empty item converts to an empty string, so a request that never set a
            ' name falls back to the root name "/".
            If Convert.ToString(HttpContext.Current.Items("ApplicationName")) = "" Then
                Return "/"
            Else
                Return Convert.ToString(HttpContext.Current.Items("ApplicationName"))
            End If
        End Get
        Set(ByVal value As String)
            HttpContext.Current.Items("ApplicationName") = value
        End Set
    End Property

End Class
