' Master screens through their clsBL classes: item, consignee, student and the account import.
Public Class MastersTests
    <Fact>
    Public Sub NewItemIsSavedWithItsFields()
        Dim m As Long = StandIn.Mark()
        ' The item save sends a long list of named parameters. The assertions check only fragments
        ' for the values set here, so unset parameters don't enter the test.
        Dim item As New CyteRio.clsBLItem With {.DBName = "Books2024", .ItemType = "P", .ItemName = "Bolt 8mm", .Unit = "Nos", .MRP = 12.5, .UserId = 7}
        Assert.True(item.fnAddNewItem())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_InsertItem_Master @Id, @Type, @Name,", sql)
        Assert.Contains("@Type='P', @Name='Bolt 8mm',", sql)
        Assert.Contains("@Unit='Nos',", sql)
        Assert.Contains("@MRP=12.5,", sql)
        ' UserId is set as the number 7 but is logged as the quoted string '7', while MRP 12.5
        ' goes bare.
        Assert.Contains("@UserID='7',", sql)
    End Sub

    <Fact>
    Public Sub NewConsigneeIsSavedWithItsAddress()
        Dim m As Long = StandIn.Mark()
        ' The apostrophe in the consignee name must arrive doubled inside the literal, as the
        ' @ConsigneeName assertion shows. Distance is sent as a bare number.
        Dim consignee As New CyteRio.clsBLConsigneeMaster With {.DBName = "Books2024", .ConsigneeName = "D'Souza Traders",
            .ConsigneeCity = "Pune", .ConsigneeState = "Maharashtra", .ConsigneeStateCode = "27", .Distance = 150}
        Assert.True(consignee.fnAddNewConsignee())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute USP_SaveConsigneeMaster @ConsigneeName,", sql)
        Assert.Contains("@ConsigneeName='D''Souza Traders',", sql)
        Assert.Contains("@City='Pune',", sql)
        Assert.Contains("@State='Maharashtra', @StateCode='27',", sql)
        Assert.Contains("@Distance=150,", sql)
    End Sub

    <Fact>
    Public Sub ConsigneeStateIsValidOnlyWhenTheServerListsIt()
        ' The scripted reply answers the state check for code 27 with one row, and the check is
        ' true when rows come back.
        Dim m As Long = StandIn.Mark("== Books2024 Usp_ValidateState '27','Maharashtra'" & vbLf & "StateCode" & vbTab & "State" & vbLf & "27" & vbTab & "Maharashtra")
        Dim consignee As New CyteRio.clsBLConsigneeMaster With {.DBName = "Books2024", .ConsigneeState = "Maharashtra", .ConsigneeStateCode = "27"}
        Assert.True(consignee.fnValidateState())
        ' With code 99, the command no longer matches the scripted prefix, so no rows come back
        ' and validation fails. The command goes as a BATCH line with code first, then state, both
        ' quoted.
        consignee.ConsigneeStateCode = "99"
        Assert.False(consignee.fnValidateState())
        Assert.Contains("Books2024" & vbTab & "BATCH" & vbTab & "Execute Usp_ValidateState '99','Maharashtra'", StandIn.LoggedSince(m))
    End Sub

    <Fact>
    Public Sub StudentIsRegisteredForTheCompany()
        Dim m As Long = StandIn.Mark()
        ' BirtDate is the property as spelled, and it is sent as @BirthDate. ConfirmDate is left
        ' unset and goes as NULL.
        Dim student As New CyteRio.clsBLAccountDetails With {.DBName = "Books2024", .Ac_Name = "Asha Rao", .LoggedInCompanyId = 3,
            .FirstName = "Asha", .BirtDate = New Date(2012, 5, 14)}
        Assert.True(student.fnSaveStudentdtls())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_SaveStudent_Details @Ac_Name, @CompanyId, @FirstName,", sql)
        Assert.Contains("@Ac_Name='Asha Rao', @CompanyId=3, @FirstName='Asha',", sql)
        Assert.Contains("@ConfirmDate=NULL, @BirthDate='2012-05-14 00:00:00.000',", sql)
    End Sub

    <Fact>
    Public Sub ImportedAccountGoesToTheMaster()
        Dim m As Long = StandIn.Mark()
        ' This class takes its database name through the constructor rather than a DBName
        ' property. Every other value maps to one named parameter in the asserted order.
        Dim import As New CyteRio.clsBLImportAccountMaster("Books2024") With {.TableName = "TmpImport_7", .AccountName = "Kiran Stores",
            .ColValMaster = "Ac_Name,Group", .UserId = "7", .LoggedInCompanyId = 3}
        Assert.True(import.fnSaveImport_AccountMaster())
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_SaveImport_AccountMaster @TableName, @Ac_Name, @ColValMaster, @CompanyId, @UserID" & vbTab &
                        "@TableName='TmpImport_7', @Ac_Name='Kiran Stores', @ColValMaster='Ac_Name,Group', @CompanyId=3, @UserID='7'", StandIn.LoggedSince(m))
    End Sub

    <Fact>
    Public Sub OpeningBillKeepsItsDateUnderAMonthFirstCulture()
        ' The balances table stays empty; only the bill-breakup table holds a row to insert.
        Dim balances As New DataTable
        balances.Columns.Add("AC_NAME") : balances.Columns.Add("DR", GetType(Double)) : balances.Columns.Add("CR", GetType(Double))
        Dim bills As New DataTable
        For Each c In {"op_TransNo", "Ac_name", "Op_BillNo", "Op_DRCR", "OrgDrCr", "OrgTransNo"}
            bills.Columns.Add(c)
        Next
        bills.Columns.Add("Op_transDate", GetType(Date)) : bills.Columns.Add("OP_Billdate", GetType(Date))
        For Each c In {"Op_billAmt", "Op_OsAmt", "Net", "Serv_Tax", "Cess", "KKCess", "OrgAmt"}
            bills.Columns.Add(c, GetType(Double))
        Next
        ' One bill row, with bill and outstanding amounts of 500 and the remaining amounts zero.
        bills.Rows.Add("OP/1", "Kiran Stores", "B-17", "D", "", "", #4/1/2024#, #3/7/2024#, 500, 500, 0, 0, 0, 0, 0)
        ' TestCulture.Under runs the block under en-US, which writes dates month first. A date
        ' built from culture text would then disagree with the culture-independent yyyyMMdd number
        ' expected below.
        TestCulture.Under("en-US", Sub()
            Dim m As Long = StandIn.Mark()
            Dim op As New clsBLOpBalAccountOrItem With {.DBName = "Books2024", .LoginCompanyId = 3, .LoginYearID = 8, .UserId = "7", .OpBal = balances, .BrDtl = bills}
            Assert.True(op.fnInsertOutstandingBreakups())
            ' The bill of 7 March 2024 goes as 20240307 whatever order the culture writes a date in.
            Assert.Contains("@BillNo='B-17', @BillDate=20240307,", StandIn.LoggedSince(m))
        End Sub)
    End Sub

    <Fact>
    Public Sub DuplicateShortNameCheckSendsTheShortAndThePersonName()
        ' The reply has a ShortName header and no rows, so no duplicate is found and the check
        ' returns False.
        Dim m As Long = StandIn.Mark("== Books2024 Usp_DuplicateShortName" & vbLf & "ShortName")
        Dim company As New CyteRio.clsBLCompany With {.DBName = "Books2024", .ShortName = "RK", .PersonName = "Ravi Kumar"}
        Assert.False(company.fnDuplicateShortName())
        Assert.Contains("Execute Usp_DuplicateShortName @ShortName, @PersonName" & vbTab & "@ShortName='RK', @PersonName='Ravi Kumar'", StandIn.LoggedSince(m))
    End Sub

    <Fact>
    Public Sub ImportedAccountAndGroupWithoutRemarksAreSaved()
        ' The import command is answered with a Column1 header and no rows. The test expects
        ' fnImportAccountMaster to return an empty message for that.
        Dim m As Long = StandIn.Mark("== Books2024 Execute Usp_ImportAccount_Master" & vbLf & "Column1")
        Dim accounts As New DataTable
        For Each c As String In {"Select", "IsCap", "SysDefined", "SummaryLedger", "Hidden", "Posting"}
            accounts.Columns.Add(c, GetType(Boolean))
        Next
        For Each c As String In {"Account Name", "InterestRate", "InterestDays", "DepRate", "Type", "Remarks", "Group", "OpBal", "Lock"}
            accounts.Columns.Add(c)
        Next
        ' Remarks is DBNull here, yet the assertion further down expects it to arrive as the empty
        ' literal ''.
        accounts.Rows.Add(True, False, False, False, False, True, "Kiran Stores", "0", "0", "0", "Party", DBNull.Value, "Sundry Debtors", "0", "0")
        Dim groups As New DataTable
        For Each c As String In {"Name", "Belongs", "Remarks", "DisplayOrder", "Parent"}
            groups.Columns.Add(c)
        Next
        For Each c As String In {"Schedule", "Ask", "Snap", "Lock"}
            groups.Columns.Add(c, GetType(Boolean))
        Next
        ' The group row also has a DBNull Remarks, and the assertion on the group's save line
        ' expects it as '' too.
        groups.Rows.Add("Local Debtors", "Assets", DBNull.Value, "1", "Sundry Debtors", False, False, False, False)
        Dim import As New CyteRio.clsBLImportAccountMaster("Books2024") With {.AccountDetails = accounts, .GroupDetails = groups, .CoId = 3, .UserId = "7"}
        Assert.Equal("", import.fnImportAccountMaster())
        Assert.True(import.fnSaveGroup())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("@AccountName='Kiran Stores',", sql)
        Assert.Contains("@Type='Party', @Remarks='', @Group='Sundry Debtors',", sql)
        Assert.Contains("@Name='Local Debtors', @Belongs='Assets', @Remarks='', @DisplayOrder='1',", sql)
    End Sub

    <Fact>
    Public Sub GrossProfitPercentGoesWithADotUnderACommaCulture()
        Dim m As Long = StandIn.Mark()
        ' de-DE writes 12.5 as 12,5. The logged command must keep the dot, because 12,5,3 would
        ' read as three arguments instead of percent and company id.
        TestCulture.Under("de-DE", Sub()
            Dim company As New CyteRio.clsBLCompany With {.DBName = "Books2024", .CompanyId = 3, .GpPercent = 12.5}
            Assert.True(company.fnSaveGPPercent())
        End Sub)
        Assert.Contains("EXECUTE Usp_SaveGpPercent 12.5,3", StandIn.LoggedSince(m))
    End Sub

    <Fact>
    Public Sub GroupCompanyCheckAsksWhetherTheCompanyIsAGroup()
        ' The reply is a single bit column holding 1, which fnIsGroupCompany returns as True.
        Dim m As Long = StandIn.Mark("== Books2024 Usp_IsGroupCompany 3" & vbLf & "IsGroup:bit" & vbLf & "1")
        Assert.True(New CyteRio.clsBLCompany With {.DBName = "Books2024", .CompanyId = 3}.fnIsGroupCompany())
        Assert.Contains("Execute Usp_IsGroupCompany 3", StandIn.LoggedSince(m))
    End Sub

    <Fact>
    Public Sub AccountsToDeleteAreCheckedAgainstTheUnusedList()
        ' The unused list holds only Cash. AccountList is quoted names, each followed by a pipe.
        ' The method returns the listed entries that the unused list lacks, in the same format.
        StandIn.Mark("== Books2024 usp_GetUnUsedAccountNames 3" & vbLf & "Ac_Name" & vbLf & "Cash")
        Assert.Equal("'Bank'|", New CyteRio.clsBLAccountMaster With {.DBName = "Books2024", .LoggedCompanyId = 3, .AccountList = "'Cash'|'Bank'|"}.fnValidateAccounts())
        ' An unused list that can't be read (no database named) raises its own error.
        Dim master As New CyteRio.clsBLAccountMaster With {.AccountList = "'Cash'|"}
        ' None of the seven validators has a DBName. Each must throw an Exception with that exact
        ' message, and the Func array lets one loop check all of them.
        For Each validate As Func(Of String) In New Func(Of String)() {AddressOf master.fnValidateAccounts, AddressOf master.fnValidateScripts,
                AddressOf master.fnValidateShareBrokers, AddressOf master.fnValidateDP, AddressOf master.fnValidateGroup,
                AddressOf master.fnValidatePolicy, AddressOf master.fnValidateSector}
            Assert.Equal("Please Enter DataBase Name.", Assert.Throws(Of Exception)(Function() validate()).Message)
        Next
    End Sub

    <Fact>
    Public Sub AccountImportThatFailsOnALaterRowFlagsEveryRow()
        ' The second account's duplicate check can't be read, so the import rolls back and no row reads as saved.
        StandIn.Mark("== Books2024 CO_GrpCoId" & vbLf & "CO_GrpCoId:int" & vbLf & "1" & vbLf &
                     "== Books2024 Usp_CheckduplicateAccountName2 'Bank'" & vbLf & "Cnt" & vbLf & "many")
        ' The first scripted reply gives the company's group id. The second answers the duplicate
        ' check for the second account with a Cnt of "many", which can't be read as a count.
        Dim accounts As New DataTable
        For Each c In "type,Group,Account,AcType,AcName,Address1,Address2".Split(","c)
            accounts.Columns.Add(c)
        Next
        accounts.Columns.Add("Error", GetType(Boolean))
        ' Both rows start with Error False, so any True afterwards comes from the save.
        accounts.Rows.Add("1", "", "Cash", "", "", "", "", False) : accounts.Rows.Add("1", "", "Bank", "", "", "", "", False)
        Dim saved As DataTable = New CyteRio.clsBLAccountMaster With {.DBName = "Books2024", .ComId = 3}.fnSaveAccountImport(accounts)
        ' Both rows come back flagged, the first as well, although its own check had nothing to
        ' fail on.
        Assert.Equal({True, True}, saved.Rows.Cast(Of DataRow).Select(Function(r) CBool(r("Error"))))
    End Sub
End Class
