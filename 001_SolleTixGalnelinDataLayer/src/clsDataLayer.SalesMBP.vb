Imports System.Data.SqlClient
Imports libDAAB

' Reads and checks of the MBP sales screens (clsBLSalesForMBP) that set their fields and had no
' data-layer method and no MAH twin. Each runs its procedure with the fields the business method
' sets, as SqlParameters through fnSqlParam (Nothing is sent as ""); a read that fails returns
' Nothing, a text check "Error.." and a yes/no check False.
Partial Public Class clsDataLayer

#Region "MBP sales (clsBLSalesForMBP)"

    ''' <summary>The expense lines of sale TransNo.</summary>
    Public Function fnGetExpenceDetailsForMBP() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetExpenceDetails @TransNo", fnSqlParam("@TransNo", strTransNo))
    End Function

    ''' <summary>The dispatch-through list of the company's period.</summary>
    Public Function fnGetDispatchThroForMBP() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetDispatchThro @CompanyID, @PeriodID",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID))
    End Function

    ''' <summary>The samples of the company's period that a sale may import.</summary>
    Public Function fnGetSampleForImportForMBP() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetSampleForImport @CompanyID, @PeriodID",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID))
    End Function

    ''' <summary>Sales invoices of document Doc_ID from StartDate to EndDate for Ac_Name, Criteria and FormType.</summary>
    Public Function fnGetSalesInvoiceForMBP() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetSalesInvoice @CompanyID, @PeriodID, @DocID, @StartDate, @EndDate, @ACName, @Criteria, @FormType",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@DocID", intDocID),
            fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate), fnSqlParam("@ACName", strACName),
            fnSqlParam("@Criteria", strCriteria), fnSqlParam("@FormType", strFormType))
    End Function

    ''' <summary>Item details of the item type in Type.</summary>
    Public Function fnGetItemDtlForMBP() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetItemDtl @Type", fnSqlParam("@Type", strType))
    End Function

    ''' <summary>The dispatch documents of party Ac_Name.</summary>
    Public Function fnGetDispatchDocumentForMBP() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetDispatchDocument @ACName", fnSqlParam("@ACName", strACName))
    End Function

    ''' <summary>The order numbers of Type for sale TransNo in the company's period.</summary>
    Public Function fnGetOrderNoForMBP() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetOrderNo @CompanyID, @PeriodID, @Type, @TransNo",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID),
            fnSqlParam("@Type", strType), fnSqlParam("@TransNo", strTransNo))
    End Function

    ''' <summary>The order number that invoice TransNo was made against; "" for none or on error.</summary>
    Public Function fnGetInvOrderNoForMBP() As String
        Return Convert.ToString(fnGetProcedureValue("Execute Usp_GetInvOrderNo @TransNo", "", fnSqlParam("@TransNo", strTransNo)))
    End Function

    ''' <summary>The item lines of order TransNo as on TransactionDate in the company's period.</summary>
    Public Function fnGetOrderItemDtlForMBP() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetOrderItemDtl @CompanyID, @PeriodID, @TransNo, @TransDate",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID),
            fnSqlParam("@TransNo", strTransNo), fnSqlParam("@TransDate", dtTransDate))
    End Function

    ''' <summary>The items under scheme Scheme.</summary>
    Public Function fnIsItemUnderSchemeForMBP() As DataTable
        Return fnGetProcedureTable("Execute Usp_IsItemUnderScheme @Scheme", fnSqlParam("@Scheme", strScheme))
    End Function

    ''' <summary>The sales return TransNo with its lines.</summary>
    Public Function fnGetSalesRetDetailsForMBP() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetSalesRetDetails @TransNo", fnSqlParam("@TransNo", strTransNo))
    End Function

    ''' <summary>Invoice TransNo of the company's period for printing.</summary>
    Public Function fnGetReportSourceForSingleInvoiceForMBP() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetReportSourceForSingleInvoice @CompanyID, @PeriodID, @TransNo",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@TransNo", strTransNo))
    End Function

    ''' <summary>Whether document Doc_ID prints its voucher once saved; False for no row or on error.</summary>
    Public Function fnIsPrintVouchAfterSaveForMBP() As Boolean
        Dim objPrint As Object = fnGetProcedureValue("Execute Usp_IsPrintVouchAfterSave @DocID", False, fnSqlParam("@DocID", intDocID))
        Return objPrint IsNot Nothing AndAlso Not IsDBNull(objPrint) AndAlso CBool(objPrint)
    End Function

    ''' <summary>The reference bill numbers of document Doc_ID.</summary>
    Public Function fnGetRefBillNoForMBP() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetRefBillNo @DocID", fnSqlParam("@DocID", intDocID))
    End Function

    ''' <summary>The tax account of item ItemName for party Ac_Name, IsOMS or not.</summary>
    Public Function fnGetTaxACForItemForMBP() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetTaxACForItem @ItemName, @IsOMS, @ACName",
            fnSqlParam("@ItemName", strItemName), fnSqlParam("@IsOMS", blnIsOMS), fnSqlParam("@ACName", strACName))
    End Function

    ''' <summary>The bills of the company's period that a sales return may be made against.</summary>
    Public Function fnGetBillForSaleRetForMBP() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetBillForSaleRet @CompanyID, @PeriodID",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID))
    End Function

    ''' <summary>The procedure's message why sales return TransNo may not be deleted ("" when it may), or "Error.." on failure.</summary>
    Public Function fnValidateSROnDeleteForMBP() As String
        Return Convert.ToString(fnGetProcedureValue("Execute Usp_ValidateSROnDelete @TransNo", "Error..", fnSqlParam("@TransNo", strTransNo)))
    End Function

    ''' <summary>As fnValidateSROnDeleteForMBP, for the company's period as on Sdate.</summary>
    Public Function fnValidSrOnDelForMBP() As String
        Return Convert.ToString(fnGetProcedureValue("Execute Usp_ValidSrOnDel @CompanyID, @PeriodID, @TransNo, @SDate", "Error..",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID),
            fnSqlParam("@TransNo", strTransNo), fnSqlParam("@SDate", dtpSdate)))
    End Function

#End Region

End Class
