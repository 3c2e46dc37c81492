Namespace RendaVik.MachPanel.DBCore
    ''' <summary>
    ''' Sign-in accounts and the session history; a history row is keyed by the "Login" cookie.
    ''' </summary>
    Public Class CommonEF
        ''' <summary>
        ''' Takes the first matching row or returns Nothing, and the sign-in page reads Nothing as a
        ''' wrong user name; with duplicate user names the row picked is not ordered.
        ''' </summary>
        Public Shared Function GetLoginAccount(ByVal UserName As String) As DataRow
            Dim table As DataTable = DB.GetTable("SELECT * FROM Logins WHERE UserName = @UserName", "@UserName", UserName)
            Return If(table.Rows.Count > 0, table.Rows(0), Nothing)
        End Function

        Public Shared Sub InsertSessionHistory(ByVal EmployeeId As String, ByVal LoginKey As String, ByVal SessionId As String)
            DB.Execute("INSERT INTO SessionHistory (LoginKey, EmployeeId, SessionId, StartTime, LastInteraction) VALUES (@LoginKey, @EmployeeId, @SessionId, @Now, @Now)", "@LoginKey", LoginKey, "@EmployeeId", EmployeeId, "@SessionId", SessionId, "@Now", Date.Now)
        End Sub

        ''' <summary>
        ''' Moves an existing history row to another employee and session id; an unknown key updates
        ''' no row.
        ''' </summary>
        Public Shared Sub UPDATESessionLoginId(ByVal EmployeeId As String, ByVal LoginKey As String, ByVal SessionId As String)
            DB.Execute("UPDATE SessionHistory SET EmployeeId = @EmployeeId, SessionId = @SessionId WHERE LoginKey = @LoginKey", "@EmployeeId", EmployeeId, "@SessionId", SessionId, "@LoginKey", LoginKey)
        End Sub

        ''' <summary>
        ''' The LastInteraction written here is what UpdateSesionEndTimeAftetAutoExpire compares
        ''' against the timeout.
        ''' </summary>
        Public Shared Sub UpdateLastInteractionDateTimeAndActivity(ByVal LoginKey As String, ByVal Url As String)
            DB.Execute("UPDATE SessionHistory SET LastInteraction = @Now, LastPage = @Url WHERE LoginKey = @LoginKey", "@Now", Date.Now, "@Url", Url, "@LoginKey", LoginKey)
        End Sub

        ''' <summary>
        ''' A missing row or a NULL IsKilled both give False.
        ''' </summary>
        Public Shared Function IsSessionKilled(ByVal LoginKey As String) As Boolean
            Dim value As Object = DB.Scalar("SELECT IsKilled FROM SessionHistory WHERE LoginKey = @LoginKey", "@LoginKey", LoginKey)
            Return value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso CBool(value)
        End Function

        ''' <summary>
        ''' The EndTime IS NULL condition keeps the first end time, so later calls for the same key
        ''' change nothing.
        ''' </summary>
        Public Shared Sub UpdateSessionEndTime(ByVal LoginKey As String)
            DB.Execute("UPDATE SessionHistory SET EndTime = @Now WHERE LoginKey = @LoginKey AND EndTime IS NULL", "@Now", Date.Now, "@LoginKey", LoginKey)
        End Sub

        ''' <summary>
        ''' Ends the open sessions idle for longer than the SessionTimeOut setting (minutes; 0 never ends them).
        ''' </summary>
        Public Shared Sub UpdateSesionEndTimeAftetAutoExpire()
            ' Val turns a missing or non-numeric setting into 0, which skips the update. With 20,
            ' a row last touched 25 minutes ago gets EndTime now, and one touched 15 minutes ago
            ' stays open.
            Dim timeout As Integer = Val(SystemSettings.GetSetting("SessionTimeOut"))
            If timeout > 0 Then
                DB.Execute("UPDATE SessionHistory SET EndTime = @Now WHERE EndTime IS NULL AND LastInteraction < @Limit", "@Now", Date.Now, "@Limit", Date.Now.AddMinutes(-timeout))
            End If
        End Sub

        ''' <summary>
        ''' Deletes the history that started more than SessionHistoryDays days ago.
        ''' </summary>
        Public Shared Sub DeleteSesionHistoryAfterMaintainingDays()
            ' A missing or zero setting makes the limit the current time, so every row started
            ' before this call is deleted, open or not.
            Dim days As Integer = Val(SystemSettings.GetSetting("SessionHistoryDays"))
            DB.Execute("DELETE FROM SessionHistory WHERE StartTime < @Limit", "@Limit", Date.Now.AddDays(-days))
        End Sub
    End Class
End Namespace
