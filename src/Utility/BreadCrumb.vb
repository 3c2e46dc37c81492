Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace RendaVik.MachPanel.Utility
    Public Class BreadCrumb
        ''' <summary>
        ''' Does nothing when the master page has no lblPageTitle.
        ''' </summary>
        Public Shared Sub SetPagetitle(ByVal master As MasterPage, ByVal title As String, ByVal visible As Boolean)
            Dim lblPageTitle As Label = master.FindControl("lblPageTitle")
            If lblPageTitle IsNot Nothing Then
                lblPageTitle.Text = title
                lblPageTitle.Visible = visible
            End If
        End Sub

        ''' <summary>
        ''' A url of "#" hides the link, and any other url shows it; nothing happens without
        ''' hlGoBack.
        ''' </summary>
        Public Shared Sub SetGoBackButtonURL(ByVal master As MasterPage, ByVal url As String)
            Dim hlGoBack As HyperLink = master.FindControl("hlGoBack")
            If hlGoBack IsNot Nothing Then
                hlGoBack.NavigateUrl = url
                hlGoBack.Visible = url <> "#"
            End If
        End Sub
    End Class
End Namespace
