Imports System.Data.SqlClient
Imports libDAAB

' Report, cheque layout, bank slip, ageing and budget reads and saves that the business layer
' (ClsBLDaybook, clsBLBankSlip, ClsBLBankSlipStatement, clsBLChequeToBeDeposited, ClsBLAging,
' clsBlHoldingReport, clsBlScriptLedger, clsBLFinalAcs, clsBlPnLBudget, clsBLBudgetPnl) calls.
' Values go to the procedures as SqlParameters through fnSqlParam (Nothing is sent as "").
Partial Public Class clsDataLayer

#Region "Cheque print layout (ClsBLDaybook)"

    ''' <summary>The cheque layout and sign details stored for the bank account in Ac_Name.</summary>
    Public Function fnGetDataSourceForChequeDtl() As DataSet
        Return fnGetProcedureSet("Execute USP_GETDataSourceForChequeDtl @AcName",
            fnSqlParam("@AcName", strACName))
    End Function

    ''' <summary>
    ''' Saves a cheque layout in one transaction: the header for Bank_Id, then its old positions are
    ''' deleted and each row of Position (Obj_Name, Obj_Top, Obj_Left, Obj_FontName, Obj_FontSize,
    ''' Obj_FontStyle) is inserted again. True once committed, False (rolled back) on any error.
    ''' </summary>
    Public Function fnInsertOrUpdateCheqDetails() As Boolean
        Dim strQuery As String = ""
        Dim memTrans As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            memTrans = conn.BeginTransaction("Daybook Transaction")

            strQuery = "Execute USP_InsertOrUpdateCheqDetails @BankID, @AcName, @ChqWidth, @ChqHeight, @RulerWidth, @RulerHeight, @SignName, @SignDesig"
            SqlHelper.ExecuteNonQuery(memTrans, CommandType.Text, strQuery,
                fnSqlParam("@BankID", intBank_Id), fnSqlParam("@AcName", strACName),
                fnSqlParam("@ChqWidth", intChqWidth), fnSqlParam("@ChqHeight", intChqHeight),
                fnSqlParam("@RulerWidth", intRulerWidth), fnSqlParam("@RulerHeight", intRulerHeight),
                fnSqlParam("@SignName", strSignName), fnSqlParam("@SignDesig", strSignDesig))

            strQuery = "Execute USP_DeleteChequePrintDtl @BankID"
            SqlHelper.ExecuteNonQuery(memTrans, CommandType.Text, strQuery, fnSqlParam("@BankID", intBank_Id))

            If Not dtPosition Is Nothing Then
                strQuery = "Execute USP_InsertOrUpdateChequeLocationDetails @BankID, @ObjName, @ObjTop, @ObjLeft, @FontName, @FontSize, @FontStyle"
                For Each dr As DataRow In dtPosition.Rows
                    SqlHelper.ExecuteNonQuery(memTrans, CommandType.Text, strQuery,
                        fnSqlParam("@BankID", intBank_Id), fnSqlParam("@ObjName", dr("Obj_Name").ToString),
                        fnSqlParam("@ObjTop", dr("Obj_Top")), fnSqlParam("@ObjLeft", dr("Obj_Left")),
                        fnSqlParam("@FontName", dr("Obj_FontName").ToString), fnSqlParam("@FontSize", dr("Obj_FontSize")),
                        fnSqlParam("@FontStyle", dr("Obj_FontStyle").ToString))
                Next
            End If
            memTrans.Commit()
            Return True
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strQuery, "clsDataLayer.fnInsertOrUpdateCheqDetails")
            If memTrans IsNot Nothing Then memTrans.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>The contents that can be placed on a cheque (names for the layout rows).</summary>
    Public Function fnGetChequeContents() As DataTable
        Return fnGetProcedureTable("Execute USP_GetChequeContents")
    End Function

#End Region

