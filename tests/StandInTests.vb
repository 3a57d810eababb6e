Public Class StandInTests
    <Fact>
    Public Sub MasterSaveReachesTheServerWithItsValues()
        Dim m As Long = StandIn.Mark()
        Dim master As New CyteRio.clsBLProjectManagementMaster
        master.DBName = "Books2024"
        master.MasterType = "Project"
        master.MasterName = "O'Hare Road"
        Assert.True(master.fnSaveProjectManagementMaster())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Books2024" & vbTab & "BATCH" & vbTab & "Execute USP_SaveProjectManagementMaster 'O''Hare Road','Project'", sql)
    End Sub
End Class
