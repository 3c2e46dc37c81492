Imports System.Configuration
Imports System.Data.SqlClient

Namespace RendaVik.MachPanel.DBCore
    ''' <summary>
    ''' Runs parameterised statements against the "Panel" connection string; parameters come as
    ''' name, value pairs.
    ''' </summary>
    Friend Class DB
        ''' <summary>
        ''' The connection is returned open, and the caller owns it: GetTable, Execute and Scalar
        ''' dispose it, and GetCustomerByCustomerId hands it to its reader.
        ''' </summary>
        Friend Shared Function Connect() As SqlConnection
            Dim connection As New SqlConnection(ConfigurationManager.ConnectionStrings("Panel").ConnectionString)
            connection.Open()
            Return connection
        End Function

        ''' <summary>
        ''' Parameters are read in name, value pairs, so an odd-length array fails on the last pair.
        ''' A Nothing value is sent as DBNull, and an empty array adds none.
        ''' </summary>
        Friend Shared Function Command(ByVal connection As SqlConnection, ByVal sql As String, ByVal parameters As Object()) As SqlCommand
            Dim cmd As New SqlCommand(sql, connection)
            For i As Integer = 0 To parameters.Length - 1 Step 2
                cmd.Parameters.AddWithValue(parameters(i), If(parameters(i + 1), DBNull.Value))
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' The reader and the connection are disposed before returning, so the table holds all rows
        ''' and no open connection.
        ''' </summary>
        Friend Shared Function GetTable(ByVal sql As String, ByVal ParamArray parameters As Object()) As DataTable
            Dim table As New DataTable
            Using connection As SqlConnection = Connect(), reader As SqlDataReader = Command(connection, sql, parameters).ExecuteReader()
                table.Load(reader)
            End Using
            Return table
        End Function

        ''' <summary>
        ''' Returns the number of rows affected.
        ''' </summary>
        Friend Shared Function Execute(ByVal sql As String, ByVal ParamArray parameters As Object()) As Integer
            Using connection As SqlConnection = Connect()
                Return Command(connection, sql, parameters).ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Returns Nothing when no row comes back and DBNull when the value is NULL, so callers
        ''' test for both.
        ''' </summary>
        Friend Shared Function Scalar(ByVal sql As String, ByVal ParamArray parameters As Object()) As Object
            Using connection As SqlConnection = Connect()
                Return Command(connection, sql, parameters).ExecuteScalar()
            End Using
        End Function
    End Class
End Namespace