#Region "Bank slip (clsBLBankSlip)"

    ''' <summary>Bank slip print source for the bank in Ac_Name on the slip date (Edate).</summary>
    Public Function fnGetReportSourceForBankSlip() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForBankSlip @CompanyID, @PeriodID, @BankName, @SlipDate",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID),
            fnSqlParam("@BankName", strACName), fnSqlParam("@SlipDate", dtpEDate))
    End Function

    ''' <summary>
    ''' Cheques of document Doc_ID for the bank in Ac_Name between Sdate and Edate; the bank's slip
    ''' template is read into TemplateData on the same connection.
    ''' </summary>
    Public Function fnGetChequeDetails() As DataTable
        Dim dt As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute Usp_GetChequeDetailsForBankSlip @CompanyID, @DocID, @BankName, @StartDate, @EndDate, @Criteria",
                fnSqlParam("@CompanyID", intCompanyId), fnSqlParam("@DocID", intDocID), fnSqlParam("@BankName", strACName),
                fnSqlParam("@StartDate", dtpSdate), fnSqlParam("@EndDate", dtpEDate), fnSqlParam("@Criteria", strCriteria)).Tables(0)
            dtTemplateData = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute Usp_GetBankSlipTemplate @BankName, @CompanyID",
                fnSqlParam("@BankName", strACName), fnSqlParam("@CompanyID", intCompanyId)).Tables(0)
        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' The CALCCHQPOS setting of the Master database; only a stored 1 is True, an unset value or
    ''' an error is False. The company database name is kept for the next call.
    ''' </summary>
    Public Function fnGetCalculateChequePos() As Boolean
        Dim strUserDb As String = strdbname
        Try
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            fnAttachConnection(DataBaseType.Master, False)
            conn.Open()
            Dim objVal As Object = SqlHelper.ExecuteScalar(conn, CommandType.Text, "Execute usp_getProjectParameter @ParName",
                fnSqlParam("@ParName", "CALCCHQPOS"))
            If objVal Is Nothing OrElse IsDBNull(objVal) Then Return False
            Return Val(objVal.ToString) = 1
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
            strdbname = strUserDb
        End Try
    End Function

    ''' <summary>Stores CALCCHQPOS in the Master database as 1 or 0; errors are raised.</summary>
    Public Sub prcSetCalculateChequePos(ByVal blnCalculateChequePos As Boolean)
        Dim strUserDb As String = strdbname
        Try
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            fnAttachConnection(DataBaseType.Master, False)
            conn.Open()
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "Execute usp_SetProjectParameter @ParName, @ParValue",
                fnSqlParam("@ParName", "CALCCHQPOS"), fnSqlParam("@ParValue", IIf(blnCalculateChequePos, 1, 0)))
        Finally
            conn.Close()
            strdbname = strUserDb
        End Try
    End Sub

#End Region

#Region "Bank slip statement (ClsBLBankSlipStatement)"

    ''' <summary>Banks that have bank slips, for the statement's bank list.</summary>
    Public Function FnGetBankNamesForBankSlipStatement() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetBankNamesForBankSlipStatement @CompanyID",
            fnSqlParam("@CompanyID", intLoggedCompanyID))
    End Function

    ''' <summary>Bank slip statement of the bank in Bank up to DtpEndDate.</summary>
    Public Function fnGetReportSourceForBankSlipStatement() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForBankSlipStatement @CompanyID, @BankName, @EndDate, @UserID, @ImagePath",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@BankName", strbankname),
            fnSqlParam("@EndDate", DateEndDate), fnSqlParam("@UserID", strUserID),
            fnSqlParam("@ImagePath", strImagePath))
    End Function

#End Region

