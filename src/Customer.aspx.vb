Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports RendaVik.MachPanel.Utility

''' <summary>
''' A customer page for the customer named by the CID query value; any other customer is stopped.
''' </summary>
Public Class CustomerPage
    Inherits ClientCustomPage
    Protected lblCustomer As Label

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Not ValidateCustomer(Request.QueryString("CID")) Then
            Session("StopWithMsg") = Resources.Content.FAM00126
            StopRequest()
        End If
        Dim messageDiv As HtmlGenericControl = Master.FindControl("Div_Message")
        messageDiv.InnerHtml = "IP=" & Helper.GetClientIP() & " "
        messageDiv.Visible = True
        lblCustomer.Text = Request.QueryString("CID")
    End Sub
End Class
