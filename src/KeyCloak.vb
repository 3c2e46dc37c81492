Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Net
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Web.Security

''' <summary>
''' Single sign-on through Keycloak's OpenID Connect endpoints (settings KeyCloakUrl, KeyCloakRealm,
''' KeyCloakClientId). A session signed in through Keycloak keeps its token in the session.
''' </summary>
Public Class KeyCloak
    Private Const TokenKey As String = "KeyCloakToken"

    Private Shared Function Endpoint(ByVal name As String) As String
        Return ConfigurationManager.AppSettings("KeyCloakUrl").TrimEnd("/"c) & "/realms/" & ConfigurationManager.AppSettings("KeyCloakRealm") & "/protocol/openid-connect/" & name
    End Function

    Private Shared Function Post(ByVal name As String, ByVal form As NameValueCollection) As Dictionary(Of String, Object)
        form("client_id") = ConfigurationManager.AppSettings("KeyCloakClientId")
        Using client As New WebClient
            Dim answer As Byte() = client.UploadValues(Endpoint(name), form)
            Return New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(Text.Encoding.UTF8.GetString(answer))
        End Using
    End Function

    ''' <summary>
    ''' Password grant at Keycloak's token endpoint; keeps the token in the session when granted.
    ''' </summary>
    Friend Shared Function SignIn(ByVal userName As String, ByVal password As String) As Boolean
        Try
            Dim answer = Post("token", New NameValueCollection From {{"grant_type", "password"}, {"username", userName}, {"password", password}})
            HttpContext.Current.Session(TokenKey) = answer("access_token")
            Return True
        Catch ex As WebException
            Return False
        End Try
    End Function

    Public Shared Function LoggedInKeyCloak() As Boolean
        Return HttpContext.Current.Session(TokenKey) IsNot Nothing
    End Function

    Public Function CheckKeyCloakSessionActive() As Boolean
        If Not LoggedInKeyCloak() Then Return True
        Return CBool(Post("token/introspect", New NameValueCollection From {{"token", HttpContext.Current.Session(TokenKey)}})("active"))
    End Function

    ''' <summary>
    ''' Forgets the token and sends the browser to Keycloak's end-session address, which returns to
    ''' the sign-in page.
    ''' </summary>
    Public Function KeyCLoakLogOff() As Boolean
        If Not LoggedInKeyCloak() Then Return False
        Dim context As HttpContext = HttpContext.Current
        Dim token As String = context.Session(TokenKey)
        context.Session.Remove(TokenKey)
        Dim signInUrl As New Uri(context.Request.Url, VirtualPathUtility.ToAbsolute(FormsAuthentication.LoginUrl))
        context.Response.Redirect(Endpoint("logout") & "?client_id=" & HttpUtility.UrlEncode(ConfigurationManager.AppSettings("KeyCloakClientId")) &
                                  "&id_token_hint=" & HttpUtility.UrlEncode(token) & "&post_logout_redirect_uri=" & HttpUtility.UrlEncode(signInUrl.ToString), False)
        Return True
    End Function
End Class