#Region "Cheques to be deposited (clsBLChequeToBeDeposited)"

    ''' <summary>Cheques received between CheStartDate and CheEndDate and not yet deposited.</summary>
    Public Function fnGetReportSourceForCheque() As DataSet
        Return fnGetProcedureSet("Execute USP_GetReportSourceForChequeToBeDeposited @StartDate, @EndDate",
            fnSqlParam("@StartDate", dtCheStartDate), fnSqlParam("@EndDate", dtCheEndDate))
    End Function

#End Region

#Region "Bill-wise ageing (ClsBLAging)"

    ''' <summary>Accounts kept bill-wise, for the ageing adjustment's account list.</summary>
    Public Function fnAgAcHeads() As DataTable
        Return fnGetProcedureTable("Execute Usp_AgAcHeads @CompanyID, @PeriodID",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID))
    End Function

    ''' <summary>The account's bills on the DR_CR side; IsUnadjusted limits them to open ones.</summary>
    Public Function fnAgTransactions() As DataTable
        Return fnGetProcedureTable("Execute Usp_AgTransactions @AcName, @DrCr, @Unadjusted, @CompanyID, @PeriodID",
            fnSqlParam("@AcName", strACName), fnSqlParam("@DrCr", strDRCR), fnSqlParam("@Unadjusted", strUnadjusted),
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID))
    End Function

    ''' <summary>The bills of the account that TransNo can be adjusted against, with their adjustments.</summary>
    Public Function fnAgAdjustment() As DataTable
        Return fnGetProcedureTable("Execute Usp_AgAdjustment @TransNo, @AcName, @DrCr, @Unadjusted, @CompanyID, @PeriodID",
            fnSqlParam("@TransNo", strTransNo), fnSqlParam("@AcName", strACName), fnSqlParam("@DrCr", strDRCR),
            fnSqlParam("@Unadjusted", strUnadjusted), fnSqlParam("@CompanyID", intLoggedCompanyID),
            fnSqlParam("@PeriodID", intLoggedPeriodID))
    End Function

    ''' <summary>The Dr and Cr totals of TransNo's adjustments for the account.</summary>
    Public Function fnGetDrCRAgAdjustment() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetDrCrAgAdjustment @TransNo, @AcName, @DrCr, @Unadjusted, @CompanyID, @PeriodID",
            fnSqlParam("@TransNo", strTransNo), fnSqlParam("@AcName", strACName), fnSqlParam("@DrCr", strDRCR),
            fnSqlParam("@Unadjusted", strUnadjusted), fnSqlParam("@CompanyID", intLoggedCompanyID),
            fnSqlParam("@PeriodID", intLoggedPeriodID))
    End Function

    ''' <summary>
    ''' Saves TransNo's ageing for the account in one transaction: its old adjustments are
    ''' deleted, each EntryTable row (Tr_ID, AdjAmt) with an amount above 0 is saved, and the
    ''' account's outstanding balance is updated. True once committed, False (rolled back) on error.
    ''' </summary>
    Public Function fnSaveAging() As Boolean
        Dim strQuery As String = ""
        Dim trx As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trx = conn.BeginTransaction("Aging")
            strQuery = "Execute USP_AgDeleteDtl @TransNo, @AcName, @CompanyID"
            SqlHelper.ExecuteNonQuery(trx, CommandType.Text, strQuery,
                fnSqlParam("@TransNo", strTransNo), fnSqlParam("@AcName", strACName), fnSqlParam("@CompanyID", intLoggedCompanyID))

            strQuery = "Execute Usp_AgSave @TransNo, @RefTransNo, @AcName, @Amount, @CompanyID"
            For Each dr As DataRow In dtEntryDetails.Rows
                ' Rows deleted in the grid are skipped, as reading their fields throws; so are
                ' empty amounts and amounts of 0 or less, as in the voucher's ageing save.
                If dr.RowState = DataRowState.Deleted OrElse IsDBNull(dr("AdjAmt")) Then Continue For
                Dim dblAdjAmt As Double = CDbl(dr("AdjAmt"))
                If dblAdjAmt > 0 Then
                    SqlHelper.ExecuteNonQuery(trx, CommandType.Text, strQuery,
                        fnSqlParam("@TransNo", strTransNo), fnSqlParam("@RefTransNo", dr("Tr_ID").ToString),
                        fnSqlParam("@AcName", strACName), fnSqlParam("@Amount", dblAdjAmt),
                        fnSqlParam("@CompanyID", intLoggedCompanyID))
                End If
            Next

            strQuery = "Execute Usp_AgUpdatebalanceofSingleAC @AcName, @CompanyID"
            SqlHelper.ExecuteNonQuery(trx, CommandType.Text, strQuery,
                fnSqlParam("@AcName", strACName), fnSqlParam("@CompanyID", intLoggedCompanyID))
            trx.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strQuery, "clsDataLayer.fnSaveAging")
            If trx IsNot Nothing Then trx.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>Rebuilds the company's outstanding (unadjusted) balances; True when it has run.</summary>
    Public Function fnRefreshOutStanding() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "Execute Usp_RefreshOutStanding @CompanyID",
                fnSqlParam("@CompanyID", intLoggedCompanyID))
            Return True
        Catch ex As Exception
            FnLogDlError(ex, "Usp_RefreshOutStanding", "clsDataLayer.fnRefreshOutStanding")
            Return False
        Finally
            conn.Close()
        End Try
    End Function

