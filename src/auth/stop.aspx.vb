Imports System.Web.UI.WebControls

''' <summary>
''' Shows the message set in Session("StopWithMsg") before CustomPage.StopRequest.
''' </summary>
Public Class StopPage
    Inherits System.Web.UI.Page
    Protected lblMessage As Label

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        lblMessage.Text = Session("StopWithMsg")
    End Sub
End Class
