' Exception for failed authentication whose Data always carries error code 1 and a fixed message
' text.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient

Public Class AuthenticationException
    Inherits Exception
    Sub New()
        Me.Data.Add("Error Code", 1)
        Me.Data.Add("Error Message", "Authentication Failed")
    End Sub
    Sub New(ByVal Message As String)
        ' Only Message differs from the parameterless form.
        MyBase.New(Message)
        Me.Data.Add("Error Code", 1)
        Me.Data.Add("Error Message", "Authentication Failed")
    End Sub
End Class
