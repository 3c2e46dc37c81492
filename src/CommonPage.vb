Imports System.Web.UI
Imports RendaVik.MachPanel.DBCore
Imports RendaVik.MachPanel.Utility
Imports RendaVik.MachPanel.Utility.Constants

''' <summary>
''' Base of every panel page: who is signed in, from the session contract, and a script helper.
''' </summary>
Public Class CommonPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The login type at index 0 of the session's AuditAccount; "" when there is none.
    ''' </summary>
    Private Function SessionLoginType() As String
        Try
            Return Utility.Decrypt(Session("AuditAccount")).Split("|")(0)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public ReadOnly Property IsLoggedInAsCustomer() As Boolean
        Get
            Return SessionLoginType() = LoginType.Customer.ToString
        End Get
    End Property

    Public ReadOnly Property IsLoggedInAsCustomerContact() As Boolean
        Get
            Return SessionLoginType() = LoginType.CustomerContact.ToString
        End Get
    End Property

    Public ReadOnly Property IsLoggedInAsReseller() As Boolean
        Get
            Return SessionLoginType() = LoginType.Reseller.ToString AndAlso Session("CompanyId") <> "1"
        End Get
    End Property

    ''' <summary>
    ''' The session company is a reseller whose owning customer belongs to a company other than "1".
    ''' </summary>
    Public ReadOnly Property IsSubReseller() As Boolean
        Get
            Dim owner As DataRow = Clients.GetCompanyOwner(Session("CompanyId"))
            Return owner IsNot Nothing AndAlso owner("CompanyId").ToString <> "1"
        End Get
    End Property

    Public ReadOnly Property HasReadOnlyRole() As Boolean
        Get
            Return SystemSettings.IsReadOnlyRole(Session("EmployeeId"))
        End Get
    End Property

    ''' <summary>
    ''' The script runs at the end of the form.
    ''' </summary>
    Public Sub RegisterCustomScriptBeforeFormEnd(ByVal script As String, ByVal key As String, ByVal addScriptTags As Boolean)
        ClientScript.RegisterStartupScript(Me.GetType, key, script & ";" & vbCrLf, addScriptTags)
    End Sub
End Class
