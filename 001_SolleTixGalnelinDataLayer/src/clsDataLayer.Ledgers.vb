Imports System.Data.SqlClient
Imports libDAAB

' Reads that business-layer jobs (clsBLFinalAcs's relational grids, income/expenditure trial
' balances, ledger grids, group companies and sale item type; ClsBLInvoice's invoice, challan, GRN
' and purchase order report sources) set their fields for and that had no data-layer method. Each
' runs its procedure with the fields the business method sets, as SqlParameters through fnSqlParam
' (Nothing is sent as ""); a read that fails returns Nothing ("" for the item type).
Partial Public Class clsDataLayer

#Region "Relational grids, income/expenditure trial balances and ledger grids (clsBLFinalAcs)"

    ''' <summary>Profit and loss relational grid of the company's period up to EndDate.</summary>
    Public Function fnGetDataSourceForRelationalGridPnl() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetDataSourceForRelationalGridPnl @CompanyID, @PeriodID, @EndDate",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@EndDate", dtEndDate))
    End Function

    ''' <summary>Balance sheet relational grid of the company's period up to EndDate.</summary>
    Public Function fnGetDataSourceForRelationalGrid() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetDataSourceForRelationalGrid @CompanyID, @PeriodID, @EndDate",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@EndDate", dtEndDate))
    End Function

    ''' <summary>Income/expenditure trial balance by main group up to EndDate.</summary>
    Public Function fnGetDataSourceForIEMainGroupTBal() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetDataSourceForIEMainGroupTBal @CompanyID, @PeriodID, @EndDate",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@EndDate", dtEndDate))
    End Function

    ''' <summary>Income/expenditure trial balance by group up to EndDate.</summary>
    Public Function fnGetDataSourceForIEGroupTBal() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetDataSourceForIEGroupTBal @CompanyID, @PeriodID, @EndDate",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@EndDate", dtEndDate))
    End Function

    ''' <summary>Income/expenditure trial balance by account up to EndDate.</summary>
    Public Function fnGetDataSourceForIETBal() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetDataSourceForIETBal @CompanyID, @PeriodID, @EndDate",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@EndDate", dtEndDate))
    End Function

    ''' <summary>Ledger of Ac_Name from StartDate to EndDate.</summary>
    Public Function fnGetDataSourceForLedgerGrid() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetDataSourceForLedgerGrid @CompanyID, @PeriodID, @ACName, @StartDate, @EndDate",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@ACName", strACName),
            fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate))
    End Function

    ''' <summary>Ledger of Ac_Name from StartDate to EndDate, both years.</summary>
    Public Function fnGetDataSourceForLedgerGridBoth() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetDataSourceForLedgerGridBoth @CompanyID, @PeriodID, @ACName, @StartDate, @EndDate",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@ACName", strACName),
            fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate))
    End Function

    ''' <summary>Opening balance of Ac_Name's ledger at StartDate.</summary>
    Public Function fnGetOpBalForLedgerGrid() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetOpBalForLedgerGrid @CompanyID, @PeriodID, @ACName, @StartDate",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@ACName", strACName),
            fnSqlParam("@StartDate", dtStartDate))
    End Function

    ''' <summary>Opening balance of Ac_Name's ledger at StartDate, both years.</summary>
    Public Function fnGetOpBalForLedgerGridBoth() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetOpBalForLedgerGridBoth @CompanyID, @PeriodID, @ACName, @StartDate",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@ACName", strACName),
            fnSqlParam("@StartDate", dtStartDate))
    End Function

    ''' <summary>The companies in the company's group.</summary>
    Public Function fnGetCompaniesInGroup() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetCompaniesInGroup @CompanyID", fnSqlParam("@CompanyID", intLoggedCompanyID))
    End Function

    ''' <summary>Item type of the sale TransNo; "" when none or on failure.</summary>
    Public Function fnGetItemTypeForSale() As String
        Return Convert.ToString(fnGetProcedureValue("Execute Usp_GetItemTypeForSale @TransNo", "", fnSqlParam("@TransNo", strTransNo)))
    End Function

#End Region

#Region "Invoice, challan, GRN and purchase order report sources (ClsBLInvoice)"

    ''' <summary>Delivery challans of Type from Sdate to Edate within Criteria.</summary>
    Public Function fnGetReportsourceforDeliveryChallan() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetReportSourceForDeliveryChallan @CompanyID, @PeriodID, @Type, @StartDate, @EndDate, @Criteria",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@Type", strType),
            fnSqlParam("@StartDate", dtpSdate), fnSqlParam("@EndDate", dtpEDate), fnSqlParam("@Criteria", strCriteria))
    End Function

    ''' <summary>Sample invoices from Sdate to Edate within Criteria.</summary>
    Public Function fnGetReportsourceforSampleInvoice() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetReportSourceForSampleInvoice @CompanyID, @PeriodID, @StartDate, @EndDate, @Criteria",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID),
            fnSqlParam("@StartDate", dtpSdate), fnSqlParam("@EndDate", dtpEDate), fnSqlParam("@Criteria", strCriteria))
    End Function

    ''' <summary>Goods received notes within Criteria.</summary>
    Public Function fnGetReportSourceForGRN() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetReportSourceForGRN @Criteria", fnSqlParam("@Criteria", strCriteria))
    End Function

    ''' <summary>Purchase orders within Criteria.</summary>
    Public Function fnGetReportSourceForPurchaseOrder() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetReportSourceForPurchaseOrder @Criteria", fnSqlParam("@Criteria", strCriteria))
    End Function

    ''' <summary>Invoice numbers of Type in the company's period.</summary>
    Public Function fnGetInvoiceNumber() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetInvoiceNumber @CompanyID, @PeriodID, @Type",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@Type", strType))
    End Function

    ''' <summary>Custom invoices of Type from Sdate to Edate within Criteria.</summary>
    Public Function fnGetReportsourceforCustomInvoice() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetReportSourceForCustomInvoice @CompanyID, @PeriodID, @Type, @StartDate, @EndDate, @Criteria",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@Type", strType),
            fnSqlParam("@StartDate", dtpSdate), fnSqlParam("@EndDate", dtpEDate), fnSqlParam("@Criteria", strCriteria))
    End Function

    ''' <summary>Local invoices of Type from Sdate to Edate within Criteria.</summary>
    Public Function fnGetReportsourceforLocalInvoice() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetReportSourceForLocalInvoice @CompanyID, @PeriodID, @Type, @StartDate, @EndDate, @Criteria",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@Type", strType),
            fnSqlParam("@StartDate", dtpSdate), fnSqlParam("@EndDate", dtpEDate), fnSqlParam("@Criteria", strCriteria))
    End Function

#End Region

End Class
