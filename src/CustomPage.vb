Imports System.Drawing
Imports RendaVik.MachPanel.BusinessObjects
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports RendaVik.MachPanel.DBCore
Imports System.Net
Imports System.Web.Security
Imports System.Web.Services
Imports System.IO
Imports System.Web.UI.WebControls
Imports RendaVik.MachPanel.Utility
Imports RendaVik.MachPanel.Utility.Constants
Imports System.Threading

''' <summary>
''' Base page that moves view state to ViewStateManagement, applies the session locale, checks login
''' and session validity on each load, grants or refuses the page from its URL and the employee's
''' allowed-function list, and hides action buttons for read-only roles. Work follows the ASP.NET
''' page lifecycle: InitializeCulture sets thread cultures, OnPreLoad and OnLoad validate the
''' session and call AccessAllowed on first requests, OnPreRender sends culture and layout data to
''' client script, and OnPreRenderComplete walks the control tree. Session keys Locale, AuditAccount
''' and CompanyId, and the Login and MachPanel cookies, are read by several of these steps. Two
''' shared helpers act on a customer's pipe-delimited PleskInfo field.
''' </summary>
Public Class CustomPage
    Inherits CommonPage
    ''' <summary>
    ''' Builds a key for the stored view state and hands the state to
    ''' ViewStateManagement.SetViewState. Only when that call returns False does the state go to the
    ''' base class's default medium instead. For a logged-in session the key joins fields 0, 2, 3
    ''' and 4 of the decrypted, pipe-split AuditAccount value, so AuditAccount must decrypt to at
    ''' least five fields or the index throws. Without AuditAccount the key is the client IP plus a
    ''' fresh random string, so two saves from the same anonymous client get different keys.
    ''' </summary>
    Protected Overrides Sub SavePageStateToPersistenceMedium(viewState As Object)
        Dim ViewStateID As String = ""
        If Session("AuditAccount") IsNot Nothing Then
            Dim strAuditAccount As String() = Utility.Decrypt(Session("AuditAccount")).Split("|")
            ' Example: a decrypted value "A|B|C|D|E" gives the key "ACDE"; field 1 is left out of
            ' the key.
            ViewStateID = strAuditAccount(0) + strAuditAccount(2) + strAuditAccount(3) + strAuditAccount(4)
        Else
            ViewStateID = Helper.GetClientIP() + Utility.GetRandomPassword()
        End If
        ' SetViewState receives the page, the current HttpContext, the state and the key; its
        ' Boolean result is the only signal of whether the state was kept there.
        Dim vstateres As Boolean = ViewStateManagement.SetViewState(Me, System.Web.HttpContext.Current, viewState, ViewStateID)
        If Not vstateres Then
            ' Falling back keeps the state from being lost. LoadPageStateFromPersistenceMedium
            ' reads the base medium only when GetViewState returns Nothing, so the two overrides
            ' stay paired only if ViewStateManagement reports nothing for a request whose state
            ' went to the base medium.
            MyBase.SavePageStateToPersistenceMedium(viewState)
        End If
    End Sub

    ''' <summary>
    ''' Mirror of the save override: state found by ViewStateManagement.GetViewState for the current
    ''' context wins, and the base medium is read only when that call returns Nothing. No key is
    ''' passed here, so GetViewState has to find the state from the context alone.
    ''' </summary>
    Protected Overrides Function LoadPageStateFromPersistenceMedium() As Object
        Dim vstate As Object = ViewStateManagement.GetViewState(System.Web.HttpContext.Current)
        If vstate IsNot Nothing Then
            Return vstate
        Else
            Return MyBase.LoadPageStateFromPersistenceMedium()
        End If
    End Function

    Protected Overrides Sub InitializeCulture()
        Dim arrLang As String()
        ' Session("Locale") is a pipe-delimited string whose field 2 becomes the UI culture, used
        ' for resource lookups, and whose field 1 becomes the formatting culture, used for dates
        ' and numbers. The value must exist and have at least three fields, or ToString or the
        ' index throws before any culture is set.
        arrLang = Session("Locale").ToString.Split("|")
        ' Both CultureInfo objects are built before either is assigned to the thread, so an
        ' unknown culture name throws CultureNotFoundException and leaves the thread cultures as
        ' they were. Example: "x|en-GB|fa-IR" gives resources in fa-IR, dates as dd/MM/yyyy, and
        ' the right-to-left script below.
        Dim Locale As New System.Globalization.CultureInfo(arrLang(2))
        Dim LocaleDateInfo As New System.Globalization.CultureInfo(arrLang(1))
        'when language fa-ir (farsi) then set the alignment of UI to rtl
        If arrLang(2).Trim.ToLower = "fa-ir" Then

            ' The startup script calls setRtlAlignment on the client. The test is trimmed and
            ' lower-cased, so "FA-IR" or " fa-IR" also match; OnPreRender applies the same test to
            ' set dir="rtl" on the master body.
            ClientScript.RegisterStartupScript(Me.GetType, "rtlAlignment", " setRtlAlignment('rtl');", True)
        End If
        ' The short date pattern comes from the formatting culture in field 1, not the UI culture,
        ' so the client-side date check follows the same pattern the server uses when it parses
        ' dates under CurrentCulture.
        Dim ShortDatePattern As String = LocaleDateInfo.DateTimeFormat.ShortDatePattern
        Dim strInvalidDateMessage As String = Resources.Content.strInvalidDateMessage
        ' Sends the server's short date pattern and the localized invalid-date message to the
        ' client function SetCurrentCultureDateFormat as startup script, both placed inside
        ' single-quoted JavaScript literals.
        ClientScript.RegisterStartupScript(Me.GetType, "scriptCurrentdateformat", " SetCurrentCultureDateFormat('" & ShortDatePattern & "','" & strInvalidDateMessage & "');", True)
        ' The two cultures can differ: UI culture drives Resources.Content lookups, while
        ' CurrentCulture drives parsing and formatting of dates and numbers, including the
        ' separators OnPreRender sends to the client.
        System.Threading.Thread.CurrentThread.CurrentUICulture = Locale
        System.Threading.Thread.CurrentThread.CurrentCulture = LocaleDateInfo
        ' Called after both thread cultures are assigned, and before the base InitializeCulture.
        Helper.UpdateLocaleDateInfoInCookie()
        MyBase.InitializeCulture()
    End Sub
    Protected Overrides Sub OnPreInit(e As System.EventArgs)
        ' Only forwards to the base PreInit handling; nothing is added at this stage.
        MyBase.OnPreInit(e)
    End Sub
    ''' <summary>
    ''' Last per-request adjustments before rendering: hides the noscript notice once the client has
    ''' shown it runs script, sends number separators to client script, switches the master body to
    ''' right-to-left for fa-IR, and masks IP values in the master's message area for customer and
    ''' reseller logins. Session("Locale") is read again here, so the same three-field format
    ''' required by InitializeCulture applies. The base OnPreRender runs last.
    ''' </summary>
    Protected Overrides Sub OnPreRender(e As System.EventArgs)
        Try
            ' Only the presence of the JSEnabled cookie is tested; its value is not read. Any
            ' failure in this block, such as a page without a master where Master.FindControl
            ' cannot be called, or a noscript_div that is not an HtmlGenericControl, is swallowed
            ' so rendering continues.
            If Request.Cookies("JSEnabled") IsNot Nothing Then
                Dim noscript_div As HtmlGenericControl = Master.FindControl("noscript_div")
                If noscript_div IsNot Nothing Then
                    noscript_div.Style.Add("display", "none")
                End If
            End If
        Catch ex As Exception
        End Try

        'SENT CULTURE SEPARATORS INFO TO CLIENT'S JAVASCRIPT TO USE IN JAVASCRIPT PAGES
        Dim DecimalSeparator As String = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator
        ' Separators come from CurrentCulture, which InitializeCulture set from field 1 of
        ' Session("Locale").
        Dim NumberGroupSeparator As String = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator
        ' An apostrophe separator is backslash-escaped because the values are placed inside
        ' single-quoted JavaScript literals. Without it, a culture whose group separator is an
        ' apostrophe would produce setCultureNumberSeparators('.',''') and break the script. Only
        ' a separator that is exactly one apostrophe is replaced; any other text passes through
        ' unchanged.
        If DecimalSeparator = "'" Then
            DecimalSeparator = "\'"
        End If
        If NumberGroupSeparator = "'" Then
            NumberGroupSeparator = "\'"
        End If
        RegisterCustomScriptBeforeFormEnd("setCultureNumberSeparators('" & DecimalSeparator & "','" & NumberGroupSeparator & "')", "CultureNumberFormat", True)
        Dim arrLang As String()
        ' Same split and index as in InitializeCulture: field 2, the UI culture, decides the
        ' right-to-left layout.
        arrLang = Session("Locale").ToString.Split("|")
        If arrLang(2).Trim.ToLower = "fa-ir" Then
            If Master IsNot Nothing Then
                ' MasterBody is looked up only when a master exists. The dir attribute makes the
                ' browser lay out the whole body right to left, matching the setRtlAlignment
                ' script registered in InitializeCulture.
                Dim MasterBody As System.Web.UI.HtmlControls.HtmlGenericControl = Master.FindControl("MasterBody")
                MasterBody.Attributes("dir") = "rtl"
            End If
        End If
        If Master IsNot Nothing Then
            ' Masking applies only to customer and reseller logins; other login types see the
            ' message text exactly as page code set it. Or evaluates both properties before
            ' deciding.
            If IsLoggedInAsCustomer Or IsLoggedInAsReseller Then
                Dim UP_Message As UpdatePanel = Master.FindControl("UP_Message")
                Dim MessageDiv As System.Web.UI.HtmlControls.HtmlGenericControl = Master.FindControl("Div_Message")
                ' Only a visible message div is rewritten. MaskStringBettweenStartAndStopWithStars
                ' is called once with "IP=" and once with "IP:", each with a space as the stop
                ' marker, so a value written in either notation and followed by a space is starred
                ' before the text goes back into InnerHtml.
                If MessageDiv.Visible Then
                    Dim strMessage As String = MessageDiv.InnerHtml
                    strMessage = Utility.MaskStringBettweenStartAndStopWithStars(strMessage, "IP=", " ", False)
                    strMessage = Utility.MaskStringBettweenStartAndStopWithStars(strMessage, "IP:", " ", False)
                    MessageDiv.InnerHtml = strMessage
                End If
                ' UP_Message is updated whether or not the text changed, so a partial postback
                ' re-sends the message area with the masked text. The master is expected to
                ' contain both UP_Message and Div_Message, since the results of both lookups are
                ' used directly.
                UP_Message.Update()
            End If
        End If
        MyBase.OnPreRender(e)
    End Sub
    ''' <summary>
    ''' Runs after every control's PreRender, so visibility that page code sets during PreRender is
    ''' already final when the read-only filtering reads it. The base handler runs first.
    ''' </summary>
    Protected Overrides Sub OnPreRenderComplete(e As System.EventArgs)
        MyBase.OnPreRenderComplete(e)
        'In case of RO role  1.update all linkbutton that have class btnAction to hide them
        '2. Hide the pviOperations div if it doesnot have any visible control inside it
        If Me.HasReadOnlyRole Then
            ' Order matters: action buttons are hidden first so that the empty-row check that
            ' follows sees them as not visible. Reversing the two calls would leave rows visible
            ' that still counted their action buttons.
            HandleReadOnlyControls(Me.Page)
            HandleEmptyOperationsDiv(Me.Page)
        End If
    End Sub
    ''' <summary>
    ''' When the session has no CompanyId, writes one line holding a new random string to
    ''' manage_session.dat in the bin folder under the base folder path. Nothing happens when
    ''' CompanyId is set. The base PreLoad runs before the check.
    ''' </summary>
    Protected Overrides Sub OnPreLoad(e As System.EventArgs)
        MyBase.OnPreLoad(e)
        If HttpContext.Current.Session("CompanyId") Is Nothing Then
            ' TrimEnd removes a trailing backslash so the path has a single separator. Example: a
            ' base path of "D:\app\" gives "D:\app\bin\manage_session.dat", the same as "D:\app".
            Dim fi As FileInfo = New FileInfo(String.Format("{0}\bin\manage_session.dat", Utility.GetBaseFolderPath().TrimEnd("\"c)))
            ' OpenOrCreate creates the file when absent and otherwise writes from position 0
            ' without truncating, so when the old content is longer than the new line its
            ' remaining tail stays after it. FileShare.ReadWrite lets other requests open the file
            ' at the same time.
            Using fs As FileStream = fi.Open(FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                Using w As StreamWriter = New StreamWriter(fs)
                    w.WriteLine(Utility.GetRandomPassword)
                    w.Flush()
                    w.Close()
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk that hides each HtmlGenericControl whose class attribute contains
    ''' "Div_OpsRow" when none of its direct children is a visible Button, HyperLink or LinkButton.
    ''' A matching div is not descended into, and only its immediate children are tested, so a
    ''' button wrapped in another control inside the row does not keep the row visible. Every other
    ''' control that has children passes each child back into this method.
    ''' </summary>
    Private Sub HandleEmptyOperationsDiv(ByVal ControlList As Control)
        If (ControlList.HasControls()) Then
            If TypeOf ControlList Is HtmlGenericControl Then
                Dim divContro As HtmlGenericControl = DirectCast(ControlList, HtmlGenericControl)
                ' Contains matches the text anywhere in the class attribute, so "Div_OpsRow wide"
                ' matches, and so does any longer class name that includes "Div_OpsRow".
                If (divContro.Attributes("Class") IsNot Nothing AndAlso divContro.Attributes("Class").Contains("Div_OpsRow")) Then
                    'Check if the div doesnot have any visible controls inside it 
                    Dim Visibleflag As Boolean = False
                    For Each ctrl As Control In ControlList.Controls
                        ' Control.Visible reads False when the control or any ancestor is hidden,
                        ' so buttons hidden earlier by HandleReadOnlyControl count as not visible
                        ' here. The first visible candidate ends the scan.
                        If ctrl.Visible And ((TypeOf ctrl Is Button OrElse TypeOf ctrl Is HyperLink) OrElse TypeOf ctrl Is LinkButton) Then
                            Visibleflag = True
                            Exit For
                        End If
                    Next
                    If Not Visibleflag Then
                        ' Hiding the div hides everything inside it, including any non-button
                        ' content such as labels or text.
                        divContro.Visible = False
                    End If
                Else
                    ' A generic control without the Div_OpsRow class is treated as a container and
                    ' searched further.
                    If (ControlList.HasControls()) Then
                        For Each ctrl As Control In ControlList.Controls
                            HandleEmptyOperationsDiv(ctrl)
                        Next
                    End If
                End If
            Else
                ' Controls that are not HtmlGenericControl, such as panels or user controls, are
                ' searched the same way.
                If (ControlList.HasControls()) Then
                    For Each ctrl As Control In ControlList.Controls
                        HandleEmptyOperationsDiv(ctrl)
                    Next
                End If

            End If
        Else
            If (ControlList.HasControls()) Then
                For Each ctrl As Control In ControlList.Controls
                    HandleEmptyOperationsDiv(ctrl)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks the whole tree but tests only leaves: a control with children is recursed into and is
    ''' never passed to HandleReadOnlyControl itself. A HyperLink or LinkButton that holds child
    ''' controls, such as an image, is therefore not hidden by this walk.
    ''' </summary>
    Private Sub HandleReadOnlyControls(ByVal ControlList As Control)

        For Each ctrl As Control In ControlList.Controls
            If (ctrl.HasControls()) Then
                HandleReadOnlyControls(ctrl)
            Else
                HandleReadOnlyControl(ctrl)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only Button, HyperLink and LinkButton are candidates; all three derive from WebControl, so
    ''' the DirectCast cannot fail once the type test has passed.
    ''' </summary>
    Private Sub HandleReadOnlyControl(ByVal Ctrl As Control)
        If (TypeOf Ctrl Is Button OrElse TypeOf Ctrl Is HyperLink) OrElse TypeOf Ctrl Is LinkButton Then
            Dim wctrl As WebControl = DirectCast(Ctrl, WebControl)
            ' A control is hidden when "btnAction" appears in either its class attribute or its
            ' CssClass. Contains also matches longer class names that include the text, such as
            ' "btnActionSmall", so any such class hides the control for read-only roles.
            If (wctrl.Attributes("Class") IsNot Nothing AndAlso wctrl.Attributes("Class").Contains("btnAction")) OrElse (wctrl.CssClass IsNot Nothing AndAlso wctrl.CssClass.Contains("btnAction")) Then
                wctrl.Visible = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Validates the session on each load before the page's own Load handlers run through
    ''' MyBase.OnLoad. Each failed check ends the session record keyed by the Login cookie, signs
    ''' out of forms authentication, and either lets KeyCloak log off or redirects to the login
    ''' page, then exits so MyBase.OnLoad and the page's Load handlers are skipped. First requests
    ''' also check page access, refresh the MachPanel cookie and record the session; postbacks
    ''' instead check that the company has not changed since the page was rendered.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As System.EventArgs)
        ' With InitPage in the query string every check in this method is skipped and only the
        ' base OnLoad runs.
        If Request.QueryString("InitPage") IsNot Nothing Then
            'For initialization of new/not used pages
        Else
            ' The Dev registry value is read twice. An empty value skips the cleanup, and a value
            ' CBool cannot convert throws InvalidCastException out of OnLoad. When it is true, the
            ' two CommonEF maintenance calls run on each non-InitPage load.
            If Utility.GetRegistryKeyValueFromPanel("Dev") <> "" AndAlso CBool(Utility.GetRegistryKeyValueFromPanel("Dev")) Then
                CommonEF.UpdateSesionEndTimeAftetAutoExpire()
                CommonEF.DeleteSesionHistoryAfterMaintainingDays()
            End If
            Dim keyCloakSession As New KeyCloak
            ' Checked before anything else, so an inactive KeyCloak session signs the user out on
            ' postbacks and on pages without a master as well.
            If Not keyCloakSession.CheckKeyCloakSessionActive() Then
                ' The Login cookie value is the key of the session record here and in each later
                ' sign-out path, so that cookie must be present on any request that reaches this
                ' point.
                CommonEF.UpdateSessionEndTime(Request.Cookies("Login").Value)
                FormsAuthentication.SignOut()
                If KeyCloak.LoggedInKeyCloak() Then
                    ' When KeyCloak reports a login and KeyCLoakLogOff returns True, the method
                    ' exits without calling RedirectToLoginPage; otherwise the forms login
                    ' redirect is used.
                    If keyCloakSession.KeyCLoakLogOff() Then
                        Exit Sub
                    End If
                End If
                ' FormsAuthentication.RedirectToLoginPage does not end the response, so the Exit
                ' Sub that follows is what stops the remaining checks and MyBase.OnLoad from
                ' running.
                FormsAuthentication.RedirectToLoginPage()
                Exit Sub
            End If
            ' Pages without a master skip every remaining check, including access control; only
            ' the KeyCloak check above applies to them.
            If Me.Master IsNot Nothing Then
                Utility.Msg_Blank(Me.Master)
                If Not IsPostBack Then
                    Dim isContactLogin As Boolean = False
                    Try
                        ' Field 0 of the decrypted AuditAccount holds the login type, compared
                        ' with the LoginType enum names. Any failure, such as a missing session
                        ' value, leaves isContactLogin False, so access is then checked.
                        If Utility.Decrypt(Session("AuditAccount")).Split("|")(0) = LoginType.CustomerContact.ToString _
                            Or Utility.Decrypt(Session("AuditAccount")).Split("|")(0) = LoginType.ResellerContact.ToString Then
                            isContactLogin = True
                        End If
                    Catch ex As Exception

                    End Try
                    ' Customer and reseller contacts skip AccessAllowed; everyone else is checked
                    ' and, when refused, sent away by StopRequest, which ends the request.
                    If Not isContactLogin Then
                        AccessAllowed()
                    End If


                    ' The company in effect when the page was first rendered is kept in view
                    ' state; the postback branch below compares it with the session to detect a
                    ' company change.
                    Me.ViewState("PageCompanyId") = Session("CompanyId")
                    RendaVik.MachPanel.Utility.BreadCrumb.SetPagetitle(Master, "#", False)
                    RendaVik.MachPanel.Utility.BreadCrumb.SetGoBackButtonURL(Master, "#")
                    If Request.Cookies("MachPanel") IsNot Nothing Then
                        Dim c As HttpCookie = Request.Cookies("MachPanel")
                        ' Sliding expiry: an Application("SessionTimeOut") of 0 means one year,
                        ' otherwise that many minutes from now. Example: 20 makes the cookie
                        ' expire 20 minutes after this request, so each first load of a page
                        ' pushes the expiry forward.
                        If HttpContext.Current.Application("SessionTimeOut") = 0 Then
                            c.Expires = Date.Now.AddDays(365)
                        Else
                            c.Expires = Date.Now.AddMinutes(HttpContext.Current.Application("SessionTimeOut"))
                        End If

                        ' An MPVersion subkey that differs from Utility.CoreVersion, ignoring
                        ' case, forces a new login; a cookie without the subkey passes this check.
                        If c("MPVersion") IsNot Nothing Then
                            If c("MPVersion").ToLower <> Utility.CoreVersion.ToLower Then
                                CommonEF.UpdateSessionEndTime(Request.Cookies("Login").Value)
                                FormsAuthentication.SignOut()
                                FormsAuthentication.RedirectToLoginPage()
                                Exit Sub
                            End If
                        End If
                        ' Adding the request cookie to the response is what sends the new expiry
                        ' to the browser; changing Expires on the request copy alone does not
                        ' reach the client.
                        Response.Cookies.Add(c)
                        Dim UseBalancer As Boolean = False
                        Try
                            ' More than one server role row turns on session copying for other
                            ' servers; a failure while querying is swallowed and treated as a
                            ' single server.
                            If LoadBalancer.GetAllServerRole.Rows.Count > 1 Then
                                UseBalancer = True
                            End If
                        Catch ex As Exception

                        End Try
                        If UseBalancer Then
                            Dim Sessionstr As String = ""
                            For x As Integer = 0 To Session.Count - 1
                                ' Only String, Integer and Boolean session values are serialized;
                                ' values of other types are left out. Each pair is written as key,
                                ' Ω, value, √. Example: CompanyId "5" and IsAdmin True give
                                ' "CompanyIdΩ5√IsAdminΩTrue√".
                                If TypeOf Session(Session.Keys(x)) Is String OrElse TypeOf Session(Session.Keys(x)) Is Integer OrElse TypeOf Session(Session.Keys(x)) Is Boolean Then
                                    Sessionstr = Sessionstr & Session.Keys(x) & "Ω" & Session(Session.Keys(x)) & "√"
                                End If
                            Next
                            ' The serialized text is encrypted and stored under the current
                            ' session ID with TempDataType.Sessiondata.
                            LoadBalancer.InsertTempData(TempDataType.Sessiondata, Session.SessionID, Utility.Encrypt(Sessionstr))
                        End If
                        ' Links the login record to this session ID using field 1 of the decrypted
                        ' AuditAccount, so AuditAccount must be set and decrypt to at least two
                        ' fields here.
                        CommonEF.UPDATESessionLoginId(Utility.Decrypt(Session("AuditAccount")).Split("|")(1), Request.Cookies("Login").Value, HttpContext.Current.Session.SessionID)
                    Else
                        ' A first request without a MachPanel cookie is treated like an invalid
                        ' session and signed out.
                        CommonEF.UpdateSessionEndTime(Request.Cookies("Login").Value)
                        FormsAuthentication.SignOut()
                        If KeyCloak.LoggedInKeyCloak() Then
                            If keyCloakSession.KeyCLoakLogOff() Then
                                Exit Sub
                            End If
                        End If
                        FormsAuthentication.RedirectToLoginPage()
                        Exit Sub
                    End If
                Else
                    Dim changeCompany As Boolean = False
                    Try
                        ' The comparison is late-bound on the view-state and session objects. A
                        ' view-state value that is missing or empty skips the check, and any
                        ' exception during the comparison is swallowed and treated as no change.
                        ' Example: a page rendered with PageCompanyId "5" that posts back after
                        ' the session moved to "7" sets changeCompany.
                        If Me.ViewState("PageCompanyId") IsNot Nothing AndAlso Me.ViewState("PageCompanyId") <> "" AndAlso Me.ViewState("PageCompanyId") <> Session("CompanyId") Then
                            changeCompany = True
                        End If
                    Catch ex As Exception

                    End Try

                    If changeCompany Then
                        ' A postback to a page rendered for another company than the session now
                        ' holds signs the user out instead of processing the postback.
                        CommonEF.UpdateSessionEndTime(Request.Cookies("Login").Value)
                        FormsAuthentication.SignOut()
                        If KeyCloak.LoggedInKeyCloak() Then
                            If keyCloakSession.KeyCLoakLogOff() Then
                                Exit Sub
                            End If
                        End If
                        FormsAuthentication.RedirectToLoginPage()
                        Exit Sub
                    End If
                End If

                ' Runs on first requests and postbacks alike, recording the absolute URI of this
                ' request as the latest activity for the Login cookie's session.
                CommonEF.UpdateLastInteractionDateTimeAndActivity(Request.Cookies("Login").Value, HttpContext.Current.Request.Url.AbsoluteUri)
                ' A killed session ends the login only when none of EmployeeToClient,
                ' REmployeeToClient and PreviousEmployee is in session; while any of them is set,
                ' the kill flag is ignored. And rather than AndAlso is used, so IsSessionKilled is
                ' queried even when one of them is set.
                If CommonEF.IsSessionKilled(Request.Cookies("Login").Value) And Session("EmployeeToClient") Is Nothing And Session("REmployeeToClient") Is Nothing And Session("PreviousEmployee") Is Nothing Then
                    CommonEF.UpdateSessionEndTime(Request.Cookies("Login").Value)
                    FormsAuthentication.SignOut()
                    If KeyCloak.LoggedInKeyCloak() Then
                        If keyCloakSession.KeyCLoakLogOff() Then
                            Exit Sub
                        End If
                    End If
                    FormsAuthentication.RedirectToLoginPage()
                    Exit Sub
                End If
            End If
        End If


        ' Reached only when no check exited early; this is where the derived page's own Load
        ' handlers run.
        MyBase.OnLoad(e)
    End Sub


    ''' <summary>
    ''' Response.Redirect without a second argument ends the response by throwing
    ''' ThreadAbortException, which AccessAllowed rethrows so the redirect is not handled as a
    ''' failure. Overridable so a derived page can stop a request in its own way.
    ''' </summary>
    Public Overridable Sub StopRequest()
        Response.Redirect(Page.ResolveClientUrl("~/auth/stop.aspx"))
    End Sub

    ''' <summary>
    ''' Redirects to the licenses page with E=1 in the query string; like StopRequest, this redirect
    ''' ends the current response.
    ''' </summary>
    Protected Overridable Sub LicenseExpired()
        Response.Redirect(Page.ResolveClientUrl("~/PCC/System/Licenses.aspx?E=1"))
    End Sub

#Region "OpenURL"
    ''' <summary>
    ''' Registers, under the key "NewTab", a script block that calls window.open on the resolved
    ''' URL; a second call in the same request with the same key is ignored. The script tags are
    ''' written out because RegisterClientScriptBlock inserts the text as given. A blank or
    ''' whitespace URL registers nothing, while Nothing throws at Trim.
    ''' </summary>
    Protected Overridable Sub OpenURLInNewTab(Url As String)
        If Not String.IsNullOrEmpty(Url.Trim()) Then
            ' ResolveClientUrl turns an application-relative path beginning with "~/" into a path
            ' the browser can use from the current page.
            Page.RegisterClientScriptBlock("NewTab", "<script type='text/javascript' language='javascript'>window.open('" & Page.ResolveClientUrl(Url) & "');</script>")
        End If
    End Sub

    ''' <summary>
    ''' Unlike OpenURLInNewTab, the URL is used exactly as passed, without ResolveClientUrl, and the
    ''' code is registered as startup script under the key "script", so only the first registration
    ''' with that key and this page type takes effect per request. The window is 800 by 400, placed
    ''' at 100,100 and resizable.
    ''' </summary>
    Protected Overridable Sub OpenURLInNewWindow(Url As String)
        If Not String.IsNullOrEmpty(Url.Trim()) Then
            Dim strOnClick As String = "window.open('" + Url + "', 'popup_window', 'width=800,height=400,left=100,top=100,resizable=yes');"
            ClientScript.RegisterStartupScript(Me.GetType(), "script", strOnClick, True)
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Builds a URL for the login_up.php3 page on the server named in the customer's PleskInfo. The
    ''' server address is field 3 of the pipe-delimited PleskInfo, the password is field 2
    ''' decrypted, and the login name comes from PassportLogin. The reader is closed in Finally
    ''' whether reading succeeds or not; when no row exists, reading a column throws and the
    ''' exception leaves the method.
    ''' </summary>
    Public Shared Function LoginToPlesk(ByVal CustomerId As String) As String
        Dim sdr As SqlClient.SqlDataReader = Nothing
        Dim PleskLogin As String = String.Empty
        Dim BaseURL As String = String.Empty
        sdr = RendaVik.MachPanel.DBCore.Clients.GetCustomerByCustomerId(CustomerId)
        Dim strPleskInfo As String
        Try
            sdr.Read()
            strPleskInfo = sdr("PleskInfo")
            Try
                ' PassportLogin may be stored encrypted or as plain text: decryption is tried
                ' first and, if it throws, the raw column value is used.
                PleskLogin = Utility.Decrypt(sdr("PassportLogin"))
            Catch ex As Exception
                PleskLogin = sdr("PassportLogin")
            End Try
        Finally
            sdr.Close()
        End Try
        ' PleskInfo needs at least four fields: field 3 goes to the Plesk constructor and field 2
        ' must decrypt.
        Dim strIP As String = strPleskInfo.Split("|")(3)
        Dim Plk As New RendaVik.MachPanel.DBCore.Plesk(strIP)
        ' TrimEnd drops a trailing slash so the base URL and "/login_up.php3" join with a single
        ' slash. The login name and decrypted password are appended as they are, followed by a
        ' fixed success_redirect_url of /smb/.
        BaseURL = Plk.PleskBaseURL.TrimEnd("/") + "/login_up.php3?login_name=" + PleskLogin + "&passwd=" + Utility.Decrypt(strPleskInfo.Split("|")(2)) + "&success_redirect_url=/smb/"
        Return BaseURL
    End Function
    ''' <summary>
    ''' Changes the password on the remote server first and only then stores the new encrypted
    ''' password in PleskInfo, so if the remote call throws, the stored record is left as it was.
    ''' The customer row supplies CompanyId, OwnerId and PleskInfo, whose fields are 0 login, 1
    ''' export profile id, 2 password and 3 server address; the reader is closed before any remote
    ''' call.
    ''' </summary>
    Public Shared Sub ResetPleskPassword(ByVal CustomerId As String, ByVal NewPassword As String)
        Dim sdr As SqlClient.SqlDataReader = Nothing
        sdr = RendaVik.MachPanel.DBCore.Clients.GetCustomerByCustomerId(CustomerId)
        Dim CompanyId, OwnerId, strPleskInfo As String
        Try
            sdr.Read()
            CompanyId = sdr("CompanyId")
            OwnerId = sdr("OwnerId")
            strPleskInfo = sdr("PleskInfo")
        Finally
            sdr.Close()
        End Try
        Dim PleskLogin As String = strPleskInfo.Split("|")(0)
        Dim PleskExportProfileId As String = strPleskInfo.Split("|")(1)
        Dim strIp As String = strPleskInfo.Split("|")(3)
        Dim Plesk As New RendaVik.MachPanel.DBCore.Plesk(strIp)
        ' CompanyId "1" with a non-zero OwnerId selects the reseller reset; every other
        ' combination, including OwnerId "0", uses the customer reset. Example: CompanyId 1 and
        ' OwnerId 12 call ResetResellerPassword; CompanyId 4 and OwnerId 12 call
        ' ResetCustomerPassword.
        If CompanyId = "1" AndAlso OwnerId <> "0" Then
            Plesk.ResetResellerPassword(PleskLogin, NewPassword)
        Else
            Plesk.ResetCustomerPassword(PleskLogin, NewPassword)
        End If

        ' Rebuilds PleskInfo with fields 0, 1 and 3 unchanged and field 2 replaced by the newly
        ' encrypted password; any fields after index 3 in the old value are not carried over.
        Dim strPleskInfoN As String = PleskLogin & "|" & PleskExportProfileId & "|" & Utility.Encrypt(NewPassword) & "|" & strIp
        RendaVik.MachPanel.DBCore.Clients.UpdateCustomerPleskInfo(Nothing, CustomerId, strPleskInfoN)


    End Sub

#Region "Check Access Level"

    'function used in onLoad to check access level on the page
    Private Sub AccessAllowed()
        ' Access starts as granted, so a URL no branch recognizes is allowed unless the
        ' sub-reseller lists at the end refuse it. Each test looks for a substring in the
        ' lower-cased RawUrl, which includes the query string, and the first top-level branch that
        ' matches is the only one consulted. Example: "/pcc/billing/dashboard.aspx" is granted by
        ' the dashboard test before the billing branch is reached.
        Dim accessGranted As Boolean = True
        Try
            ' aal is the comma-separated list of allowed function numbers for the session's
            ' employee. Every test looks for "," & number & ",", which keeps one number from
            ' matching inside another but needs the list to begin and end with a comma. Example:
            ' with aal ",3,15,42," a function numbered 15 passes, while one numbered 5 fails
            ' because ",5," is absent.
            Dim aal As String = SystemSettings.AccessAllowedList(Session("EmployeeId"))
            Dim ClientCompanyModuleInfo As ModuleInfo = Helper.GetModuleInfo(Session("CompanyId"))
            Dim ProviderModuleInfo As ModuleInfo = Nothing
            ' Company "1" stands for the provider: for other companies the module info of company
            ' 1 is loaded separately, and for company 1 both variables refer to the same object.
            ' Several sections below refuse only when neither the provider nor the client company
            ' has the module enabled.
            If Session("CompanyId") <> "1" Then
                ProviderModuleInfo = Helper.GetModuleInfo("1")
            Else
                ProviderModuleInfo = ClientCompanyModuleInfo
            End If
            'CHECK PCC
            If Me.Request.RawUrl.ToLower.Contains("dashboard.aspx") Then
                ' Any URL containing dashboard.aspx is granted without consulting aal, whatever
                ' folder it is in.
                accessGranted = True
            ElseIf Me.Request.RawUrl.ToLower.Contains("mailchimp.aspx") Then
                ' This page needs the Quick_Action function.
                accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Quick_Action) & ",")
            ElseIf Me.Request.RawUrl.ToLower.Contains("/rds/") Then
                ' RDS pages need the RDS function. The page tests below run only while that is
                ' granted and then replace it with a stricter function, so the result needs both.
                ' Example: manage.aspx needs RDS and Subscriptions; a page not listed needs RDS
                ' alone.
                accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.RDS) & ",")
                If Me.Request.RawUrl.ToLower.Contains("manage.aspx") AndAlso accessGranted Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("rdsaccounts.aspx") AndAlso accessGranted Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.RDSGroupAccountAction) & ",")
                ElseIf (Me.Request.RawUrl.ToLower.Contains("addpackage.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editpackage.aspx")) AndAlso accessGranted Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.RDSProducts) & ",")
                ElseIf (Me.Request.RawUrl.ToLower.Contains("servergroups.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addservergroup.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editservergroup.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addserver.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editserver.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("servers.aspx")) AndAlso
                    accessGranted Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.RDSProvider) & ",")
                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/clients/") Then
                If Me.Request.RawUrl.ToLower.Contains("clientslist.aspx") Then
                    ' The /clients/ branch sets access only for the pages listed; other pages
                    ' under /clients/ stay granted. Tests run in order and match by substring, so
                    ' an earlier page name takes any URL that also contains a later one.
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Customers_Resellers) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("clientdetail.aspx?rd=1") Then
                    ' The rd=1 variant is tested before the plain clientdetail.aspx test, which
                    ' would also match it; both cases apply the same rules.
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Customers_Resellers) & ",")
                    Dim sdr As SqlClient.SqlDataReader = Nothing
                    Dim BelongsToReseller As Boolean = False
                    Try
                        ' Looks up the customer from the CID query value. A missing CID, a missing
                        ' row or any read error is swallowed, and the customer is then treated as
                        ' not belonging to a reseller; the reader is closed whenever it was
                        ' opened.
                        sdr = RendaVik.MachPanel.DBCore.Clients.GetCustomerByCustomerId(Request.QueryString("CID"))
                        sdr.Read()
                        If sdr("OwnerId") <> "0" Then
                            BelongsToReseller = True
                        End If
                    Catch ex As Exception

                    Finally
                        If sdr IsNot Nothing Then sdr.Close()
                    End Try
                    If BelongsToReseller Then
                        ' For a reseller-owned customer the result is replaced, not combined: only
                        ' SubResellerAsCustomer decides, whatever the Customers_Resellers test
                        ' gave.
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.SubResellerAsCustomer) & ",")
                    End If

                ElseIf Me.Request.RawUrl.ToLower.Contains("clientdetail.aspx") Then
                    ' Same rules as the rd=1 case: Customers_Resellers, replaced by
                    ' SubResellerAsCustomer when OwnerId is not "0".
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Customers_Resellers) & ",")
                    Dim sdr As SqlClient.SqlDataReader = Nothing
                    Dim BelongsToReseller As Boolean = False
                    Try
                        sdr = RendaVik.MachPanel.DBCore.Clients.GetCustomerByCustomerId(Request.QueryString("CID"))
                        sdr.Read()
                        If sdr("OwnerId") <> "0" Then
                            BelongsToReseller = True
                        End If
                    Catch ex As Exception

                    Finally
                        If sdr IsNot Nothing Then sdr.Close()
                    End Try
                    If BelongsToReseller Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.SubResellerAsCustomer) & ",")
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("subscriptions.aspx") Then
                    ' Subscription detail pages need the Subscriptions function and, for each
                    ' service type, that module enabled for the client company; the module test
                    ' can only turn access off, never on.
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("dh.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsDedicatedHostingEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("rh.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsMiscHostingEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("sh.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsWebHostingEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("domain.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsDomainRegistrationEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("ssl.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsSSLEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("sp.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsSharePointEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("exh.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsExchangeEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("ocs.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsLyncEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("vps.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsVPSEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("crm.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsCRMEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("o365") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsOffice365Enabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("wfh.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsWorkFolderEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("ad.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsActiveDirectoryEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("cspprofiles") OrElse Me.Request.RawUrl.ToLower.Contains("cspsyncjobs") Then
                    ' These CSP pages under /clients/ depend only on IsOffice365Enabled for the
                    ' client company; no function number is checked.
                    If Not ClientCompanyModuleInfo.IsOffice365Enabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("servicesubscription.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.ServiceSubscription) & ",")
                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/reseller/") Then
                If Me.Request.RawUrl.ToLower.Contains("resellercommissionlist.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("list.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("newcommissiontransaction") Then
                    ' list.aspx also matches any page whose name ends in list.aspx under
                    ' /reseller/, so all such pages need SubResellerAsCustomer.
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.SubResellerAsCustomer) & ",")
                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/billing/") Then
                ' Billing pages need the Billing function and then billing enabled for the login.
                ' Only after both pass does a page-specific function replace the result; billing
                ' pages not listed keep the Billing result.
                accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Billing) & ",")
                If accessGranted Then
                    Dim blnBillingPackage As Boolean
                    If IsLoggedInAsCustomer OrElse IsLoggedInAsCustomerContact Then
                        ' Customers and customer contacts use Session("BillingEnabled"), treated
                        ' as False when absent; all other logins use the provider company's
                        ' IsBillingEnabled.
                        blnBillingPackage = If(Session("BillingEnabled") IsNot Nothing, Convert.ToBoolean(Session("BillingEnabled")), False)
                    Else
                        blnBillingPackage = ProviderModuleInfo.IsBillingEnabled
                    End If

                    If Not blnBillingPackage Then
                        accessGranted = False
                    ElseIf Me.Request.RawUrl.ToLower.Contains("documents.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("advbillinginvoices.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("billingsummary.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("bankaccount.aspx") Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Billing_Operations) & ",")
                    ElseIf Me.Request.RawUrl.ToLower.Contains("invoicedetail.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("paymentdetail.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("vcreditadj.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("refunddetail.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("registerrefund.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("creditadj.aspx") Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Generate_Invoice) & ",")
                    ElseIf Me.Request.RawUrl.ToLower.Contains("statments.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("statmentdetail.aspx") Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.View_Billing_Statement) & ",")
                    ElseIf Me.Request.RawUrl.ToLower.Contains("coupons.aspx") Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.BillingCoupons) & ",")
                    ElseIf Me.Request.RawUrl.ToLower.Contains("payments.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("sepa.aspx") Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Process_Payment) & ",")
                    ElseIf Me.Request.RawUrl.ToLower.Contains("creditcards.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addcard.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("sepaprofiles.aspx") Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Manage_Paymet_Profile) & ",")
                    ElseIf Me.Request.RawUrl.ToLower.Contains("transactionlog.aspx") Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Billing_Operation_TransactionLog) & ",")
                    ElseIf Me.Request.RawUrl.ToLower.Contains("registerpayment.aspx") Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Register_Payment) & ",")
                    End If
                End If

            ElseIf Me.Request.RawUrl.ToLower.Contains("/helpdesk/") Then
                ' HelpDeskEnabled refuses the whole helpdesk only when it is set and False. When
                ' it is absent, Convert.ToBoolean of Nothing gives False, and because And
                ' evaluates both sides the test is False And True, which is False, so the page
                ' tests continue.
                If Session("HelpDeskEnabled") IsNot Nothing And Not Convert.ToBoolean(Session("HelpDeskEnabled")) Then
                    accessGranted = False
                ElseIf Me.Request.RawUrl.ToLower.Contains("viewticketdetail.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("viewtickets.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("submitticket.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addresponse.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editresponse.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Helpdesk) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("adminuserlisting.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addadminuser.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editadminuser.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Admin_Users) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("departmentlisting.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("adddepartment.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editdept.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Department) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("emailtemplates.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addannouncement.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Announcements) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("generalsettings.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.General_Settings) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("managestatuses.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editstatuses.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Ticket_Statuses) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("managepriorities.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Ticket_Priorities) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("blockingsettings.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Blocking_Settings) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("popaccounts.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addpopaccount.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editpopaccount.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("ticketrules.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editticketrule.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.POP_Email_Accounts) & ",")
                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/network/") Then
                ' The network branch has three independent If blocks, and a later block that
                ' matches overwrites the result of an earlier one. Datacenter, rack and switch
                ' pages share Manage_Datacenter.
                If Me.Request.RawUrl.ToLower.Contains("datacenter.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("racks.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addrack.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editrack.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("rackdetail.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("switches.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addswitch.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editswitch.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("switchdetail.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("dcdetail.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editdatacenter.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("adddatacenter.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Manage_Datacenter) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("dhosting.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("dhdetail.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Dedicated_Hosting_Provider) & ",")
                    ' Hosting provider pages are refused only when both the provider and the
                    ' client company lack the module; either one having it is enough.
                    If Not ProviderModuleInfo.IsDedicatedHostingEnabled And Not ClientCompanyModuleInfo.IsDedicatedHostingEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("shosting.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("shdetail.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Shared_Hosting_Provider) & ",")
                    If Not ProviderModuleInfo.IsWebHostingEnabled And Not ClientCompanyModuleInfo.IsWebHostingEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("rhosting.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("rhdetail.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Reselling_Hosting_Provider) & ",")
                    If Not ProviderModuleInfo.IsMiscHostingEnabled And Not ClientCompanyModuleInfo.IsMiscHostingEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("nameservers.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Managed_Name_Servers) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("domainaccounts.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("domaindetail.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("domainverification.aspx") Then
                    ' Domain account pages need two functions at once: Managed_Domain_Accounts and
                    ' DomainFlexGroupAction.
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Managed_Domain_Accounts) & ",") AndAlso aal.Contains("," & CInt(ModuleFunctions_Enum.DomainFlexGroupAction) & ",")
                    If Not ProviderModuleInfo.IsDomainRegistrationEnabled And Not ClientCompanyModuleInfo.IsDomainRegistrationEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("ipaddress.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addippool.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("pooldetail.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.IP_Pools) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("provisioning.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Provision_Dashboard) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("servicequeue.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Service_Queue) & ",")
                End If
                ' Second independent block: server management and monitoring pages are decided
                ' here regardless of what the first block set.
                If Me.Request.RawUrl.ToLower.Contains("servermanagement.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editserverinfo.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addnewserver.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Server_Management) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("listmonitors.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addnewmonitor.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addmonstep2.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editmonitors.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("monitoringactions.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Monitoring) & ",")
                End If
                ' Third block: any URL containing groupactions.aspx is decided by
                ' NetworkFlexGroupAction alone, overwriting both earlier blocks.
                If Me.Request.RawUrl.ToLower.Contains("groupactions.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.NetworkFlexGroupAction) & ",")
                End If
                'check DC 
            ElseIf Me.Request.RawUrl.ToLower.Contains("/dc/") Then
                ' Every domain-controller page first needs the ActiveDirectory function; only then
                ' does a page-specific function decide, and pages not listed keep True.
                If Not (aal.Contains("," & CInt(ModuleFunctions_Enum.ActiveDirectory) & ",")) Then
                    accessGranted = False
                ElseIf Me.Request.RawUrl.ToLower.Contains("domaincontroller.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("adddc.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Domain_Controllers) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("listadorgs.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addou.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("manageorg.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Org_Units) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("listadusers.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addaduser.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.AD_Users) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("adsyncusagereport.aspx") Or Me.Request.RawUrl.ToLower.Contains("adhostingusagereport.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.ActiveDirectoryReports) & ",")
                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/voice") Then
                ' The /voice test has no trailing slash, so any path segment starting with voice
                ' matches. plan.aspx needs HostedVoice_Setup in place of HostedVoice, while the
                ' accounts and manage pages recheck HostedVoice.
                accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.HostedVoice) & ",")
                If Me.Request.RawUrl.ToLower.Contains("plan.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.HostedVoice_Setup) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("accounts.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("manage.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.HostedVoice) & ",")
                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/sales") Then
                ' All /sales pages share one function, Sales_Dashboard.
                accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Sales_Dashboard) & ",")
            ElseIf Me.Request.RawUrl.ToLower.Contains("/packages/") Then
                ' Package pages are identified by page name or by the ptype query value in RawUrl,
                ' tested in the order written. Because this branch comes before the /vps/ branch,
                ' a URL under /packages/vps/ is decided here. The VPS case sets access only for
                ' the listing, add and edit pages; other VPS package pages keep True.
                If Me.Request.RawUrl.ToLower.Contains("/vps/") OrElse (Me.Request.RawUrl.ToLower.Contains("productlisting.aspx") AndAlso Me.Request.RawUrl.ToLower.Contains("ptype=19")) Then
                    If Me.Request.RawUrl.ToLower.Contains("productlisting.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addpackage.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editpackage.aspx") Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.VPSProduct) & ",")
                        If Not ClientCompanyModuleInfo.IsVPSEnabled Then
                            accessGranted = False
                        End If
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("tldlisting.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addtld.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("edittld.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.TLDs) & ",")
                    If Not ClientCompanyModuleInfo.IsDomainRegistrationEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("ptype=16") OrElse Me.Request.RawUrl.ToLower.Contains("editexpackage.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addexchangepackage.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Exchange_Packages) & ",")
                    If Not ClientCompanyModuleInfo.IsExchangeEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("ptype=17") OrElse Me.Request.RawUrl.ToLower.Contains("editsppackage.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addsppackage.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addsptemplate.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.SharePoint_Packages) & ",")
                    If Not ClientCompanyModuleInfo.IsSharePointEnabled Then
                        accessGranted = False
                    End If
                ElseIf (Me.Request.RawUrl.ToLower.Contains("ptype=14") OrElse Me.Request.RawUrl.ToLower.Contains("addcrmpackage.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editcrmpackage.aspx")) Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.CRM_Packages) & ",")
                    If Not ClientCompanyModuleInfo.IsCRMEnabled Then
                        accessGranted = False
                    End If
                ElseIf (Me.Request.RawUrl.ToLower.Contains("ptype=18") OrElse Me.Request.RawUrl.ToLower.Contains("addocspackage.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editocspackage.aspx")) Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Lync_Packages) & ",")
                    If Not ClientCompanyModuleInfo.IsLyncEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("ptype=21") AndAlso (Me.Request.RawUrl.ToLower.Contains("productlisting.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("cspplan.aspx")) Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Manage_Plans) & ",")
                    If Not ClientCompanyModuleInfo.IsOffice365Enabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("ptype=22") AndAlso (Me.Request.RawUrl.ToLower.Contains("productlisting.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addpackage.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editpackage.aspx")) Then
                    ' RDS product pages need RDSProducts and the client company's IsRDSEnabled;
                    ' the same function also guards the RDS add and edit package pages under
                    ' /rds/.
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.RDSProducts) & ",")
                    If Not ClientCompanyModuleInfo.IsRDSEnabled Then
                        accessGranted = False
                    End If
                ElseIf (Me.Request.RawUrl.ToLower.Contains("ptype=23") OrElse Me.Request.RawUrl.ToLower.Contains("workfolderpackage.aspx")) Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.WorkFolders_Packages) & ",")
                    If Not ClientCompanyModuleInfo.IsWorkFolderEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("ptype=24") AndAlso (Me.Request.RawUrl.ToLower.Contains("productlisting.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("plan.aspx")) Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.HostedVoice_Setup) & ",")
                    If Not ClientCompanyModuleInfo.IsSIPHostingEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("ptype=25") AndAlso (Me.Request.RawUrl.ToLower.Contains("productlisting.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("plan.aspx")) Then
                    ' ptype=25 pages are gated only by IsHostedVoiceEnabled for the client
                    ' company; no function number is checked.
                    If Not ClientCompanyModuleInfo.IsHostedVoiceEnabled Then
                        accessGranted = False
                    End If
                ElseIf (Me.Request.RawUrl.ToLower.Contains("ptype=3") OrElse Me.Request.RawUrl.ToLower.Contains("adpackage.aspx")) Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.AD_Packages) & ",")
                    If Not ClientCompanyModuleInfo.IsActiveDirectoryEnabled Then
                        accessGranted = False
                    End If
                ElseIf (Me.Request.RawUrl.ToLower.Contains("nhproductlisting.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addnhpackage.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editnhpackage.aspx")) Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.MiscHosting_Packages) & ",")
                    If Not ClientCompanyModuleInfo.IsMiscHostingEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("/editpackage.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("/productlisting.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("/productbasicinfo.aspx") Then
                    ' This general package test follows the typed ones, so a URL with a matching
                    ' ptype is decided above. It refuses only when IsWebHostingEnabled,
                    ' IsDedicatedHostingEnabled and IsSSLEnabled are all False for the client
                    ' company.
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Web_Hosting_Packages) & ",")
                    If Not ClientCompanyModuleInfo.IsWebHostingEnabled And Not ClientCompanyModuleInfo.IsDedicatedHostingEnabled And Not ClientCompanyModuleInfo.IsSSLEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("digicertproductlisting.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.SSL_Certificates_Packages) & ",")
                    If Not ClientCompanyModuleInfo.IsSSLEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("editaddon.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.AddOn_Services) & ",")
                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/exchange/") Then
                ' Exchange pages need Manage_Exchange and the module on the provider or the client
                ' company. Each page test below is joined to accessGranted, so it only narrows a
                ' result that is still granted.
                accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Manage_Exchange) & ",")
                If Not ProviderModuleInfo.IsExchangeEnabled And Not ClientCompanyModuleInfo.IsExchangeEnabled Then
                    accessGranted = False
                Else
                    If (Me.Request.RawUrl.ToLower.Contains("exchangeservergroups.aspx") AndAlso accessGranted) OrElse
                    (Me.Request.RawUrl.ToLower.Contains("addexchangeservergroup.aspx") AndAlso accessGranted) OrElse
                    (Me.Request.RawUrl.ToLower.Contains("editexchangeservergroup.aspx") AndAlso accessGranted) OrElse
                    (Me.Request.RawUrl.ToLower.Contains("editexchangeserver.aspx") AndAlso accessGranted) OrElse
                    (Me.Request.RawUrl.ToLower.Contains("addexchangeserver.aspx") AndAlso accessGranted) Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Exchange) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("exaccounts.aspx") AndAlso accessGranted) OrElse
                    (Me.Request.RawUrl.ToLower.Contains("exaccountdetail.aspx") AndAlso accessGranted) Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.ExchangeAccountCreation_Termination_ResellerExchange_ChangeResellerStatistics) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("mailboxmanager.aspx") AndAlso accessGranted) Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.ExchangeMailbox_Manager) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("exchdatabases.aspx") AndAlso accessGranted) Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.DatabasesTemplates) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("mailboxtemplates.aspx") AndAlso accessGranted) Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.MailBoxTemplates) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("spamfilters.aspx") AndAlso accessGranted) Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.SpamFilters) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("publicfoldermailbox.aspx") AndAlso accessGranted) Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.PublicFolderMailboxes) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("rbac.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.RBAC) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("mailboxmigration.aspx") AndAlso accessGranted) Then
                        ' Mailbox migration is refused for sub-resellers whatever their functions.
                        If Not IsSubReseller Then
                            accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.MailBoxMigration) & ",")
                        Else
                            accessGranted = False
                        End If
                    End If
                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/migration/") Then
                ' Each migration page needs Migration and the matching client module; pages not
                ' listed keep True, and the sub-reseller test after this chain refuses every
                ' /migration/ page for sub-resellers.
                If Me.Request.RawUrl.ToLower.Contains("exchmigration.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Migration) & ",")
                    If Not ClientCompanyModuleInfo.IsExchangeEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("spmigration.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Migration) & ",")
                    If Not ClientCompanyModuleInfo.IsSharePointEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("crmmigration.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Migration) & ",")
                    If Not ClientCompanyModuleInfo.IsCRMEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("lyncmigration.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Migration) & ",")
                    If Not ClientCompanyModuleInfo.IsLyncEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("vpsimport.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Migration) & ",")
                    If Not ClientCompanyModuleInfo.IsVPSEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("whmcsimport.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Migration) & ",")
                    If Not ClientCompanyModuleInfo.IsWHMCSEnabled Then
                        accessGranted = False
                    End If
                End If
                If IsSubReseller Then
                    accessGranted = False
                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/system/") Then
                'check Access
                If (Me.Request.RawUrl.ToLower.Contains("servergroups.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addservergroup.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editservergroup.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editserver.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addserver.aspx")) Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Servers) & ",")
                    ' The /system/ branch has two If chains, and when a page matches both, the
                    ' second overwrites the first. Server group and server pages here need Servers
                    ' and the client company's IsWebHostingEnabled.
                    If Not ClientCompanyModuleInfo.IsWebHostingEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("hmcprovider.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("ocsprovider.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("databaseserver.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("mailserver.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("ftpserver.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("webserver.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("dnsserver.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("statsserver.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Servers_Providers) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("auditlog.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Audit_Log) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("remoteservers.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("servers.aspx?t=1") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Remote_Servers) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("skulookups.aspx") AndAlso accessGranted Then
                    'check Access
                    If Not ClientCompanyModuleInfo.IsOffice365Enabled Then
                        ' accessGranted is still True at this point of the /system/ branch, so the
                        ' AndAlso never blocks this test and only IsOffice365Enabled decides in
                        ' the first chain.
                        accessGranted = False
                    End If
                ElseIf (Me.Request.RawUrl.ToLower.Contains("cspprofiles.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("cspsyncjobs.aspx")) AndAlso accessGranted Then
                    'check Access
                    If Not ClientCompanyModuleInfo.IsOffice365Enabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("logsexplorer.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.LogsExplorer) & ",")
                End If

                ' Second chain, evaluated after the first. Example for cspprofiles.aspx: the first
                ' chain sets False when IsOffice365Enabled is False, and the CspProfile test at
                ' the end of this chain is then skipped by its AndAlso accessGranted, leaving
                ' False; with the module enabled, CspProfile decides.
                If Me.Request.RawUrl.ToLower.Contains("companysettings.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.General_Info) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("accesscontrol/manage.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.AccessControl) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("menusettings.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Menu_Settings) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("themesettings.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Theme_Settings) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("configuremodules.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Modules_Config) & ",")
                    'TAX ZONE AND PAYMENT GROUPS
                ElseIf Me.Request.RawUrl.ToLower.Contains("billingsettings.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("taxzones.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addtaxzone.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("taxreport.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("paymentgroups.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addpaymentgroup.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editpaymentgroup.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Billing_Configuration) & ",")
                    'ANTI FRAUD
                ElseIf Me.Request.RawUrl.ToLower.Contains("antifraudfilters.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("afplugins.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("filterdetail.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.AntiFraud) & ",")
                    'EMAIL TEMPLATE
                ElseIf Me.Request.RawUrl.ToLower.Contains("editrule.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("emailtemplates.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("emailsendingoptions.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Email_Templates) & ",")

                ElseIf Me.Request.RawUrl.ToLower.Contains("exchangeprovider.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Servers_Providers) & ",")
                    ' Exchange provider settings need Servers_Providers and the client company's
                    ' IsExchangeEnabled.
                    If Not ClientCompanyModuleInfo.IsExchangeEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("hostingcp.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("domainregistrars.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editenom.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editstargate.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("exchange.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("sslvm.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Servers_Providers) & ",")
                    'ORDER FORMS
                ElseIf Me.Request.RawUrl.ToLower.Contains("orderformlist.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addorderform.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Order_Forms) & ",")
                    'notification.aspx
                ElseIf Me.Request.RawUrl.ToLower.Contains("notification.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Provider_Notification) & ",")
                    'ACCESS CONTROL
                ElseIf (Me.Request.RawUrl.ToLower.Contains("staff.aspx") Or Me.Request.RawUrl.ToLower.Contains("addstaffmember.aspx") Or Me.Request.RawUrl.ToLower.Contains("roles.aspx") Or Me.Request.RawUrl.ToLower.Contains("iplockdown.aspx") Or Me.Request.RawUrl.ToLower.Contains("addrole.aspx")) Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Admin_Access) & ",")
                    'Lists
                ElseIf Me.Request.RawUrl.ToLower.Contains("afplugins.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("ccblacklist.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("countrybl.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("ipbl.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("emailbl.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("domainbl.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("phonecountry.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("zipcheck.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.AntiFraud) & ",")
                    'License
                ElseIf Me.Request.RawUrl.ToLower.Contains("licenses.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Licenses) & ",")
                    'Load balancing
                ElseIf Me.Request.RawUrl.ToLower.Contains("loadbalancesetup.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.system_loadbalancing) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("logging.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.System_Logging) & ",")
                    'CspProfile and Cspaccountproduct 
                ElseIf (Me.Request.RawUrl.ToLower.Contains("cspprofiles.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("cspsyncjobs.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("skulookups.aspx")) AndAlso accessGranted Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.CspProfile) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("cspdistributors.aspx") Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.CSPDistributors) & ",")
                End If

            ElseIf Me.Request.RawUrl.ToLower.Contains("/sharepoint/") Then
                'check Access
                accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Manage_SharePoint) & ",")
                ' SharePoint pages need Manage_SharePoint and the module on the provider or the
                ' client company; the page tests narrow the result only while it is still granted.
                If Not ProviderModuleInfo.IsSharePointEnabled And Not ClientCompanyModuleInfo.IsSharePointEnabled Then
                    accessGranted = False
                Else
                    If ((Me.Request.RawUrl.ToLower.Contains("servergroups.aspx") AndAlso accessGranted) OrElse
                     (Me.Request.RawUrl.ToLower.Contains("addservergroup.aspx") AndAlso accessGranted) OrElse
                     (Me.Request.RawUrl.ToLower.Contains("editservergroup.aspx") AndAlso accessGranted) OrElse
                     (Me.Request.RawUrl.ToLower.Contains("editserver.aspx") AndAlso accessGranted) OrElse
                     (Me.Request.RawUrl.ToLower.Contains("addserver.aspx") AndAlso accessGranted)) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.SharePoint) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("spaccounts.aspx") AndAlso accessGranted) OrElse (Me.Request.RawUrl.ToLower.Contains("spaccountdetail.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.AccountsSharePoint) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("spusagereport.aspx") AndAlso accessGranted) OrElse (Me.Request.RawUrl.ToLower.Contains("sharepointsplareport.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Report_SharePoint) & ",")
                        ' The SPLA report is limited further to company "1"; other companies are
                        ' refused even with Report_SharePoint.
                        If Me.Request.RawUrl.ToLower.Contains("sharepointsplareport.aspx") AndAlso Session("CompanyId") <> "1" Then
                            accessGranted = False
                        End If
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("sharepointservices.aspx") AndAlso accessGranted) Then
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Servers_Providers) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("sharepointgroupactions.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.SharePointFlexGroupAction) & ",")
                    End If

                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/crm/") Then
                'check Access
                accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Manage_CRM) & ",")
                If Not ProviderModuleInfo.IsCRMEnabled And Not ClientCompanyModuleInfo.IsCRMEnabled Then
                    accessGranted = False
                Else
                    ' editservergroups.aspx, editserver.aspx and addserver.aspx are not joined to
                    ' accessGranted here, so for them the CRM function replaces the result
                    ' whatever Manage_CRM gave.
                    If ((Me.Request.RawUrl.ToLower.Contains("servergroups.aspx") AndAlso accessGranted) OrElse
                     (Me.Request.RawUrl.ToLower.Contains("addservergroup.aspx") AndAlso accessGranted) OrElse
                     Me.Request.RawUrl.ToLower.Contains("editservergroups.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editserver.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("addserver.aspx")) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.CRM) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("crmaccounts.aspx") AndAlso accessGranted) OrElse (Me.Request.RawUrl.ToLower.Contains("crmaccountdetail.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.AccountsCRM) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("crmsplareport.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("crmusagereport.aspx")) AndAlso accessGranted Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Report_CRM) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("crmprovider.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Servers_Providers) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("crmgroupactions.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.CRMFlexGroupAction) & ",")
                    End If

                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/vps/") Then
                'check Access
                accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Manage_VPS) & ",")
                ' VPS pages need Manage_VPS and the module on the provider or the client company;
                ' virtual network, setup, account, provider and report pages then each need their
                ' own function.
                If Not ProviderModuleInfo.IsVPSEnabled And Not ClientCompanyModuleInfo.IsVPSEnabled Then
                    accessGranted = False
                Else
                    If (Me.Request.RawUrl.ToLower.Contains("servergroups.aspx") AndAlso accessGranted) OrElse (Me.Request.RawUrl.ToLower.Contains("addservergroup.aspx") AndAlso accessGranted) OrElse
                   (Me.Request.RawUrl.ToLower.Contains("editservergroup.aspx") AndAlso accessGranted) OrElse
                   (Me.Request.RawUrl.ToLower.Contains("editserver.aspx") AndAlso accessGranted) OrElse
                   (Me.Request.RawUrl.ToLower.Contains("addserver.aspx") AndAlso accessGranted) OrElse
                   (Me.Request.RawUrl.ToLower.Contains("addvirtualnetwork.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.VPS) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("setup.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.VPSSetup) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("vpsaccounts.aspx") AndAlso accessGranted) OrElse (Me.Request.RawUrl.ToLower.Contains("vpsaccountdetail.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.VPSAccounts) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("vpsprovider.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Servers_Providers) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("vpsusagereport.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Report_VPS) & ",")
                    End If

                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/o365/") Then
                'check Access
                accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Office365) & ",")
                If Not ProviderModuleInfo.IsOffice365Enabled And Not ClientCompanyModuleInfo.IsOffice365Enabled Then
                    accessGranted = False
                Else
                    ' Tenant and plan pages under /o365/ narrow the Office365 result with Tenants
                    ' or Manage_Plans; powerbiview.aspx needs Office365_PowerBi.
                    If (Me.Request.RawUrl.ToLower.Contains("tenants.aspx") AndAlso accessGranted) OrElse (Me.Request.RawUrl.ToLower.Contains("tenantdetail.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Tenants) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("cspplanlisting.aspx") AndAlso accessGranted) OrElse (Me.Request.RawUrl.ToLower.Contains("cspplan.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Manage_Plans) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("powerbiview.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Office365_PowerBi) & ",")
                    End If
                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/workfolders/") Then
                'check Access
                accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.WorkFolders) & ",")
                ' WorkFolders pages need the WorkFolders function and the module on either side.
                ' accounts.aspx matches any page name ending in accounts.aspx in this folder.
                If Not ProviderModuleInfo.IsWorkFolderEnabled And Not ClientCompanyModuleInfo.IsWorkFolderEnabled Then
                    accessGranted = False
                Else
                    If (Me.Request.RawUrl.ToLower.Contains("accounts.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.WorkFolder_Accounts) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("workfolderproviders.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Servers_Providers) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("usagereport.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.WorkFolder_Usage_Reports) & ",")
                    End If
                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/mimecast/") Then

                'check Access
                accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Mimecast) & ",")

                ' The /mimecast/ pages check only function numbers; no module flag is consulted.
                If (Me.Request.RawUrl.ToLower.Contains("mimecastaccounts.aspx") AndAlso accessGranted) Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.MimecastAccounts) & ",")
                ElseIf (Me.Request.RawUrl.ToLower.Contains("apisettings.aspx") AndAlso accessGranted) Then
                    'check Access
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.MimecastApi) & ",")
                End If

            ElseIf Me.Request.RawUrl.ToLower.Contains("/wireless/") Then
                'check Access
                accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Manage_Microsoft_Wireless) & ",")
                ' After wirelessservices.aspx, any URL containing "server" needs Wireless_Servers,
                ' since that test is a bare substring.
                If Not ProviderModuleInfo.IsWirelessEnabled And Not ClientCompanyModuleInfo.IsWirelessEnabled Then
                    accessGranted = False
                Else
                    If (Me.Request.RawUrl.ToLower.Contains("wirelessservices.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Servers_Providers) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("server") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Wireless_Servers) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("wirelessaccounts.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Manage_Microsoft_Wireless) & ",")
                    End If
                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/ocs/") Then
                'check Access
                accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Manage_Lync) & ",")
                If Not ProviderModuleInfo.IsLyncEnabled And Not ClientCompanyModuleInfo.IsLyncEnabled Then
                    accessGranted = False
                Else
                    ' editocsservergroup.aspx, editocsserver.aspx and addocsserver.aspx are not
                    ' joined to accessGranted, so for them the Lync function replaces the result
                    ' whatever Manage_Lync gave.
                    If (Me.Request.RawUrl.ToLower.Contains("ocsservergroups.aspx") AndAlso accessGranted) OrElse (Me.Request.RawUrl.ToLower.Contains("addocsservergroup.aspx") AndAlso accessGranted) OrElse
                   (Me.Request.RawUrl.ToLower.Contains("editocsservergroup.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("editocsserver.aspx")) OrElse Me.Request.RawUrl.ToLower.Contains("addocsserver.aspx") Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Lync) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("ocsaccounts.aspx") AndAlso accessGranted) OrElse (Me.Request.RawUrl.ToLower.Contains("ocsaccountdetail.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.AccountsLync) & ",")
                    ElseIf (Me.Request.RawUrl.ToLower.Contains("ocssetup.aspx") AndAlso accessGranted) Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.SetupLync) & ",")
                    ElseIf Me.Request.RawUrl.ToLower.Contains("lyncusagereport.aspx") AndAlso accessGranted Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.LyncUsageReport) & ",")
                    ElseIf Me.Request.RawUrl.ToLower.Contains("calldatareport.aspx") AndAlso accessGranted Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.LyncCallDataReport) & ",")
                    ElseIf Me.Request.RawUrl.ToLower.Contains("conferencecallreport.aspx") AndAlso accessGranted Then
                        'check Access
                        accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.LyncConferenceCallReport) & ",")

                    End If
                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/hostmatic/") Then
                'check Access
                If Me.Request.RawUrl.ToLower.Contains("dnstemplate.aspx") Then
                    ' Only the DNS template and zone manager pages need functions here;
                    ' usagereport.aspx is granted explicitly, and other pages keep True.
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.dns_templates) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("dnszonemanager.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.DNS_Zone_Manager) & ",")

                ElseIf Me.Request.RawUrl.ToLower.Contains("usagereport.aspx") Then
                    accessGranted = True
                End If
            ElseIf Me.Request.RawUrl.ToLower.Contains("/client/") Then
                'check Access
                If Me.Request.RawUrl.ToLower.Contains("/billinghistory.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("/balance.aspx") Then
                    ' The /client/ test needs a slash right after client, so /clients/ URLs do not
                    ' match it. Most tests here start with a slash so that a short name like
                    ' /sh.aspx matches only a page with exactly that name.
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Generate_Invoice) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("/payprofiles.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Manage_Paymet_Profile) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("/subscriptions.aspx?i=1") OrElse Me.Request.RawUrl.ToLower.Contains("/subscriptions.aspx?i=2") OrElse Me.Request.RawUrl.ToLower.Contains("/subscriptions.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                ElseIf Me.Request.RawUrl.ToLower.Contains("/dh.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsDedicatedHostingEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("/rh.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsMiscHostingEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("/domain.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsDomainRegistrationEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("/ssl.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsSSLEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("/exh.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsExchangeEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("/sp.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsSharePointEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("/sh.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsWebHostingEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("/crm.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsCRMEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("/ocs.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsLyncEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("/vps.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsVPSEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("/wfh.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsWorkFolderEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("/ad.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Subscriptions) & ",")
                    If Not ClientCompanyModuleInfo.IsActiveDirectoryEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("/clienttickets.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("/submitticket.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Helpdesk) & ",")
                    'CHECK PACKAGES
                ElseIf Me.Request.RawUrl.ToLower.Contains("/shosting.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("/shdetail.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Shared_Hosting_Provider) & ",")
                    If Not ClientCompanyModuleInfo.IsWebHostingEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("/rhosting.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Reselling_Hosting_Provider) & ",")
                    If Not ClientCompanyModuleInfo.IsMiscHostingEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("/domainaccounts.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("/managedomain.aspx") Then
                    ' As in the network branch, domain pages need both Managed_Domain_Accounts and
                    ' DomainFlexGroupAction, plus the client company's
                    ' IsDomainRegistrationEnabled.
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Managed_Domain_Accounts) & ",") AndAlso aal.Contains("," & CInt(ModuleFunctions_Enum.DomainFlexGroupAction) & ",")
                    If Not ClientCompanyModuleInfo.IsDomainRegistrationEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("exaccounts.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("exaccountdetail.aspx") OrElse
                Me.Request.RawUrl.ToLower.Contains("exchangeservergroups.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("exgroupactions.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("exchdatabases.aspx") OrElse
                Me.Request.RawUrl.ToLower.Contains("publicfoldermailbox.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("mailboxtemplates.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("spamfilters.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.ExchangeAccountCreation_Termination_ResellerExchange_ChangeResellerStatistics) & ",")
                    If Not ClientCompanyModuleInfo.IsExchangeEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("spaccounts.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("spaccountdetail.aspx") OrElse
                Me.Request.RawUrl.ToLower.Contains("servergroups.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("sharepointsplareport.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("spusagereport.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("sharepointgroupactions.aspx") Then
                    ' servergroups.aspx appears in the SharePoint, CRM and VPS lists; the
                    ' SharePoint list comes first, so AccountsSharePoint and IsSharePointEnabled
                    ' decide it.
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.AccountsSharePoint) & ",")
                    If Not ClientCompanyModuleInfo.IsSharePointEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("crmaccounts.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("crmaccountdetail.aspx") OrElse
                Me.Request.RawUrl.ToLower.Contains("servergroups.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("crmsplareport.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("crmusagereport.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("crmgroupactions.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.AccountsCRM) & ",")
                    If Not ClientCompanyModuleInfo.IsCRMEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("ocsaccounts.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("ocsaccountdetail.aspx") OrElse
                Me.Request.RawUrl.ToLower.Contains("ocsservergroups.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("ocssetup.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("lyncsplareport.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("lyncusagereport.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("calldatareport.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("conferencecallreport.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.AccountsLync) & ",")
                    If Not ClientCompanyModuleInfo.IsLyncEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("dhosting.aspx") Then
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.Dedicated_Hosting_Provider) & ",")
                    If Not ClientCompanyModuleInfo.IsDedicatedHostingEnabled Then
                        accessGranted = False
                    End If
                ElseIf Me.Request.RawUrl.ToLower.Contains("vpsaccounts.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("vpsaccountdetail.aspx") OrElse
                Me.Request.RawUrl.ToLower.Contains("servergroups.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("vpsusagereport.aspx") OrElse Me.Request.RawUrl.ToLower.Contains("setup.aspx") Then
                    ' setup.aspx is a bare substring here, but ocssetup.aspx is taken by the Lync
                    ' list above before this test is reached.
                    accessGranted = aal.Contains("," & CInt(ModuleFunctions_Enum.VPSAccounts) & ",")
                    If Not ClientCompanyModuleInfo.IsVPSEnabled Then
                        accessGranted = False
                    End If
                End If
            End If
            ' Sub-resellers are refused, after all branch results, on every URL in these two
            ' lists, even if a branch granted access. Matching is by substring, so broad entries
            ' such as "pcc/system", "rcc/system", "pcc/network", "rcc/packages" and "/sales/"
            ' cover whole areas.
            If IsSubReseller Then
                'The only difference is that Remote servers and global config page will be executed from the provider.
                If Request.RawUrl.ToLower.Contains("auditlog.aspx") Or Request.RawUrl.ToLower.Contains("rcc/system/creditlimits.aspx") Or Request.RawUrl.ToLower.Contains("pcc/system/remoteservers.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/system/servers.aspx") Or Request.RawUrl.ToLower.Contains("pcc/system/threadsmanager.aspx") Or Request.RawUrl.ToLower.Contains("pcc/exchange/exchdatabases.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/exchange/exchdatabases.aspx") Or Request.RawUrl.ToLower.Contains("pcc/exchange/publicfoldermailbox.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/reseller/list.aspx") Or Request.RawUrl.ToLower.Contains("pcc/reseller/resellercommissionlist.aspx") Or Request.RawUrl.ToLower.Contains("pcc/reseller/newcommissiontransaction.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/vps/servergroups.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/vps/setup.aspx") Or Request.RawUrl.ToLower.Contains("pcc/ocs/ocsservergroups.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/clients/parkingpage.aspx") Or Request.RawUrl.ToLower.Contains("pcc/crm/servergroups.aspx") Or Request.RawUrl.ToLower.Contains("pcc/wireless/servergroups.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/sharepoint/servergroups.aspx") Or Request.RawUrl.ToLower.Contains("pcc/exchange/exchangeservergroups.aspx") Or Request.RawUrl.ToLower.Contains("pcc/rds/servergroups.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/rds/rdsprovider.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/workfolders/servergroups.aspx") Or Request.RawUrl.ToLower.Contains("pcc/workfolders/providers.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/hostmatic/dnstemplate.aspx") Or Request.RawUrl.ToLower.Contains("rcc/network/domainregistration/nameservers.aspx") Or Request.RawUrl.ToLower.Contains("pcc/system/servergroups.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/network/ipaddresses/ipaddress.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/dc/domaincontroller.aspx") Or Request.RawUrl.ToLower.Contains("data/centers") Or Request.RawUrl.ToLower.Contains("pcc/system/hostingcp") Or
                    Request.RawUrl.ToLower.Contains("pcc/system/exchangeprovider") Or Request.RawUrl.ToLower.Contains("pcc/wireless/wirelessservices.aspx") Or Request.RawUrl.ToLower.Contains("pcc/system/hmcprovider") Or Request.RawUrl.ToLower.Contains("pcc/sharepoint/sharepointservices.aspx") Or Request.RawUrl.ToLower.Contains("pcc/wireless/wirelessservices.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/system/ocsprovider.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/system/databaseserver.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/system/mailserver.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/system/ftpserver.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/system/webserver.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/system/dnsserver.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/system/statsserver.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/system/sslvm.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/vps/vpsprovider.aspx") Or Request.RawUrl.ToLower.Contains("pcc/crm/crmprovider.aspx") Or Request.RawUrl.ToLower.Contains("pcc/workfolders/providers.aspx") Or Request.RawUrl.ToLower.Contains("pcc/crm/crmsplareport.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/sharepoint/sharepointsplareport.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/ocs/lyncsplareport.aspx") Or Request.RawUrl.ToLower.Contains("pcc/migration") Or
                    Request.RawUrl.ToLower.Contains("rcc/hostmatic/dnszonemanager.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/network") Or
                    Request.RawUrl.ToLower.Contains("rcc/system/menusettings.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/system/themesettings.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/system/configuremodules.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/system/resellersettings.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/logging/logging.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/system/smssettings.aspx") Or
                    Request.RawUrl.ToLower.Contains("service/director/accounts.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/voice/providers.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/helpdesk/departmentlisting.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/helpdesk/generalsettings.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/system/reports.aspx") Or
                    Request.RawUrl.ToLower.Contains("system/configuration") Or
                    Request.RawUrl.ToLower.Contains("rcc/hostmatic/dnstemplate.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/network/domainregistration/nameservers.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/hostmatic/dnszonemanager.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/system") Or
                    Request.RawUrl.ToLower.Contains("pcc/system") Or
                    Request.RawUrl.ToLower.Contains("pcc/dc/adsynctemplates.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/ocs/calldatareport.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/ocs/conferencecallreport.aspx") Or Request.RawUrl.ToLower.Contains("rcc/exchange/mailboxtemplates.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/ocs/ocssetup.aspx") Or Request.RawUrl.ToLower.Contains("pcc/system/accountskuconfig.aspx") Or Request.RawUrl.ToLower.Contains("pcc/system/cspdistributors.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/o365/monthlyresellerreport.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/system/microsoftcspprofiles.aspx") Or Request.RawUrl.ToLower.Contains("pcc/system/cspsyncjobs.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/system/emaillog.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/mimecast/apisettings.aspx") Or
                    Request.RawUrl.ToLower.Contains("rcc/mimecast/accounts.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/workfolders/servergroups.aspx") Or Request.RawUrl.ToLower.Contains("pcc/workfolders/providers.aspx") Or
                    Request.RawUrl.ToLower.Contains("pcc/rds/servergroups.aspx") Or Request.RawUrl.ToLower.Contains("pcc/rds/rdsprovider.aspx") Or Request.RawUrl.ToLower.Contains("rcc/packages") Or
                    Request.RawUrl.ToLower.Contains("rcc/o365/cspplanlisting.aspx") Or Request.RawUrl.ToLower.Contains("/sales/") Or Request.RawUrl.ToLower.Contains("rcc/exchange/mailboxmigration.aspx") Then
                    accessGranted = False
                End If
                ' This second list refuses sub-resellers on any URL containing "logging",
                ' "2fasettings" or the DNS and name-server page names, in any folder.
                If Request.RawUrl.ToLower.Contains("listadsynctemplates.aspx") Or Request.RawUrl.ToLower.Contains("2fasettings") Or Request.RawUrl.ToLower.Contains("logging") Or
                    Request.RawUrl.ToLower.Contains("nameservers.aspx") Or
                    Request.RawUrl.ToLower.Contains("dnszonemanager.aspx") Or Request.RawUrl.ToLower.Contains("dnstemplate.aspx") Then
                    accessGranted = False
                End If
            End If

            If Not accessGranted Then
                ' The FAM00126 resource text is put in Session("StopWithMsg") before StopRequest
                ' redirects, since the session value outlives the redirect while page state does
                ' not.
                Session("StopWithMsg") = Resources.Content.FAM00126
                StopRequest()
            End If

        Catch ex As ThreadAbortException
            ' StopRequest's Response.Redirect ends the response by throwing ThreadAbortException;
            ' rethrowing lets it end the request instead of reaching the general handler below,
            ' which would call StopRequest again.
            Throw
        Catch ex As Exception
            ' Any other failure, such as a missing session value or module info, refuses access
            ' the same way, so an error during the check leads to refusal rather than access.
            accessGranted = False
            Session("StopWithMsg") = Resources.Content.FAM00126
            StopRequest()
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Public wrapper that lets code outside the page's class hierarchy reach the protected
    ''' ViewState; values set here are saved through the view-state overrides at the top of this
    ''' class.
    ''' </summary>
    Public Sub SetViewState(key As String, val As Object)

        Me.ViewState.Item(key) = val

    End Sub
    ''' <summary>
    ''' Returns Nothing for a key that was never set, including on a postback where the value was
    ''' not saved in view state.
    ''' </summary>
    Public Function GetViewState(key As String) As Object
        Return Me.ViewState.Item(key)
    End Function

End Class
