' The "services" group's clsBL classes, called as the program calls them, against the SQL Server
' stand-in: each save says it succeeded and the logged command carries the values set.
Public Class ServicesTests
    <Fact>
    Public Sub TrackedReturnAndClientVisitAreSaved()
        Dim m As Long = StandIn.Mark()
        Dim tracking As New CyteRio.clsBlService_ExciseDtl("Books2024")
        tracking.LoggedInCompanyId = 3
        tracking.UserId = "asha"
        ' The apostrophe in the party name checks quoting: the logged literal must show it
        ' doubled, as 'O''Neil Traders'.
        tracking.TrackingParty = "O'Neil Traders"
        tracking.TrackingReturnType = "ST-3"
        tracking.TrackingDate = New Date(2024, 10, 25)
        tracking.TrackingFrmDate = New Date(2024, 4, 1)
        tracking.TrackingTODate = New Date(2024, 9, 30)
        tracking.Tracking_AmtPaid = 1250.5
        ' This only requires fnSave_TrackingReturns to return something other than Nothing; what
        ' it returns is not checked.
        Assert.NotNull(tracking.fnSave_TrackingReturns())
        Dim visit As New CyteRio.ClsBLService_ExciseVisitActivity("Books2024")
        visit.LoggedInCompanyId = 3
        visit.StartDate = New Date(2024, 11, 4)
        visit.Ac_Name = "O'Neil Traders"
        visit.VisitUserId = "ravi"
        ' Both saves fall inside the same mark window, so the log read below holds the tracking
        ' command and the visit command together.
        Assert.True(visit.fnSaveImport_ClientVisitSchedule())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Execute Usp_Save_TrackingReturns", sql)
        Assert.Contains("@UserId='asha', @CompanyId=3", sql)
        ' Dates are logged as 'yyyy-MM-dd HH:mm:ss.fff' literals with a midnight time, so 25 Oct
        ' 2024 becomes '2024-10-25 00:00:00.000'. Each Contains also fixes the order of the
        ' parameters inside its fragment.
        Assert.Contains("@TrackingDate='2024-10-25 00:00:00.000', @Party='O''Neil Traders'", sql)
        Assert.Contains("@ReturnType='ST-3'", sql)
        ' The amount 1250.5 appears unquoted and with a point as the decimal sign.
        Assert.Contains("@FromDate='2024-04-01 00:00:00.000', @ToDate='2024-09-30 00:00:00.000', @AmtPaid=1250.5", sql)
        Assert.Contains("Execute Usp_SaveImport_ClientVisitSchedule", sql)
        ' The visit's StartDate is logged as @VisitDate and its Ac_Name as @AcName, with the same
        ' apostrophe doubling as the tracking party.
        Assert.Contains("@VisitDate='2024-11-04 00:00:00.000', @VisitUserId='ravi', @AcName='O''Neil Traders'", sql)
    End Sub

    <Fact>
    Public Sub ReportSetIsSavedWithItsReports()
        Dim m As Long = StandIn.Mark()
        Dim reportSet As New CyteRio.clsBLReportSet
        reportSet.DBName = "Books2024"
        reportSet.Id = 12
        reportSet.Name = "Quarter's close"
        reportSet.User = "asha"
        Dim mapping As New DataTable
        mapping.Columns.Add("Id", GetType(Integer))
        ' Each mapping row holds one report id. Rows 4 and 9 should give two mapping lines, each
        ' pairing set Id 12 with that row's id as @HdrId.
        mapping.Rows.Add(4)
        mapping.Rows.Add(9)
        reportSet.Mapping = mapping
        ' Called with True, the save is expected to log an update of set 12, a delete of its
        ' mappings, and one mapping line per row.
        Assert.True(reportSet.fnSaveReportSet(True))
        Dim sql As String = StandIn.LoggedSince(m)
        ' A logged command line is the statement text, a tab, then its bound values, so this one
        ' check covers both the call and its arguments.
        Assert.Contains("Execute Usp_UpdateReportSet @Id, @Name, @UserId" & vbTab & "@Id=12, @Name='Quarter''s close', @UserId='asha'", sql)
        Assert.Contains("Execute Usp_DeleteReportSet_Mapping @Id" & vbTab & "@Id=12", sql)
        ' Only the value pairs are checked here, not which procedure writes the mapping rows or in
        ' what order.
        Assert.Contains("@Id=12, @HdrId=4", sql)
        Assert.Contains("@Id=12, @HdrId=9", sql)
    End Sub

    <Fact>
    Public Sub DeletedEntriesAreListedForTheDatesAndCriteria()
        Dim m As Long = StandIn.Mark()
        Dim deleted As New CyteRio.clsBLDeletedEntries
        deleted.DBName = "Books2024"
        deleted.StartDate = New Date(2024, 4, 1)
        deleted.EndDate = New Date(2025, 3, 31)
        deleted.TStartDate = New Date(2024, 6, 1)
        deleted.TEndDate = New Date(2024, 6, 30)
        ' The criteria text travels as a quoted parameter value, so its own quotes come out
        ' doubled: 'User = ''asha'''.
        deleted.Criteria = "User = 'asha'"
        deleted.fnGetAllDeletedEntries()
        Dim sql As String = StandIn.LoggedSince(m)
        ' A log line starts with the database name and the kind of command, each followed by a
        ' tab. Parameterised commands are logged as SQL.
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_GetAllDeletedEntries", sql)
        ' All four dates are carried separately: the StartDate/EndDate pair and the
        ' TStartDate/TEndDate pair.
        Assert.Contains("@StartDate='2024-04-01 00:00:00.000', @EndDate='2025-03-31 00:00:00.000', @TStartDate='2024-06-01 00:00:00.000', @TEndDate='2024-06-30 00:00:00.000', @Criteria='User = ''asha'''", sql)
    End Sub

    <Fact>
    Public Sub DatabaseFilesAreAttachedOnMaster()
        Dim m As Long = StandIn.Mark()
        Dim install As New CyteRio.clsBLInstall
        ' DataPath ends with a backslash and logPath does not. The expected paths show that both
        ' get exactly one separator before the file name: 'D:\SQLData\Books2025.mdf' and
        ' 'E:\SQLLogs\Books2025_log.ldf'.
        install.DBName = "Books2025"
        install.DataPath = "D:\SQLData\"
        install.logPath = "E:\SQLLogs"
        install.prcAttchDatabase()
        Dim sql As String = StandIn.LoggedSince(m)
        ' The attach runs against master, and the CREATE DATABASE text is built on the server,
        ' with QUOTENAME around the name passed in as @DbName.
        Assert.Contains("master" & vbTab & "SQL" & vbTab & "DECLARE @Sql nvarchar(max) = N'CREATE DATABASE ' + QUOTENAME(@DbName)", sql)
        Assert.Contains("@DbName='Books2025', @Mdf='D:\SQLData\Books2025.mdf', @Ldf='E:\SQLLogs\Books2025_log.ldf'", sql)
    End Sub

    <Fact>
    Public Sub InstallStopsWhenTheServerNamesNoDataFolder()
        Dim install As New CyteRio.clsBLInstall
        ' Assert.Throws requires the exception's type to be exactly Exception, not a subclass. The
        ' message only has to start with the fixed text.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() install.PrcGetDataPathForInstall())
        Assert.StartsWith("Unable to determine the SQL Server data folder", ex.Message)
    End Sub

    <Fact>
    Public Sub SerialIsStoredInTheMasterDatabase()
        Dim m As Long = StandIn.Mark()
        ' The object is built for Books2024, yet the save is expected to be logged against
        ' MasterDb through the sbMaster schema.
        Dim serial As New CyteRio.clsBLSerial("Books2024")
        serial.Serial = "SER-0001"
        serial.Key = "KEY-9"
        serial.fnSaveSerial()
        Dim sql As String = StandIn.LoggedSince(m)
        ' The check stops at the opening quote of @Dsc, so any description value passes.
        Assert.Contains("MasterDb" & vbTab & "SQL" & vbTab & "Execute sbMaster.usp_SaveSerial @Serial, @Key, @Dsc" & vbTab & "@Serial='SER-0001', @Key='KEY-9', @Dsc='", sql)
        ' A serial list the server did not give is no list at all, never an empty one that
        ' fnValidatekeys would take as "no serials to check".
        Assert.Null(serial.FnGetAllSerial())
    End Sub

    <Fact>
    Public Sub UpdateWritesTheCompanyDataVersion()
        Dim m As Long = StandIn.Mark()
        Dim update As New CyteRio.clsBLUpdate("Books2024")
        ' The version is written with @IsExe=0, which the update tests use for the database
        ' version as opposed to the program version.
        Assert.True(update.fnSetDataBaseVersion("5.2.1"))
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "exec Usp_updateVersion @IsExe, @Value" & vbTab & "@IsExe=0, @Value='5.2.1'", sql)
    End Sub

    <Fact>
    Public Sub SignatureAndEmailListsAreAskedForTheUserAndAccount()
        Dim m As Long = StandIn.Mark()
        Dim sms As New CyteRio.clsblSmsEmail
        sms.DBName = "Books2024"
        sms.UserID = "asha"
        sms.fnGetSignatureDetails()
        Dim mail As New CyteRio.clsBLAutoMail
        mail.DBName = "Books2024"
        mail.Ac_Name = "O'Neil Traders"
        ' Neither read's result is checked; only the logged parameters matter, including the
        ' doubled apostrophe in the account name.
        mail.fnGetEmailId()
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Execute Usp_GetSignatureText @UserId" & vbTab & "@UserId='asha'", sql)
        Assert.Contains("Execute Usp_GetEmailId @AcName" & vbTab & "@AcName='O''Neil Traders'", sql)
    End Sub

    <Fact>
    Public Sub TickerScriptsAreReplaced()
        Dim m As Long = StandIn.Mark()
        Dim ticker As New CyteRio.clsBLTicker("Books2024")
        ' Rows are added by position, so the values follow the column order of the table
        ' FnGetModelDt returns: name first, then script id.
        Dim scripts As DataTable = ticker.FnGetModelDt()
        scripts.Rows.Add("Tata Steel", "500470")
        ' The save is expected to log a delete of the stored scripts and then one save per table
        ' row.
        ticker.prcSaveTickerScript(scripts)
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Execute Usp_DeleteTickerScript", sql)
        Assert.Contains("Execute Usp_SaveTickerScript @Name, @ScriptId" & vbTab & "@Name='Tata Steel', @ScriptId='500470'", sql)
    End Sub

    <Fact>
    Public Sub BackupDatabaseIsDetachedNotMaster()
        ' Any database's query containing sys.dm_exec_sessions is answered with a single Kill
        ' column and no rows.
        Dim m As Long = StandIn.Mark("== * sys.dm_exec_sessions" & vbLf & "Kill")
        Dim attach As New CyteRio.clsBLAttachDb With {.DBName = "Books2024", .BackupDBName = "Books2024_Bak"}
        ' The detach must name BackupDBName, not DBName, and must never reach master.
        Assert.True(attach.fnDetachSbyMaster())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("EXEC sp_detach_db @dbname = N'Books2024_Bak'", sql)
        Assert.DoesNotContain("@dbname = N'master'", sql)
    End Sub

    <Fact>
    Public Sub SmsToSeveralNumbersIsQueuedForEach()
        ' The queue procedure on Books2024 is answered with one row whose int column Id is 1.
        Dim m As Long = StandIn.Mark("== Books2024 usp_addTomessageQueue" & vbLf & "Id:int" & vbLf & "1")
        ' MsgTo holds two numbers separated by a comma and a space. The first has a leading zero
        ' and an inner space.
        Dim sms As New CyteRio.clsblSmsEmail With {.DBName = "Books2024", .UserID = "asha", .Msg = "Bill due", .MsgTo = "098765 43210, 91234 56789", .Subject = ""}
        sms.fnAddSMSToQue()
        Dim sql As String = StandIn.LoggedSince(m)
        ' Each number gets its own queue call with spaces removed and a leading zero dropped:
        ' "098765 43210" becomes '9876543210', and "91234 56789" becomes '9123456789'.
        Assert.Contains("Execute usp_addTomessageQueue 'Bill due', '9876543210', ", sql)
        Assert.Contains("Execute usp_addTomessageQueue 'Bill due', '9123456789', ", sql)
    End Sub
End Class
