Imports System.Web.UI.HtmlControls

''' <summary>
''' The licence page that CustomPage.LicenseExpired opens with E=1: it then tells that the panel's
''' licence has expired.
''' </summary>
Public Class LicensesPage
    Inherits CustomPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Request.QueryString("E") = "1" Then
            Dim messageDiv As HtmlGenericControl = Master.FindControl("Div_Message")
            messageDiv.InnerHtml = Resources.Content.strLicenseExpiredMessage
            messageDiv.Visible = True
        End If
    End Sub
End Class
