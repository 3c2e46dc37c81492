' Event data holding a table of resources that failed a quota check.
Imports Microsoft.VisualBasic
Imports System.Data

Public Class QuotaCheckEventArgs
    Inherits EventArgs
    Public FailedResources As DataTable

End Class
