Imports System.Net
Imports RendaVik.MachPanel.Utility

''' <summary>
''' End-to-end tests over HTTP against the site as ./start serves it.
''' </summary>
Public Class SiteTests
    ''' <summary>
    ''' Text of the stop page when a signed-in user opens a page their role does not allow.
    ''' </summary>
    Private Const AccessDenied As String = "Access denied: you are not allowed to open this page."

    <Fact>
    Public Sub SignInReachesTheStaffPageWithTheCultureScripts()
        Dim browser As New Browser
        ' SignIn follows redirects, so Url is where the sign-in ended up.
        browser.SignIn("admin", "Admin#2026")
        Assert.Equal("/Staff.aspx", browser.Url)
        ' The culture scripts carry the account's date pattern and the decimal then group
        ' separators; an account without a right-to-left culture gets no dir attribute.
        Assert.Contains("SetCurrentCultureDateFormat('M/d/yyyy','Please enter a valid date in the format');", browser.Html)
        Assert.Contains("setCultureNumberSeparators('.',',');", browser.Html)
        Assert.DoesNotContain("dir=""rtl""", browser.Html)
        ' Staff accounts see the client address in full; compare the masked form for resellers and
        ' customers below.
        Assert.Contains("IP=127.0.0.1 ", browser.Html)

        ' A failed sign-in stays on the login page, and an empty password gets the same message
        ' rather than an error.
        browser.SignIn("admin", "wrong")
        Assert.Equal("/Login.aspx", browser.Url)
        Assert.Contains("Wrong user name or password.", browser.Html)
        browser.SignIn("admin", "")
        Assert.Contains("Wrong user name or password.", browser.Html)
    End Sub

    <Fact>
    Public Sub FarsiAccountGetsRightToLeft()
        Dim browser As New Browser
        browser.SignIn("farsi", "Farsi#2026")
        ' Right-to-left comes from the account's culture, both as a script call and as dir on the
        ' master page body.
        Assert.Contains("setRtlAlignment('rtl');", browser.Html)
        Assert.Matches("<body id=""\w*MasterBody"" dir=""rtl"">", browser.Html)
    End Sub

    <Fact>
    Public Sub ReadOnlyRoleLosesActionsAndUnallowedUrls()
        Dim browser As New Browser
        browser.SignIn("viewer", "Viewer#2026")
        Assert.Equal("/Staff.aspx", browser.Url)
        ' For a read-only role the action button and the operations row are left out of the markup
        ' entirely.
        Assert.DoesNotContain("btnAction", browser.Html)
        Assert.DoesNotContain("Div_OpsRow", browser.Html)
        ' A section the role lacks, asked for through p, ends at the stop page, which shows the
        ' message put in session before the request stopped.
        browser.Open("Staff.aspx?p=/billing/")
        Assert.Equal("/auth/stop.aspx", browser.Url)
        Assert.Contains(AccessDenied, browser.Html)

        Dim admin As New Browser
        admin.SignIn("admin", "Admin#2026")
        ' The admin opening the same address stays on Staff.aspx with the button rendered, so the
        ' refusal depends on the role and not the path.
        admin.Open("Staff.aspx?p=/billing/")
        Assert.Equal("/Staff.aspx", admin.Url)
        Assert.Contains("class=""btnAction""", admin.Html)
    End Sub

    <Fact>
    Public Sub CustomersAndResellersSeeTheAddressMasked()
        Dim reseller As New Browser
        reseller.SignIn("reseller", "Reseller#2026")
        Assert.Equal("/Staff.aspx", reseller.Url)
        Assert.Contains("IP=********* ", reseller.Html)
        Dim customer As New Browser
        customer.SignIn("customer", "Customer#2026")
        Assert.Contains("IP=********* ", customer.Html)
    End Sub

    <Fact>
    Public Sub PostbackKeepsViewStateInTheServerStore()
        Dim browser As New Browser
        browser.SignIn("admin", "Admin#2026")
        ' An empty __VIEWSTATE field means page state is held on the server rather than sent to
        ' the browser.
        Assert.Matches("name=""__VIEWSTATE"" id=""__VIEWSTATE"" value=""""", browser.Html)
        browser.PostBack("ctl00$Main$btnAction", "Act")
        browser.PostBack("ctl00$Main$btnAction", "Act")
        ' The count reaching 2 after two postbacks shows state survived between them despite the
        ' empty hidden field.
        Assert.Contains("lblActions"">2<", browser.Html)
    End Sub

    <Fact>
    Public Sub CompanySwitchKilledHistoryAndOtherVersionSignOut()
        Dim browser As New Browser
        browser.SignIn("admin", "Admin#2026")
        Dim staffPage As String = browser.Html
        ' Signing in as another user in the same browser changes the session's company; replaying
        ' the earlier admin page then posts its stale hidden fields.
        browser.SignIn("reseller", "Reseller#2026")
        browser.Html = staffPage
        browser.Url = "/Staff.aspx"
        browser.PostBack("ctl00$Main$btnAction", "Act")
        ' That stale postback is sent to the login page instead of acting in the new session.
        Assert.Equal("/Login.aspx", browser.Url)

        browser.SignIn("admin", "Admin#2026")
        ' Marking the history row of the current Login key as killed makes the next request sign
        ' out and record an EndTime for that key.
        Sql("UPDATE SessionHistory SET IsKilled = 1 WHERE LoginKey = @Key", "@Key", browser.Cookie("Login").Value)
        browser.Open("Staff.aspx")
        Assert.Equal("/Login.aspx", browser.Url)
        Assert.Equal(1, Sql("SELECT LoginKey FROM SessionHistory WHERE EndTime IS NOT NULL AND LoginKey = @Key", "@Key", browser.Cookie("Login").Value).Rows.Count)

        browser.SignIn("admin", "Admin#2026")
        ' A version cookie value the running site does not match also forces a sign-out.
        browser.Cookie("MachPanel").Value = "MPVersion=0.9"
        browser.Open("Staff.aspx")
        Assert.Equal("/Login.aspx", browser.Url)
    End Sub

    <Fact>
    Public Sub CustomerPageShowsOnlyTheOwnCustomer()
        Dim browser As New Browser
        browser.SignIn("customer", "Customer#2026")
        Assert.Equal("/Customer.aspx", browser.Url)
        Assert.Contains("lblCustomer"">1<", browser.Html)
        ' Asking for another customer's CID is stopped, so CID is checked against the signed-in
        ' customer.
        browser.Open("Customer.aspx?CID=2")
        Assert.Equal("/auth/stop.aspx", browser.Url)
        Assert.Contains(AccessDenied, browser.Html)
    End Sub

    <Fact>
    Public Sub TwoServersStoreTheSessionInTempData()
        ' A second Web row in ServerRoles makes the site keep session state in TempData; Finally
        ' removes it so later tests run with one server.
        Sql("INSERT INTO ServerRoles VALUES (2, 'web2', 'Web')")
        Try
            Dim browser As New Browser
            browser.SignIn("admin", "Admin#2026")
            Dim stored As DataTable = Sql("SELECT Data FROM TempData WHERE DataType = 1 AND DataKey = @Key", "@Key", browser.Cookie("ASP.NET_SessionId").Value)
            ' The stored session is encrypted; once decrypted it holds CompanyId with value 1
            ' between the serialiser's separator characters.
            Assert.Contains("CompanyIdΩ1√", Utility.Decrypt(stored.Rows(0)("Data")))
        Finally
            Sql("DELETE FROM ServerRoles WHERE ServerId = 2")
        End Try
    End Sub

    <Fact>
    Public Sub KeyCloakAccountSignsInThroughKeyCloak()
        Dim browser As New Browser
        ' The sso account is checked through KeyCloak, and a wrong password gives the same message
        ' as a local account.
        browser.SignIn("sso", "wrong")
        Assert.Contains("Wrong user name or password.", browser.Html)
        browser.SignIn("sso", "Sso#2026")
        Assert.Equal("/Staff.aspx", browser.Url)
    End Sub

    <Fact>
    Public Sub EndedKeyCloakSessionSignsOutThroughKeyCloak()
        Dim browser As New Browser
        browser.SignIn("sso", "Sso#2026")
        Dim loginKey As String = browser.Cookie("Login").Value
        ' Ending the user's sessions at the KeyCloak admin endpoint, outside the site, is what the
        ' next request must notice.
        Call New WebClient().UploadString("http://127.0.0.1:8180/admin/realms/panel/users/sso/logout", "")
        Dim request As HttpWebRequest = WebRequest.Create(Browser.Site & "Staff.aspx")
        request.CookieContainer = browser.Cookies
        ' Redirects are off so the first response's Location can be checked; Browser.Open would
        ' follow it.
        request.AllowAutoRedirect = False
        Using response As WebResponse = request.GetResponse()
            ' The site sends the browser to KeyCloak's logout endpoint rather than straight to its
            ' own login page.
            Assert.StartsWith("http://127.0.0.1:8180/realms/panel/protocol/openid-connect/logout?", response.Headers("Location"))
        End Using
        browser.Open("Staff.aspx")
        Assert.Equal("/Login.aspx", browser.Url)
        ' loginKey was read before the sign-out, so this checks that the old session's history row
        ' was closed.
        Assert.Equal(1, Sql("SELECT LoginKey FROM SessionHistory WHERE EndTime IS NOT NULL AND LoginKey = @Key", "@Key", loginKey).Rows.Count)
    End Sub

    <Fact>
    Public Sub LicensePageShowsTheExpiryBehindSignInAndTheAccessCheck()
        Dim browser As New Browser
        ' An anonymous request goes to the login page before any access check.
        browser.Open("PCC/System/Licenses.aspx?E=1")
        Assert.Equal("/Login.aspx", browser.Url)
        browser.SignIn("admin", "Admin#2026")
        browser.Open("PCC/System/Licenses.aspx?E=1")
        Assert.Equal("/PCC/System/Licenses.aspx", browser.Url)
        ' With E=1 the signed-in admin sees the expired-licence message in Div_Message.
        Assert.Matches("id=""\w*Div_Message"">The licence of this panel has expired.<", browser.Html)
        Dim customer As New Browser
        customer.SignIn("customer", "Customer#2026")
        customer.Open("PCC/System/Licenses.aspx?E=1")
        ' A customer passes sign-in but is refused this page by the access check.
        Assert.Equal("/auth/stop.aspx", customer.Url)
    End Sub

    <Fact>
    Public Sub ContactReachesItsCustomerPageWithoutTheAccessCheck()
        Dim contact As New Browser
        ' A contact lands on the customer page of its own customer, here customer 1.
        contact.SignIn("contact", "Contact#2026")
        Assert.Equal("/Customer.aspx", contact.Url)
        Assert.Contains("lblCustomer"">1<", contact.Html)
        ' The contact stays on the billing section while the customer below is stopped there, so
        ' contacts skip the role check.
        contact.Open("Staff.aspx?p=/billing/")
        Assert.Equal("/Staff.aspx", contact.Url)
        Dim customer As New Browser
        customer.SignIn("customer", "Customer#2026")
        customer.Open("Staff.aspx?p=/billing/")
        Assert.Equal("/auth/stop.aspx", customer.Url)
    End Sub
End Class
