Imports RendaVik.MachPanel.DBCore
Imports RendaVik.MachPanel.Utility.Constants

''' <summary>
''' Each test calls the data-layer methods, then reads the tables directly through Sql to check what
''' they wrote.
''' </summary>
Public Class DataTests
    <Fact>
    Public Sub AccessListHoldsTheRoleFunctionsBetweenCommas()
        ' The allowed function numbers come back wrapped in commas, so a lookup of ",n," as on the
        ' Billing check below cannot match inside a longer number such as 12 or 128.
        Dim admin As String = SystemSettings.AccessAllowedList("1")
        Assert.StartsWith(",1,2,3,", admin)
        Assert.EndsWith(",128,", admin)
        Assert.DoesNotContain("," & CInt(ModuleFunctions_Enum.Billing) & ",", SystemSettings.AccessAllowedList("2"))
        ' A role with no functions still yields the two commas, so containment checks on it fail
        ' instead of raising an error.
        Assert.Equal(",,", SystemSettings.AccessAllowedList("999"))
    End Sub

    <Fact>
    Public Sub IdleSessionsEndAndOldHistoryGoes()
        Dim idle As String = Guid.NewGuid().ToString("N"), active As String = Guid.NewGuid().ToString("N")
        CommonEF.InsertSessionHistory("1", idle, "s1")
        CommonEF.InsertSessionHistory("1", active, "s2")
        ' Back-dating both timestamps by 100 days puts the idle row past the auto-expire limit and
        ' past the kept days, while the active row stays fresh.
        Sql("UPDATE SessionHistory SET LastInteraction = @Then, StartTime = @Then WHERE LoginKey = @Key", "@Then", Date.Now.AddDays(-100), "@Key", idle)
        CommonEF.UpdateSesionEndTimeAftetAutoExpire()
        Dim ended As DataTable = Sql("SELECT LoginKey FROM SessionHistory WHERE EndTime IS NOT NULL AND LoginKey IN (@Idle, @Active)", "@Idle", idle, "@Active", active)
        ' Only the back-dated session gets an EndTime; the one just inserted stays open.
        Assert.Equal({idle}, ended.Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        ' The cleanup removes the old row even though it was only just ended, so deletion goes by
        ' age and not by whether the session is open.
        CommonEF.DeleteSesionHistoryAfterMaintainingDays()
        Dim kept As DataTable = Sql("SELECT LoginKey FROM SessionHistory WHERE LoginKey IN (@Idle, @Active)", "@Idle", idle, "@Active", active)
        Assert.Equal({active}, kept.Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub TempDataReplacesTheRowOfTheSameTypeAndKey()
        LoadBalancer.InsertTempData(TempDataType.Sessiondata, "replace-me", "first")
        LoadBalancer.InsertTempData(TempDataType.Sessiondata, "replace-me", "second")
        ' Type 2 with the same key becomes a separate row, so replacement is keyed on the pair of
        ' type and key.
        LoadBalancer.InsertTempData(2, "replace-me", "other type")
        Dim rows As DataTable = Sql("SELECT DataType, Data FROM TempData WHERE DataKey = @Key ORDER BY DataType", "@Key", "replace-me")
        ' Sessiondata is stored as type 1, as the TempData session test in SiteTests reads it, so
        ' ordering by DataType puts its one remaining row, holding the second value, before the
        ' type 2 row.
        Assert.Equal({"second", "other type"}, rows.Rows.Cast(Of DataRow).Select(Function(r) r("Data")))
    End Sub
End Class
