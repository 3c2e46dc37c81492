' Page base that records the session's company on first load and, on a postback, signs the user
' out and sends them to login if the session's company has since changed. On first load it also
' stores the company and customer ids that ValidateCustomer later checks against. PreInit swaps
' the master page under the same owner test used in OnLoad.
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class ClientCustomPage : Inherits CustomPage
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        If Not IsPostBack Then
            Me.ViewState("PageCompanyId") = Session("CompanyId")
            If Not Session("OwnerId") Is Nothing Then
                ' Example: OwnerId "7" with EmployeeId "3" stores CompanyId "1" and CustomerId
                ' "7". OwnerId "0" or EmployeeId "-1" takes the session's own ids.
                If Session("OwnerId") <> "0" And Session("EmployeeId") <> "-1" Then
                    Me.ViewState("CompanyId") = "1"
                    Me.ViewState("CustomerId") = Session("OwnerId")
                Else
                    Me.ViewState("CompanyId") = Session("CompanyId")
                    Me.ViewState("CustomerId") = Session("CustomerId")
                End If
            End If
        Else
            If Me.ViewState("PageCompanyId") <> Session("CompanyId") Then
                System.Web.Security.FormsAuthentication.SignOut()
                System.Web.Security.FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If
        End If

        MyBase.OnLoad(e)
    End Sub
    Protected Sub Page_PreInit(ByVal sender As Object, ByVal e As EventArgs) Handles MyClass.PreInit
        If Session("OwnerId") IsNot Nothing Then
            If Session("OwnerId") <> "0" And Session("EmployeeId") <> "-1" Then
                If Me.Master IsNot Nothing Then
                    Me.MasterPageFile = "~/Template/Master.master"
                End If
            End If
        End If
    End Sub

    Protected Overridable Function ValidateCustomer(ByVal CustomerId As String) As Boolean
        Dim valid As Boolean = False
        ' Compares against the id stored on first load, not the current session value.
        If Me.ViewState("CustomerId") = CustomerId Then
            valid = True
        Else
            valid = False
        End If
        Return valid
    End Function
End Class
