Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A browser with its own cookies against the site that tests/run started on 127.0.0.1:8080.
''' </summary>
Friend Class Browser
    ''' <summary>
    ''' Relative paths given to Open are appended to this address.
    ''' </summary>
    Public Const Site As String = "http://127.0.0.1:8080/"
    ''' <summary>
    ''' Shared by every request of this Browser so sign-in cookies carry over; separate Browser
    ''' objects act as separate users.
    ''' </summary>
    Public ReadOnly Cookies As New CookieContainer
    ''' <summary>
    ''' Path of the last response after redirects, without the query string.
    ''' </summary>
    Public Url As String
    Public Html As String

    Public Function Open(ByVal path As String, Optional ByVal form As NameValueCollection = Nothing) As String
        ' Paths starting with http are taken as full addresses; all others are relative to Site.
        Dim request As HttpWebRequest = WebRequest.Create(If(path.StartsWith("http"), path, Site & path))
        request.CookieContainer = Cookies
        ' A form turns the request into a urlencoded POST, each key and value escaped and pairs
        ' joined with &.
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using writer As New StreamWriter(request.GetRequestStream())
                writer.Write(String.Join("&", form.AllKeys.Select(Function(k) Uri.EscapeDataString(k) & "=" & Uri.EscapeDataString(form(k)))))
            End Using
        End If
        Dim response As WebResponse
        Try
            response = request.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            response = ex.Response
        End Try
        Using reader As New StreamReader(response.GetResponseStream())
            Url = response.ResponseUri.AbsolutePath
            Html = reader.ReadToEnd()
        End Using
        response.Close()
        Return Html
    End Function

    ''' <summary>
    ''' Posts the page now open back to its address with its hidden fields and the given name, value pairs.
    ''' </summary>
    Public Function PostBack(ByVal ParamArray fields As String()) As String
        Dim form As New NameValueCollection
        ' Collects each hidden input written with name, id and value in that order; values are
        ' HTML-decoded because the form is encoded again when sent.
        For Each m As Match In Regex.Matches(Html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        ' fields alternates name and value, and a given name overwrites a hidden field of the same
        ' name.
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        ' Posts back to the current path only, because Url holds no query string.
        Return Open(Url.TrimStart("/"c), form)
    End Function

    Public Function SignIn(ByVal userName As String, ByVal password As String) As String
        ' Loading the login page first supplies the hidden fields the sign-in postback needs.
        Open("Login.aspx")
        Return PostBack("txtUserName", userName, "txtPassword", password, "btnSignIn", "Sign in")
    End Function

    Public Function Cookie(ByVal name As String) As Cookie
        ' Cookies are looked up for the site root, so only cookies whose path covers the root are
        ' found.
        Return Cookies.GetCookies(New Uri(Site))(name)
    End Function
End Class

''' <summary>
''' Statements of the tests' own against the database that the SQL Server stand-in serves.
''' </summary>
Friend Module Database
    ''' <summary>
    ''' Runs one statement on the Panel connection with parameters given as alternating name and
    ''' value; statements without results return an empty table.
    ''' </summary>
    Public Function Sql(ByVal statement As String, ByVal ParamArray parameters As Object()) As DataTable
        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("Panel").ConnectionString)
            connection.Open()
            Dim command As New SqlCommand(statement, connection)
            For i As Integer = 0 To parameters.Length - 1 Step 2
                command.Parameters.AddWithValue(parameters(i), parameters(i + 1))
            Next
            Dim table As New DataTable
            table.Load(command.ExecuteReader())
            Return table
        End Using
    End Function
End Module
