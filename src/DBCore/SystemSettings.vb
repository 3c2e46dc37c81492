Namespace RendaVik.MachPanel.DBCore
    ''' <summary>
    ''' Settings and role checks are read from the database on every call, with nothing cached.
    ''' </summary>
    Public Class SystemSettings
        ''' <summary>
        ''' The functions the staff member's role allows, as ",1,2,3,".
        ''' </summary>
        Public Shared Function AccessAllowedList(ByVal EmployeeId As String) As String
            ' With role functions 3, 1 and 2 the result is ",1,2,3,". With none it is ",,". The
            ' outer commas mean that ",2," cannot match inside ",12,".
            Dim ids As New List(Of String)
            For Each row As DataRow In DB.GetTable("SELECT rf.FunctionId FROM Employees e INNER JOIN RoleFunctions rf ON rf.RoleId = e.RoleId WHERE e.EmployeeId = @EmployeeId ORDER BY rf.FunctionId", "@EmployeeId", EmployeeId).Rows
                ids.Add(row("FunctionId"))
            Next
            Return "," & String.Join(",", ids) & ","
        End Function

        Public Shared Function IsReadOnlyRole(ByVal EmployeeId As String) As Boolean
            ' An unknown employee, a role without a row, or a NULL IsReadOnly each give False.
            Dim value As Object = DB.Scalar("SELECT r.IsReadOnly FROM Employees e INNER JOIN Roles r ON r.RoleId = e.RoleId WHERE e.EmployeeId = @EmployeeId", "@EmployeeId", EmployeeId)
            Return value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso CBool(value)
        End Function

        Public Shared Function GetSetting(ByVal Name As String) As String
            Dim value As Object = DB.Scalar("SELECT Value FROM Settings WHERE Name = @Name", "@Name", Name)
            ' A missing or NULL setting becomes "", which Val in CommonEF reads as 0.
            Return If(value Is Nothing OrElse IsDBNull(value), "", CStr(value))
        End Function
    End Class
End Namespace
