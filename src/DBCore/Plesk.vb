Imports System.Configuration
Imports System.Net
Imports System.Xml

Namespace RendaVik.MachPanel.DBCore
    ''' <summary>
    ''' Client of a Plesk server's XML API. Scheme, port and admin credentials come from the
    ''' PleskScheme, PleskPort, PleskAdminLogin and PleskAdminPassword settings.
    ''' </summary>
    Public Class Plesk
        ''' <summary>
        ''' The host that PleskBaseURL places between the scheme and the port.
        ''' </summary>
        Private ReadOnly m_ServerAddress As String

        Public Sub New(ByVal ServerAddress As String)
            m_ServerAddress = ServerAddress
        End Sub

        Public ReadOnly Property PleskBaseURL() As String
            Get
                Return ConfigurationManager.AppSettings("PleskScheme") & "://" & m_ServerAddress & ":" & ConfigurationManager.AppSettings("PleskPort") & "/"
            End Get
        End Property

        ''' <summary>
        ''' Customers use the "gen_info" element name.
        ''' </summary>
        Public Sub ResetCustomerPassword(ByVal Login As String, ByVal Password As String)
            SetPassword("customer", "gen_info", Login, Password)
        End Sub

        ''' <summary>
        ''' Resellers use the "gen-info" element name, with a hyphen, and SetPassword inserts it
        ''' verbatim.
        ''' </summary>
        Public Sub ResetResellerPassword(ByVal Login As String, ByVal Password As String)
            SetPassword("reseller", "gen-info", Login, Password)
        End Sub

        Private Sub SetPassword(ByVal operatorName As String, ByVal infoName As String, ByVal Login As String, ByVal Password As String)
            Dim packet As New XmlDocument
            ' Only the fixed operator and element names are concatenated into the markup; the
            ' login and password are set afterwards through InnerText, so their characters are
            ' escaped rather than parsed as XML.
            packet.LoadXml("<packet><" & operatorName & "><set><filter><login/></filter><values><" & infoName & "><passwd/></" & infoName & "></values></set></" & operatorName & "></packet>")
            packet.SelectSingleNode("//login").InnerText = Login
            packet.SelectSingleNode("//passwd").InnerText = Password
            ' The admin credentials travel in the HTTP_AUTH_LOGIN and HTTP_AUTH_PASSWD headers of
            ' the POST to agent.php.
            Using client As New WebClient
                client.Headers("HTTP_AUTH_LOGIN") = ConfigurationManager.AppSettings("PleskAdminLogin")
                client.Headers("HTTP_AUTH_PASSWD") = ConfigurationManager.AppSettings("PleskAdminPassword")
                client.Headers(HttpRequestHeader.ContentType) = "text/xml"
                Dim answer As New XmlDocument
                answer.LoadXml(client.UploadString(PleskBaseURL & "enterprise/control/agent.php", packet.OuterXml))
                Dim status As XmlNode = answer.SelectSingleNode("//status")
                ' A missing status, or any value other than "ok", throws with the errtext when
                ' there is one and otherwise with the whole answer. Only the first status node in
                ' the answer is checked.
                If status Is Nothing OrElse status.InnerText <> "ok" Then
                    Dim errtext As XmlNode = answer.SelectSingleNode("//errtext")
                    Throw New Exception(If(errtext Is Nothing, answer.OuterXml, errtext.InnerText))
                End If
            End Using
        End Sub
    End Class
End Namespace
