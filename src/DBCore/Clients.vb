Imports System.Data.SqlClient

Namespace RendaVik.MachPanel.DBCore
    Public Class Clients
        ''' <summary>
        ''' An open reader over the customer's row; closing it closes the connection.
        ''' </summary>
        Public Shared Function GetCustomerByCustomerId(ByVal CustomerId As String) As SqlDataReader
            Return DB.Command(DB.Connect(), "SELECT * FROM Customers WHERE CustomerId = @CustomerId", {"@CustomerId", CustomerId}).ExecuteReader(CommandBehavior.CloseConnection)
        End Function

        Public Shared Sub UpdateCustomerPleskInfo(ByVal transaction As SqlTransaction, ByVal CustomerId As String, ByVal PleskInfo As String)
            Const sql As String = "UPDATE Customers SET PleskInfo = @PleskInfo WHERE CustomerId = @CustomerId"
            If transaction Is Nothing Then
                DB.Execute(sql, "@PleskInfo", PleskInfo, "@CustomerId", CustomerId)
            Else
                Dim cmd As SqlCommand = DB.Command(transaction.Connection, sql, {"@PleskInfo", PleskInfo, "@CustomerId", CustomerId})
                cmd.Transaction = transaction
                cmd.ExecuteNonQuery()
            End If
        End Sub

        ''' <summary>
        ''' The customer that owns a reseller company and that customer's own company; Nothing when
        ''' no customer owns it.
        ''' </summary>
        Public Shared Function GetCompanyOwner(ByVal CompanyId As String) As DataRow
            Dim table As DataTable = DB.GetTable("SELECT c.CustomerId, c.CompanyId FROM Companies co INNER JOIN Customers c ON c.CustomerId = co.OwnerCustomerId WHERE co.CompanyId = @CompanyId", "@CompanyId", CompanyId)
            Return If(table.Rows.Count > 0, table.Rows(0), Nothing)
        End Function
    End Class
End Namespace