#End Region

#Region "Share bill register and maturity (clsBlHoldingReport)"

    ''' <summary>The persons the user may report on (Admin sees all), for the bill register.</summary>
    Public Function fngetDataSourceforshareBillReg() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetDataSourceForShareBillReg @Admin, @UserID",
            fnSqlParam("@Admin", stradmin), fnSqlParam("@UserID", strUserID))
    End Function

    ''' <summary>Share bill register between Sdate and Edate for deal type DT and side PS.</summary>
    Public Function fngetReportSourceforshareBillReg() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetReportSourceForShareBillReg @StartDate, @EndDate, @DT, @PS, @Criteria, @Criteria1",
            fnSqlParam("@StartDate", dtpSdate), fnSqlParam("@EndDate", dtpEDate), fnSqlParam("@DT", strDT),
            fnSqlParam("@PS", strPS), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@Criteria1", strCriteria1))
    End Function

    ''' <summary>The bill register as net positions; Summ chooses the summary form.</summary>
    Public Function fngetReportSourceforshareBillReg_NETPOSITION() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetReportSourceForShareBillRegNetPosition @StartDate, @EndDate, @DT, @PS, @Criteria, @Criteria1, @Summary",
            fnSqlParam("@StartDate", dtpSdate), fnSqlParam("@EndDate", dtpEDate), fnSqlParam("@DT", strDT),
            fnSqlParam("@PS", strPS), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@Criteria1", strCriteria1),
            fnSqlParam("@Summary", intSummary))
    End Function

    ''' <summary>Speculation (intraday) statement between Sdate and Edate.</summary>
    Public Function fngetReportSourceforSpeculationStatement() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetReportSourceForSpeculationStatement @StartDate, @EndDate, @Criteria, @Criteria1",
            fnSqlParam("@StartDate", dtpSdate), fnSqlParam("@EndDate", dtpEDate),
            fnSqlParam("@Criteria", strCriteria), fnSqlParam("@Criteria1", strCriteria1))
    End Function

    ''' <summary>Holdings of HoldingType maturing between Sdate and Edate, as a reminder.</summary>
    Public Function fnGetMaturityReportasReminder() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetMaturityReportAsReminder @StartDate, @EndDate, @Criteria, @HoldingType",
            fnSqlParam("@StartDate", dtpSdate), fnSqlParam("@EndDate", dtpEDate),
            fnSqlParam("@Criteria", strCriteria), fnSqlParam("@HoldingType", intHoldingType))
    End Function

#End Region

#Region "Script ledger (clsBlScriptLedger)"

    ''' <summary>All-in-one summary of scripts as on Edate.</summary>
    Public Function fnGetReportsourceForAllInOneSumm() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForAllInOneSumm @EndDate, @Criteria, @Criteria1",
            fnSqlParam("@EndDate", dtpEDate), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@Criteria1", strCriteria1))
    End Function

#End Region

