' SOAP header that carries the caller's credentials plus identity values that only server code can
' fill. UserName, UserPassword and ImpersonateAsResellerId are read/write. The token, company id
' and employee id ignore property assignment, so they keep their defaults until
' SetAuthenticationToken, SetCompanyInfo or SetEmployeeInfo is called.
Imports Microsoft.VisualBasic
Imports System.Web.Services.Protocols

<Serializable()> _
Public Class MPAuthenticationHeader
    Inherits SoapHeader

    Private m_UserName As String
    Private m_UserPassword As String
    Private m_AuthenticationToken As String = String.Empty
    Private m_CompanyId As Integer = 0
    Private m_EmployeeId As Integer = 0
    Private m_CompanyName As String = String.Empty
    Private m_EmployeeName As String = String.Empty
    Private m_ImpersonateAsResellerId As Integer = 0

    Public Property UserName() As String
        Get
            Return m_UserName
        End Get
        Set(ByVal Value As String)
            m_UserName = Value
        End Set
    End Property

    Public Property UserPassword() As String
        Get
            Return m_UserPassword
        End Get
        Set(ByVal Value As String)
            m_UserPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value, so any token assigned through the property, including one
    ''' sent in the header, is dropped; only SetAuthenticationToken changes it.
    ''' </summary>
    Public Property AuthenticationToken() As String
        Get
            Return m_AuthenticationToken
        End Get
        Set(ByVal Value As String)
            'Do Nothing
        End Set
    End Property

    ''' <summary>
    ''' Reads 0 until SetCompanyInfo runs; assignments through the property are dropped.
    ''' </summary>
    Public Property CompanyId() As Integer
        Get
            Return m_CompanyId
        End Get
        Set(ByVal Value As Integer)
            'Do Nothing
        End Set
    End Property

    ''' <summary>
    ''' Reads 0 until SetEmployeeInfo runs; assignments through the property are dropped.
    ''' </summary>
    Public Property EmployeeId() As Integer
        Get
            Return m_EmployeeId
        End Get
        Set(ByVal Value As Integer)
            'Do Nothing
        End Set
    End Property

    Public Property ImpersonateAsResellerId() As Integer
        Get
            Return m_ImpersonateAsResellerId
        End Get
        Set(ByVal Value As Integer)
            m_ImpersonateAsResellerId = Value
        End Set
    End Property

    ''' <summary>
    ''' Credentials start as empty strings rather than Nothing, so a header built here reads empty
    ''' values until they are set.
    ''' </summary>
    Sub New()
        Me.m_UserName = String.Empty
        Me.m_UserPassword = String.Empty
    End Sub

    Public Sub SetCompanyInfo(ByVal CompanyId As Integer)
        Me.m_CompanyId = CompanyId
    End Sub

    Public Sub SetEmployeeInfo(ByVal EmployeeId As Integer, ByVal EmployeeName As String)
        Me.m_EmployeeId = EmployeeId
        Me.m_EmployeeName = EmployeeName
    End Sub

    Public Sub SetAuthenticationToken(ByVal token As String)
        Me.m_AuthenticationToken = token
    End Sub

End Class
