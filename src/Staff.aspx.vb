Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports RendaVik.MachPanel.Utility

''' <summary>
''' A staff page: shows the client's address in the message area and counts its action postbacks in
''' the view state.
''' </summary>
Public Class StaffPage
    Inherits CustomPage
    Protected lblActions As Label

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim messageDiv As HtmlGenericControl = Master.FindControl("Div_Message")
        messageDiv.InnerHtml = "IP=" & Helper.GetClientIP() & " "
        messageDiv.Visible = True
        lblActions.Text = CInt(ViewState("Actions"))
    End Sub

    Protected Sub btnAction_Click(ByVal sender As Object, ByVal e As EventArgs)
        ViewState("Actions") = CInt(ViewState("Actions")) + 1
        lblActions.Text = ViewState("Actions")
    End Sub
End Class
