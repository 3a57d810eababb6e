Imports System.Data.SqlClient
Imports libDAAB

' Reads and saves that business-layer jobs (clsBLFinalAcs, clsBlHoldingReport, clsBLSalesAnalysis,
' clsBLSalesForMBP, clsBLGroupMaster, clsBLItem, clsBLRateMaster) set their fields for and that
' had no data-layer method. Values go to the procedures as SqlParameters through fnSqlParam
' (Nothing is sent as ""); a read runs through the helpers in clsDataLayer.Registers.vb.
Partial Public Class clsDataLayer

#Region "Balance sheet both years and year-end transfer JV (clsBLFinalAcs)"

    ''' <summary>Balance sheet and income/expenditure of both years from StartDate to AsOnDate.</summary>
    Public Function fnGetDataSourceBlsIEBoth() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetDataSourceBlsIEBoth @CompanyID, @PeriodID, @StartDate, @AsOnDate, @IsSchedule",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID),
            fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@AsOnDate", dtAsOnDate),
            fnSqlParam("@IsSchedule", IIf(blnIsSchedule, 1, 0)))
    End Function

    ''' <summary>The lists the transfer JV screen offers for the company.</summary>
    Public Function fnGetDataSourcesForTrfJV() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetDataSourcesForTrfJV @CompanyID",
            fnSqlParam("@CompanyID", intLoggedCompanyID))
    End Function

    ''' <summary>Saves the transfer JV of account Ac_Name dated TransactionDate; False (logged) on error.</summary>
    Public Function fnSaveTrfJV() As Boolean
        Dim strQuery As String = "Execute Usp_SaveTrfJV @TransDate, @DocID, @UserID, @CompanyID, @PeriodID, @AcName"
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQuery,
                fnSqlParam("@TransDate", dtTransDate), fnSqlParam("@DocID", intDocID),
                fnSqlParam("@UserID", strUserID), fnSqlParam("@CompanyID", intLoggedCompanyID),
                fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@AcName", strACName))
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strQuery, "clsDataLayer.fnSaveTrfJV")
            Return False
        Finally
            conn.Close()
        End Try
    End Function

#End Region

#Region "Holding summary (clsBlHoldingReport)"

    ''' <summary>Holding summary by RepType for Criteria/Criteria1 of HoldingType.</summary>
    Public Function fnGetHoldingRepForSummary() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetHoldingRepForSummary @Lotwise, @Criteria, @Criteria1, @HoldingType, @RepType, @OpeningData, @InvAbove",
            fnSqlParam("@Lotwise", IIf(blnLotwise, 1, 0)), fnSqlParam("@Criteria", strCriteria),
            fnSqlParam("@Criteria1", strCriteria1), fnSqlParam("@HoldingType", intHoldingType),
            fnSqlParam("@RepType", intRepType), fnSqlParam("@OpeningData", IIf(blnOp, 1, 0)),
            fnSqlParam("@InvAbove", dlbinvabove))
    End Function

#End Region

#Region "Sales analysis (clsBLSalesAnalysis)"

    ''' <summary>
    ''' One table per DateRange row (RangeName, Start Date, End Date), at that row's index: party,
    ''' item group and item with their amounts. Nothing when any range fails.
    ''' </summary>
    Public Function fnGetReportSourceForPartyIGItemwiseSales() As DataTable()
        Dim dtReport(dtDateRange.Rows.Count - 1) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            For i As Integer = 0 To dtDateRange.Rows.Count - 1
                With dtDateRange.Rows(i)
                    dtReport(i) = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute USP_GetReportSourceForPartyIGItemwiseSales @CompanyID, @PeriodID, @FormType, @ReportType, @ShowPer, @RangeName, @StartDate, @EndDate, @Criteria, @RType, @BillPrefix, @IsGroupCompany",
                        fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID),
                        fnSqlParam("@FormType", strFormType), fnSqlParam("@ReportType", strReportType),
                        fnSqlParam("@ShowPer", IIf(blnShowPer, 1, 0)), fnSqlParam("@RangeName", .Item("RangeName")),
                        fnSqlParam("@StartDate", .Item("Start Date")), fnSqlParam("@EndDate", .Item("End Date")),
                        fnSqlParam("@Criteria", strCriteria), fnSqlParam("@RType", intRType),
                        fnSqlParam("@BillPrefix", Trim(strbillprefix)), fnSqlParam("@IsGroupCompany", IIf(blnGroupCompany, 1, 0))).Tables(0)
                End With
            Next
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
        Return dtReport
    End Function

    ''' <summary>The objects (lists) the sample dispatch screens offer for the company's period.</summary>
    Public Function fnGetDataSourceForSampleObj() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetDataSourceForSampleObj @CompanyID, @PeriodID",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID))
    End Function

#End Region

#Region "Sales return print (clsBLSalesForMBP)"

    ''' <summary>The sales return TransNo for printing.</summary>
    Public Function fnGetReportSourceForSalesRet() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetReportSourceForSalesRet @TransNo",
            fnSqlParam("@TransNo", strTransNo))
    End Function

#End Region

#Region "Group tree and item list reports (clsBLGroupMaster, clsBLItem)"

    ''' <summary>The company's groups as a tree, for the group master report.</summary>
    Public Function fnGetReportSourceForGroupTree() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForGroupTree @CompanyID",
            fnSqlParam("@CompanyID", intLoggedCompanyID))
    End Function

    ''' <summary>Items of the item type in Type, for the item master report.</summary>
    Public Function fnGetReportSourceForItems() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForItems @Type",
            fnSqlParam("@Type", strType))
    End Function

#End Region

#Region "Party-wise opening stock (clsBLRateMaster)"

    ''' <summary>Party Name's opening stock of items of ItemType.</summary>
    Public Function fnGetPartyWiseOPStk() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetPartyWiseOPStk @Name, @ItemType",
            fnSqlParam("@Name", strName), fnSqlParam("@ItemType", strItemType))
    End Function

    ''' <summary>
    ''' Saves party Name's opening stock in one transaction: each SalesAll row (Name, OP_Qty,
    ''' OP_Value) of ItemType for the company and its group company. True once committed, False
    ''' (rolled back, logged) on error.
    ''' </summary>
    Public Function fnSavePartyWiseOpStk() As Boolean
        Dim strQuery As String = "Execute Usp_SavePartyWiseOpStk @PartyName, @ItemName, @Qty, @Value, @ItemType, @CompanyID, @GrpCompanyID, @Lock, @UserID"
        Dim trx As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trx = conn.BeginTransaction("PartyWise OpStk")
            For Each dr As DataRow In dtSalesAll.Rows
                If dr.RowState <> DataRowState.Deleted Then
                    SqlHelper.ExecuteNonQuery(trx, CommandType.Text, strQuery,
                        fnSqlParam("@PartyName", strName), fnSqlParam("@ItemName", dr("Name").ToString),
                        fnSqlParam("@Qty", dr("OP_Qty")), fnSqlParam("@Value", dr("OP_Value")),
                        fnSqlParam("@ItemType", strItemType), fnSqlParam("@CompanyID", intLoggedCompanyID),
                        fnSqlParam("@GrpCompanyID", intGrpCompanyId), fnSqlParam("@Lock", IIf(blnLock_Status, 1, 0)),
                        fnSqlParam("@UserID", strUserID))
                End If
            Next
            trx.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strQuery, "clsDataLayer.fnSavePartyWiseOpStk")
            If trx IsNot Nothing Then trx.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function

#End Region

End Class
