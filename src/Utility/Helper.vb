Imports System.Web
Imports RendaVik.MachPanel.BusinessObjects
Imports RendaVik.MachPanel.DBCore

Namespace RendaVik.MachPanel.Utility
    Public Class Helper
        ''' <summary>
        ''' This is the address of the connection's remote end.
        ''' </summary>
        Public Shared Function GetClientIP() As String
            Return HttpContext.Current.Request.UserHostAddress
        End Function

        ''' <summary>
        ''' Each module name listed for the company sets its Is(Name)Enabled flag.
        ''' </summary>
        Public Shared Function GetModuleInfo(ByVal CompanyId As String) As ModuleInfo
            Dim info As New ModuleInfo
            ' CInt throws when CompanyId is not numeric.
            For Each row As DataRow In DB.GetTable("SELECT ModuleName FROM CompanyModules WHERE CompanyId = @CompanyId", "@CompanyId", CInt(CompanyId)).Rows
                ' A row "Exchange" sets IsExchangeEnabled to True. A module name with no matching
                ' property makes CallByName throw.
                CallByName(info, "Is" & row("ModuleName") & "Enabled", CallType.Let, True)
            Next
            Return info
        End Function

        Public Shared Sub UpdateLocaleDateInfoInCookie()
            ' For an en-US culture the value is "M/d/yyyy". With no expiry set, the cookie ends
            ' with the browser session.
            Dim cookie As New HttpCookie("LocaleDateInfo", Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern)
            HttpContext.Current.Response.Cookies.Set(cookie)
        End Sub
    End Class
End Namespace
