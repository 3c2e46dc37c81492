Namespace RendaVik.MachPanel.DBCore
    Public Class LoadBalancer
        Public Shared Function GetAllServerRole() As DataTable
            Return DB.GetTable("SELECT * FROM ServerRoles")
        End Function

        ''' <summary>
        ''' Stores the data under its type and key, replacing what was stored there before.
        ''' </summary>
        Public Shared Sub InsertTempData(ByVal DataType As Integer, ByVal DataKey As String, ByVal Data As String)
            DB.Execute("DELETE FROM TempData WHERE DataType = @DataType AND DataKey = @DataKey", "@DataType", DataType, "@DataKey", DataKey)
            DB.Execute("INSERT INTO TempData (DataType, DataKey, Data, CreatedOn) VALUES (@DataType, @DataKey, @Data, @CreatedOn)", "@DataType", DataType, "@DataKey", DataKey, "@Data", Data, "@CreatedOn", Date.Now)
        End Sub
    End Class
End Namespace
