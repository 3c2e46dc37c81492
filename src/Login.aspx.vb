Imports System.Web
Imports System.Web.Security
Imports System.Web.UI.WebControls
Imports RendaVik.MachPanel.DBCore
Imports RendaVik.MachPanel.Utility
Imports RendaVik.MachPanel.Utility.Constants

''' <summary>
''' Sign-in page: checks the account, starts its session history and sets the session contract that
''' the base pages read.
''' </summary>
Public Class SignIn
    Inherits System.Web.UI.Page
    Protected txtUserName As TextBox
    Protected txtPassword As TextBox
    Protected lblError As Label

    ''' <summary>
    ''' Looks the account up, checks the password, fills the session contract, opens a
    ''' SessionHistory row keyed by a new cookie, and redirects.
    ''' </summary>
    Protected Sub btnSignIn_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim account As DataRow = CommonEF.GetLoginAccount(txtUserName.Text)
        ' The session is cleared before the check, so a failed attempt also drops an earlier
        ' sign-in's CompanyId, AuditAccount and other values.
        Session.Clear()
        ' An empty password is rejected here, so neither Keycloak nor Decrypt is called for it.
        If account Is Nothing OrElse txtPassword.Text = "" OrElse Not PasswordMatches(account) Then
            lblError.Text = "Wrong user name or password."
            Return
        End If

        Dim companyId As String = account("CompanyId").ToString
        Dim employeeId As String = account("EmployeeId").ToString
        Dim customerId As String = account("CustomerId").ToString
        Dim owner As DataRow = Clients.GetCompanyOwner(companyId)
        ' EmployeeId "-1" marks a customer, company "1" an employee, and any other company a
        ' reseller. IsContact then turns a customer into a CustomerContact and any other account
        ' into a ResellerContact. For example, employee "7" in company "4" becomes Reseller.
        Dim type As LoginType = If(employeeId = "-1", LoginType.Customer, If(companyId = "1", LoginType.Employee, LoginType.Reseller))
        If CBool(account("IsContact")) Then type = If(employeeId = "-1", LoginType.CustomerContact, LoginType.ResellerContact)
        Session("CompanyId") = companyId
        Session("EmployeeId") = employeeId
        Session("CustomerId") = customerId
        ' Holds the owning customer's id only when that customer belongs to company "1", and "0"
        ' otherwise.
        Session("OwnerId") = If(owner IsNot Nothing AndAlso owner("CompanyId").ToString = "1", owner("CustomerId").ToString, "0")
        Session("Locale") = account("Locale")
        ' Gives, for example, "Reseller|7|user|4|12" before encryption. CommonPage reads the type
        ' at index 0, so the field order must stay.
        Session("AuditAccount") = Utility.Encrypt(String.Join("|", type, employeeId, account("UserName"), companyId, customerId))
        ' This application-wide value is overwritten at every sign-in.
        Application("SessionTimeOut") = CInt(Val(SystemSettings.GetSetting("SessionTimeOut")))

        ' A 32-hex-digit key ties the "Login" cookie to the SessionHistory row that CommonEF looks
        ' up later.
        Dim loginKey As String = Guid.NewGuid().ToString("N")
        CommonEF.InsertSessionHistory(employeeId, loginKey, Session.SessionID)
        Response.Cookies.Set(New HttpCookie("Login", loginKey))
        Dim panelCookie As New HttpCookie("MachPanel")
        panelCookie("MPVersion") = Utility.CoreVersion
        Response.Cookies.Set(panelCookie)
        FormsAuthentication.SetAuthCookie(account("UserName"), False)
        ' A ReturnUrl takes precedence. Otherwise customers go to Customer.aspx with their own id,
        ' which CustomerPage validates, and staff go to the default page.
        If Request.QueryString("ReturnUrl") IsNot Nothing Then
            Response.Redirect(FormsAuthentication.GetRedirectUrl(account("UserName"), False), False)
        ElseIf employeeId = "-1" Then
            Response.Redirect("~/Customer.aspx?CID=" & customerId, False)
        Else
            Response.Redirect(FormsAuthentication.DefaultUrl, False)
        End If
    End Sub

    ''' <summary>
    ''' Single sign-on accounts are checked only at Keycloak, and their stored Password is not read.
    ''' Other accounts compare the decrypted stored password with the typed one.
    ''' </summary>
    Private Function PasswordMatches(ByVal account As DataRow) As Boolean
        If CBool(account("SingleSignOn")) Then
            Return KeyCloak.SignIn(account("UserName"), txtPassword.Text)
        End If
        Return Utility.Decrypt(account("Password")) = txtPassword.Text
    End Function
End Class