#Region "Profit and loss by cost centre (clsBLFinalAcs)"

    ''' <summary>The company's cost centres that carry trading and P&amp;L postings.</summary>
    Public Function fngetTPNLCC() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetTPnLCC @CompanyID",
            fnSqlParam("@CompanyID", intCompanyId))
    End Function

    ''' <summary>Trading and P&amp;L of cost centre CostCenter from StartDate to AsOnDate.</summary>
    Public Function fnGetDataSourcePnlCC() As DataSet
        Return fnGetProcedureSet("Execute Usp_BalancesForMultipleYearPnLTCC @CompanyID, @PeriodID, @StartDate, @AsOnDate, @IsSchedule, @Memo, @CostCenter",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID),
            fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@AsOnDate", dtAsOnDate),
            fnSqlParam("@IsSchedule", IIf(blnIsSchedule, 1, 0)), fnSqlParam("@Memo", strMemo),
            fnSqlParam("@CostCenter", strCostCenter))
    End Function

#End Region

#Region "P&L budget (clsBlPnLBudget, clsBLBudgetPnl)"

    ''' <summary>The budget BudgetName for the entry grid (group and amount rows).</summary>
    Public Function fnGetdatafordgvBudget() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetDataForDgvBudget @BudgetName, @CompanyID",
            fnSqlParam("@BudgetName", strBudgetName), fnSqlParam("@CompanyID", intLoggedCompanyID))
    End Function

    ''' <summary>The company's budget names, for the entry screen.</summary>
    Public Function fnGetdataforBudgetname() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetBudgetName @CompanyID",
            fnSqlParam("@CompanyID", intLoggedCompanyID))
    End Function

    ''' <summary>
    ''' Saves budget BudgetName dated Date1 in one transaction: the old rows of the name are
    ''' deleted and each DtPnLBudget row (GroupName, Amount) is inserted. True once committed,
    ''' False (rolled back) on error.
    ''' </summary>
    Public Function fnSavedataforBudget() As Boolean
        Dim strQuery As String = ""
        Dim trx As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trx = conn.BeginTransaction("Budget")
            strQuery = "Execute Usp_DeleteBudget @BudgetName, @CompanyID, @PeriodID"
            SqlHelper.ExecuteNonQuery(trx, CommandType.Text, strQuery,
                fnSqlParam("@BudgetName", strBudgetName), fnSqlParam("@CompanyID", intLoggedCompanyID),
                fnSqlParam("@PeriodID", intLoggedPeriodID))

            strQuery = "Execute Usp_SaveBudget @BudgetName, @BudgetDate, @GroupName, @Amount, @CompanyID, @PeriodID, @UserID"
            For Each dr As DataRow In dtbudget.Rows
                If dr.RowState <> DataRowState.Deleted Then
                    SqlHelper.ExecuteNonQuery(trx, CommandType.Text, strQuery,
                        fnSqlParam("@BudgetName", strBudgetName), fnSqlParam("@BudgetDate", dtdate),
                        fnSqlParam("@GroupName", dr("GroupName").ToString), fnSqlParam("@Amount", If(IsDBNull(dr("Amount")), 0, CDbl(dr("Amount")))),
                        fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID),
                        fnSqlParam("@UserID", strUserID))
                End If
            Next
            trx.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strQuery, "clsDataLayer.fnSavedataforBudget")
            If trx IsNot Nothing Then trx.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>The budget names of the company's period, for the budget analysis.</summary>
    Public Function fngetBudgetNames() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetBudgetNamesForAnalysis @CompanyID, @PeriodID",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID))
    End Function

    ''' <summary>Budget BudgetName against the actual P&amp;L from month FromMonth to ToMonth.</summary>
    Public Function fngetBudgetAnalysis() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetBudgetAnalysis @CompanyID, @PeriodID, @BudgetName, @FromMonth, @ToMonth",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID),
            fnSqlParam("@BudgetName", strBudgetName), fnSqlParam("@FromMonth", intFromMonth),
            fnSqlParam("@ToMonth", intTOMonth))
    End Function

#End Region

End Class
