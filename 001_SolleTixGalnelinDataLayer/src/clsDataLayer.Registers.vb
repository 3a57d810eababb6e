Imports System.Data.SqlClient
Imports libDAAB

' The registers' reads that the business layer (clsBLRegisters, ClsBLDaybook) calls. Each runs its
' procedure with the filters the business method sets, as SqlParameters through fnSqlParam
' (Nothing is sent as ""); a read that fails returns Nothing. The three helpers below run such a
' procedure read for this file and the other data-layer files written for the business layer.
Partial Public Class clsDataLayer

#Region "Registers (clsBLRegisters)"

    ''' <summary>The first table that strQuery returns, or Nothing on any error or when it returns none.</summary>
    Private Function fnGetProcedureTable(ByVal strQuery As String, ByVal ParamArray params() As SqlParameter) As DataTable
        ' Every DataTable read in this file passes through here, so it shares fnGetProcedureSet's
        ' connection handling and its Nothing-on-error result.
        Dim ds As DataSet = fnGetProcedureSet(strQuery, params)
        ' A failed read and a procedure that returns no result set both give Nothing, so a caller
        ' cannot tell them apart. A result set with zero rows still comes back as an empty table,
        ' so callers check for Nothing before they touch Rows.
        If ds Is Nothing OrElse ds.Tables.Count = 0 Then Return Nothing
        ' Only the first result set is kept and any later ones are dropped. Reads that need
        ' several sets, such as the data sources and the day book, call fnGetProcedureSet directly
        ' for that reason.
        Return ds.Tables(0)
    End Function

    ''' <summary>Every result set that strQuery returns, or Nothing on any error.</summary>
    Private Function fnGetProcedureSet(ByVal strQuery As String, ByVal ParamArray params() As SqlParameter) As DataSet
        ' Unlike the transactional saves in the reports file, this read logs nothing when it
        ' fails.
        Try
            ' Only a Closed connection is attached to the User database and opened. A connection
            ' in any other state is used as it stands, so the procedure runs against whatever
            ' database conn already points to.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' With CommandType.Text the SqlParameters bind by name to the placeholders in
            ' strQuery, so their order in params does not matter. The order of the placeholders
            ' after Execute decides which procedure argument each value fills. For example, in the
            ' used summary register @Criteria is the fifth argument and @JobType the sixth.
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery, params)
        Catch ex As Exception
            ' The exception is dropped without logging, and the caller sees only Nothing.
            Return Nothing
        Finally
            ' The connection is closed on every path, even when it was already open on entry, so
            ' the next read attaches and opens it again. Closing after the Return is harmless
            ' because ExecuteDataset has already filled a disconnected DataSet.
            conn.Close()
        End Try
    End Function

    ''' <summary>The first cell that strQuery returns (Nothing for no row), or objError on any error.</summary>
    Private Function fnGetProcedureValue(ByVal strQuery As String, ByVal objError As Object, ByVal ParamArray params() As SqlParameter) As Object
        ' This uses the same open, run and close steps as fnGetProcedureSet, but the caller picks
        ' the value that stands for a failure. Passing something like -1 lets a caller tell a
        ' failure from an empty result (Nothing) or a NULL cell (DBNull.Value).
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Only the first column of the first row is returned, and the rest of the result is
            ' ignored.
            Return SqlHelper.ExecuteScalar(conn, CommandType.Text, strQuery, params)
        Catch ex As Exception
            ' The caller's objError replaces the exception, and nothing is logged.
            Return objError
        Finally
            ' Closing here leaves conn Closed after every scalar read, whether it succeeded or
            ' failed.
            conn.Close()
        End Try
    End Function

    ''' <summary>Job types, machines and the criteria builder's fields for the view in View.</summary>
    Public Function fnGetAllDataSourcesForRegisters() As DataSet
        ' The whole DataSet is returned because the screen needs each result set separately.
        ' strView is the only value sent, so company and period are not passed to this procedure.
        Return fnGetProcedureSet("Execute Usp_GetDataSourcesForRegisters @View", fnSqlParam("@View", strView))
    End Function

    ''' <summary>The requisition register.</summary>
    Public Function fnGetReportSourceForReqRegister() As DataTable
        ' Company and period always come from the logged-in fields, while the rest come from the
        ' filter fields the business method sets. An unset filter reaches the procedure as an
        ' empty string, not NULL, and blnGroupCompany goes as a Boolean.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForReqRegister @CompanyID, @PeriodID, @StartDate, @EndDate, @ItemType, @JobType, @Criteria, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@ItemType", strItemType), fnSqlParam("@JobType", strJobType), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>The iron floor summary register.</summary>
    Public Function fnGetReportSourceForIFSumReg() As DataTable
        ' This takes the same eight arguments in the same order as the requisition register; only
        ' the procedure differs.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForIFSumReg @CompanyID, @PeriodID, @StartDate, @EndDate, @ItemType, @JobType, @Criteria, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@ItemType", strItemType), fnSqlParam("@JobType", strJobType), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>The iron floor detail register.</summary>
    Public Function fnGetReportSourceForIFDetailReg() As DataTable
        ' This is the detail counterpart of the iron floor summary, with identical arguments, so
        ' one set of filters serves both.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForIFDetailReg @CompanyID, @PeriodID, @StartDate, @EndDate, @ItemType, @JobType, @Criteria, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@ItemType", strItemType), fnSqlParam("@JobType", strJobType), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>The below thread summary register.</summary>
    Public Function fnGetReportSourceForBTGSumReg() As DataTable
        ' This uses the same eight-argument shape as the requisition and iron floor registers.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForBTGSumReg @CompanyID, @PeriodID, @StartDate, @EndDate, @ItemType, @JobType, @Criteria, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@ItemType", strItemType), fnSqlParam("@JobType", strJobType), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>The below thread detail register.</summary>
    Public Function fnGetReportSourceForBTGDetailReg() As DataTable
        ' The arguments match the below thread summary exactly.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForBTGDetailReg @CompanyID, @PeriodID, @StartDate, @EndDate, @ItemType, @JobType, @Criteria, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@ItemType", strItemType), fnSqlParam("@JobType", strJobType), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>The dispatch detail register.</summary>
    Public Function fnGetReportSourceForDispatchDetailReg() As DataTable
        ' The dispatch registers send no @ItemType or @JobType, so strItemType and strJobType are
        ' ignored here even when set. That leaves six arguments.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForDispatchDetailReg @CompanyID, @PeriodID, @StartDate, @EndDate, @Criteria, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@Criteria", strCriteria), fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>The dispatch summary register.</summary>
    Public Function fnGetReportSourceForDispatchSumReg() As DataTable
        ' This takes the same six arguments in the same order as the dispatch detail register.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForDispatchSumReg @CompanyID, @PeriodID, @StartDate, @EndDate, @Criteria, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@Criteria", strCriteria), fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>The used detail register.</summary>
    Public Function fnGetReportSourceForUsedDetailReg() As DataTable
        ' This has the same six-argument shape as the dispatch registers, with no item or job
        ' type.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForUsedDetailReg @CompanyID, @PeriodID, @StartDate, @EndDate, @Criteria, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@Criteria", strCriteria), fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>The used summary register.</summary>
    Public Function fnGetReportSourceForUsedSumReg() As DataTable
        ' Unlike the used detail register, this adds @JobType. It sits after @Criteria and before
        ' @IsGroupCompany, so it is the procedure's sixth argument.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForUsedSumReg @CompanyID, @PeriodID, @StartDate, @EndDate, @Criteria, @JobType, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@Criteria", strCriteria), fnSqlParam("@JobType", strJobType), fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>The FG repair register.</summary>
    Public Function fnGetReportSourceForRepairFG() As DataTable
        ' @Type (strType) sits between the dates and @Criteria. The FG repair read sends no
        ' @ItemType, so strItemType has no effect here.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForRepairFG @CompanyID, @PeriodID, @StartDate, @EndDate, @Type, @Criteria, @JobType, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@Type", strType), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@JobType", strJobType), fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>The repair register for other than FG.</summary>
    Public Function fnGetReportSourceForRepairOtherThanFG() As DataTable
        ' This adds @ItemType right after @Type, for nine arguments in all.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForRepairOtherThanFG @CompanyID, @PeriodID, @StartDate, @EndDate, @Type, @ItemType, @Criteria, @JobType, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@Type", strType), fnSqlParam("@ItemType", strItemType), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@JobType", strJobType),
            fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>The repair summary for other than FG.</summary>
    Public Function fnGetReportSourceForRepairOtherThanFGSummary() As DataTable
        ' The summary takes the same nine arguments in the same order as the detail read above.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForRepairOtherThanFGSummary @CompanyID, @PeriodID, @StartDate, @EndDate, @Type, @ItemType, @Criteria, @JobType, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@Type", strType), fnSqlParam("@ItemType", strItemType), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@JobType", strJobType),
            fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>Stock as on AsOnDate.</summary>
    Public Function fnGetReportSourceForStkAsOnDate() As DataTable
        ' dtAsOnDate takes the place of the start and end range, so dtStartDate and dtEndDate are
        ' not sent.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForStkAsOnDate @CompanyID, @PeriodID, @AsOnDate, @Type, @ItemType, @Criteria, @JobType, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@AsOnDate", dtAsOnDate), fnSqlParam("@Type", strType),
            fnSqlParam("@ItemType", strItemType), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@JobType", strJobType), fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>The opening stock (no dates).</summary>
    Public Function fnGetReportSourceForStkOpening() As DataTable
        ' No date is sent at all; only company, period and the filter fields are passed.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForStkOpening @CompanyID, @PeriodID, @Type, @ItemType, @Criteria, @JobType, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@Type", strType), fnSqlParam("@ItemType", strItemType),
            fnSqlParam("@Criteria", strCriteria), fnSqlParam("@JobType", strJobType), fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>The periodical stock.</summary>
    Public Function fnGetReportSourceForStkPeriodical() As DataTable
        ' This uses the same nine arguments as the repair reads for other than FG.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForStkPeriodical @CompanyID, @PeriodID, @StartDate, @EndDate, @Type, @ItemType, @Criteria, @JobType, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@Type", strType), fnSqlParam("@ItemType", strItemType), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@JobType", strJobType),
            fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>The stock register.</summary>
    Public Function fnGetReportSourceForStkRegister() As DataTable
        ' A tenth argument, @FormType from strFormType, follows @IsGroupCompany.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForStkRegister @CompanyID, @PeriodID, @StartDate, @EndDate, @Type, @ItemType, @Criteria, @JobType, @IsGroupCompany, @FormType",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@Type", strType), fnSqlParam("@ItemType", strItemType), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@JobType", strJobType),
            fnSqlParam("@IsGroupCompany", blnGroupCompany), fnSqlParam("@FormType", strFormType))
    End Function

    ''' <summary>The FG stock register.</summary>
    Public Function fnGetReportSourceForStkRegisterFG() As DataTable
        ' The FG register takes the same ten arguments in the same order as the stock register.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForStkRegisterFG @CompanyID, @PeriodID, @StartDate, @EndDate, @Type, @ItemType, @Criteria, @JobType, @IsGroupCompany, @FormType",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@Type", strType), fnSqlParam("@ItemType", strItemType), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@JobType", strJobType),
            fnSqlParam("@IsGroupCompany", blnGroupCompany), fnSqlParam("@FormType", strFormType))
    End Function

    ''' <summary>The roll godown register.</summary>
    Public Function fnGetReportSourceForRollGodownRegister() As DataTable
        ' @RollNo comes from strRollNo. This read sends no @Type, @ItemType, @JobType or
        ' @IsGroupCompany, leaving seven arguments.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForRollGodownRegister @CompanyID, @PeriodID, @StartDate, @EndDate, @FormType, @RollNo, @Criteria",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@FormType", strFormType), fnSqlParam("@RollNo", strRollNo), fnSqlParam("@Criteria", strCriteria))
    End Function

    ''' <summary>The job work report.</summary>
    Public Function fnGetReportSourceForJWReport() As DataTable
        ' @ReportType from strReportType sits between the dates and @Criteria.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForJWReport @CompanyID, @PeriodID, @StartDate, @EndDate, @ReportType, @Criteria, @IsGroupCompany",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@ReportType", strReportType), fnSqlParam("@Criteria", strCriteria), fnSqlParam("@IsGroupCompany", blnGroupCompany))
    End Function

    ''' <summary>The stock statement of the registers (StartDate, ReportType); clsBlStock's statement is fnGetReportSourceForStockStatement.</summary>
    Public Function fnGetReportSourceForStockStatementReg() As DataTable
        ' Only the start date is sent and there is no @IsGroupCompany. @ReportType comes last, for
        ' five arguments.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForStockStatementReg @CompanyID, @PeriodID, @StartDate, @Criteria, @ReportType",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@Criteria", strCriteria),
            fnSqlParam("@ReportType", strReportType))
    End Function

    ''' <summary>The godown stock register; clsBlStock's register is fnGetReportSourceForStockReg.</summary>
    Public Function fnGetReportSourceForStockRegister() As DataTable
        ' @Godown (strGodown) sits between the dates and @Criteria, and no group-company flag is
        ' sent.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForStockRegister @CompanyID, @PeriodID, @StartDate, @EndDate, @Godown, @Criteria",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@Godown", strGodown), fnSqlParam("@Criteria", strCriteria))
    End Function

    ''' <summary>The godown stock register at sale/purchase rate.</summary>
    Public Function fnGetReportSourceForStockRegisterSalePurRate() As DataTable
        ' @Type and @ItemName follow @Godown, giving eight arguments.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForStockRegisterSalePurRate @CompanyID, @PeriodID, @StartDate, @EndDate, @Godown, @Type, @ItemName, @Criteria",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@Godown", strGodown), fnSqlParam("@Type", strType), fnSqlParam("@ItemName", strItemName), fnSqlParam("@Criteria", strCriteria))
    End Function

    ''' <summary>The periodical godown stock register.</summary>
    Public Function fnGetReportSourceForPeriodicalStockRegister() As DataTable
        ' This takes the same six arguments as the godown stock register.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForPeriodicalStockRegister @CompanyID, @PeriodID, @StartDate, @EndDate, @Godown, @Criteria",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate),
            fnSqlParam("@Godown", strGodown), fnSqlParam("@Criteria", strCriteria))
    End Function

    ''' <summary>The stock statement with the opening flag and the subgroup-wise choice the caller passes.</summary>
    Public Function fnGetReportSourceForStkStatement(ByVal blnIsOP As Boolean, ByVal intSubGroupwise As Integer) As DataTable
        ' This is the only read here that takes values from its caller rather than from fields.
        ' blnIsOP and intSubGroupwise go as they are passed, after @Criteria.
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForStkStatement @CompanyID, @PeriodID, @StartDate, @Criteria, @IsOP, @SubGroupwise",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@Criteria", strCriteria),
            fnSqlParam("@IsOP", blnIsOP), fnSqlParam("@SubGroupwise", intSubGroupwise))
    End Function
#End Region

#Region "Day book register (ClsBLDaybook)"

    ''' <summary>The day book register of document Doc_ID between StartDate and EndDate.</summary>
    Public Function fnGetReportSourceForDayBookReg() As DataSet
        ' The read returns the full DataSet, so every result set of the day book procedure reaches
        ' ClsBLDaybook. @DocID comes from intDocID.
        Return fnGetProcedureSet("Execute Usp_GetReportSourceForDayBookReg @CompanyID, @PeriodID, @DocID, @StartDate, @EndDate, @Criteria",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@DocID", intDocID),
            fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate), fnSqlParam("@Criteria", strCriteria))
    End Function

    ''' <summary>The day book summary of document Doc_ID between StartDate and EndDate.</summary>
    Public Function fnGetReportSourceForDayBookSummary() As DataSet
        ' This takes the same six arguments in the same order as the day book register; only the
        ' procedure differs.
        Return fnGetProcedureSet("Execute Usp_GetReportSourceForDayBookSummary @CompanyID, @PeriodID, @DocID, @StartDate, @EndDate, @Criteria",
            fnSqlParam("@CompanyID", intLoggedCompanyID), fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@DocID", intDocID),
            fnSqlParam("@StartDate", dtStartDate), fnSqlParam("@EndDate", dtEndDate), fnSqlParam("@Criteria", strCriteria))
    End Function

#End Region

End Class
