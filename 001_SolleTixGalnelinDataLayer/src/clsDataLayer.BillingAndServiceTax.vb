' Reads billing, tax summary, service tax payable, challan, receipt and register report data from
' the user database, and saves or deletes service tax challans. Inputs come from class fields,
' many set through the properties here, so callers must assign the matching properties before
' calling a method. Each query method attaches and opens the shared connection only when it is
' closed, and closes it in Finally, so the connection is closed again whenever a method returns.
' Read methods return Nothing on any exception instead of throwing. The save and delete methods
' run their statements in one transaction and return False after logging and rolling back.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports libDAAB.SqlHelper
Imports libDAAB
Imports SolleTix.Galnelin.Common
Imports SolleTix.Galnelin

Partial Public Class clsDataLayer


    ''' <summary>
    ''' Returns the whole DataSet from the auto-billing procedure, or Nothing if opening the
    ''' connection or running the query throws. The ds table is never used.
    ''' </summary>
    Public Function fnGetBillingAccounts() As DataSet
        Dim ds As New DataTable
        Dim Output As New DataSet
        Try
            ' The connection is attached and opened only when closed. The Finally below closes it
            ' either way, so the next call repeats this step.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' blnIsOMS is concatenated as a VB Boolean, so it goes into the command text as the
            ' word True or False rather than 1 or 0.
            Dim strSql As String = "Usp_AutoBillingAccounts " & intLoggedCompanyID & "," & blnIsOMS
            Output = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Output = Nothing
        Finally
            conn.Close()
        End Try
        Return Output
    End Function
    ''' <summary>
    ''' Backs intIncludeE, which fnGetReportSourceForTaxSummary sends as its last procedure
    ''' argument. The Register variant does not send it.
    ''' </summary>
    Public Property IncludeE() As Integer
        Get
            Return intIncludeE
        End Get
        Set(ByVal Value As Integer)
            intIncludeE = Value
        End Set
    End Property
    ''' <summary>
    ''' Needs dtStartDate, dtEndDate, intDocID, strCriteria and intIncludeE set beforehand. Returns
    ''' the procedure's full DataSet, or Nothing on failure.
    ''' </summary>
    Public Function fnGetReportSourceForTaxSummary() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Dates are written as dd-MMM-yyyy under InvariantCulture: a two-digit day, an English
            ' three-letter month and a four-digit year, whatever the machine's culture. Doubling
            ' single quotes in strCriteria turns ab'c into ab''c, so the value stays inside its
            ' quoted literal.
            Dim strSql As String = " Execute USP_GetReportSourceForTaxSummary " & intLoggedCompanyID & ", '" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intDocID & ", '" & Replace(strCriteria, "'", "''") & "'," & intIncludeE
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same inputs and text building as fnGetReportSourceForTaxSummary, but calls the _Dtl
    ''' procedure and leaves out intIncludeE.
    ''' </summary>
    Public Function fnGetReportSourceForTaxSummaryRegister() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = " Execute USP_GetReportSourceForTaxSummary_Dtl " & intLoggedCompanyID & ", '" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intDocID & ", '" & Replace(strCriteria, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns only the first table of the result. If the procedure returns no table, Tables(0)
    ''' throws, and the Catch turns that into Nothing.
    ''' </summary>
    Public Function fnGetBillingForLorlafenFA() As DataTable
        Dim ds As New DataTable
        Dim dsDataSet As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' strTransNo and strImagePath are both sent as quoted literals with doubled single
            ' quotes, between the company id.
            Dim strSql As String = "Usp_GetShowBillingForROHITFA '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ",'" & Replace(strImagePath, "'", "''") & "'"
            dsDataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return dsDataSet.Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the same arguments as fnGetBillingForLorlafenFA against the JOB procedure, but returns
    ''' the whole DataSet, or Nothing on failure.
    ''' </summary>
    Public Function fnGetBillingForJOB() As DataSet
        Dim ds As New DataTable
        Dim Output As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = "Usp_GetShowBillingForJOB '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ",'" & Replace(strImagePath, "'", "''") & "'"
            Output = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Output = Nothing
        Finally
            conn.Close()
        End Try
        Return Output
    End Function
    ''' <summary>
    ''' Backs blnAsPerBilling, which the service tax payable report sends as a 1 or 0 flag.
    ''' </summary>
    Public Property AsPerBilling() As Boolean
        Get
            Return blnAsPerBilling
        End Get
        Set(ByVal value As Boolean)
            blnAsPerBilling = value
        End Set
    End Property
    ''' <summary>
    ''' Needs dtpSdate, dtpEDate, strPRA, strCriteria and AsPerBilling set. Unlike most methods
    ''' here, it does not pass the company id.
    ''' </summary>
    Public Function fnGETREPORTSOURCEFORServiceTax_Payable() As DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""

            ' Format with yyyyMMdd gives an eight-digit value that is sent without quotes. IIf
            ' turns the Boolean into 1 or 0. The trailing empty string only closes the
            ' concatenation.
            strSql = "Execute USP_GETREPORTSOURCEFORServiceTax_Payable " & _
                                      Format(dtpSdate, "yyyyMMdd") & "," & _
                                      Format(dtpEDate, "yyyyMMdd") & ",'" & _
                                      Replace(strPRA, "'", "''") & "','" & _
                                      Replace(strCriteria, "'", "''") & "'," & _
                                      IIf(blnAsPerBilling, 1, 0) & _
                                      ""
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the procedure with no arguments and returns its first table, or Nothing on failure.
    ''' </summary>
    Public Function fnGETACNameForServiceTax_Payable() As DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""

            strSql = "Execute USP_GETACNameForServiceTax_Payable "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The challan detail table read by fnSaveServiceTax_Challan. Each row must have Os_TransNo,
    ''' Os_AcName and a Boolean Select column.
    ''' </summary>
    Public Property ChallanDtl() As DataTable
        Get
            Return dtSChallanDtl
        End Get
        Set(ByVal value As DataTable)
            dtSChallanDtl = value
        End Set
    End Property
    ''' <summary>
    ''' Backs strSAddEdit, which is passed to the challan detail and duplicate-check procedures
    ''' alongside the old challan number.
    ''' </summary>
    Public Property SAddEdit() As String
        Get
            Return strSAddEdit
        End Get
        Set(ByVal value As String)
            strSAddEdit = value
        End Set
    End Property
    Public Property SChallan() As String
        Get
            Return strSChallan
        End Get
        Set(ByVal value As String)
            strSChallan = value
        End Set
    End Property
    ''' <summary>
    ''' Backs the challan number being replaced. The save method unlinks every detail row from this
    ''' number before linking selected rows to SChallan.
    ''' </summary>
    Public Property SOldChallan() As String
        Get
            Return strSOldChallan
        End Get
        Set(ByVal value As String)
            strSOldChallan = value
        End Set
    End Property
    ''' <summary>
    ''' The challan date, sent by the save method as an unquoted yyyyMMdd value. SChqDate is sent
    ''' the same way.
    ''' </summary>
    Public Property SChDate() As Date
        Get
            Return dtpSChDate
        End Get
        Set(ByVal value As Date)
            dtpSChDate = value
        End Set
    End Property
    Public Property SDrawnBank() As String
        Get
            Return strSDrawnBank
        End Get
        Set(ByVal value As String)
            strSDrawnBank = value
        End Set
    End Property
    Public Property SChqNo() As String
        Get
            Return strSChqNo
        End Get
        Set(ByVal value As String)
            strSChqNo = value
        End Set
    End Property
    Public Property SChqDate() As Date
        Get
            Return dtpSChqDate
        End Get
        Set(ByVal value As Date)
            dtpSChqDate = value
        End Set
    End Property
    ''' <summary>
    ''' These amount properties feed fnSaveServiceTax_Challan, which passes each one through
    ''' fnSqlNumber in this order: payable, paid, service tax, cess and SHCess.
    ''' </summary>
    Public Property SPaidAmt() As Double
        Get
            Return dblSPaidAmt
        End Get
        Set(ByVal value As Double)
            dblSPaidAmt = value
        End Set
    End Property
    Public Property SPayableAmt() As Double
        Get
            Return dblSPayableAmt
        End Get
        Set(ByVal value As Double)
            dblSPayableAmt = value
        End Set
    End Property
    Public Property SServTax() As Double
        Get
            Return dblSServTax
        End Get
        Set(ByVal value As Double)
            dblSServTax = value
        End Set
    End Property
    Public Property SCess() As Double
        Get
            Return dblSCess
        End Get
        Set(ByVal value As Double)
            dblSCess = value
        End Set
    End Property
    Public Property SHCess() As Double
        Get
            Return dblSHCess
        End Get
        Set(ByVal value As Double)
            dblSHCess = value
        End Set
    End Property

    ''' <summary>
    ''' Returns challan headers for the company between dtpSdate and dtpEDate, or Nothing on
    ''' failure.
    ''' </summary>
    Public Function fnGetChallanHdr() As DataTable
        Dim strSql As String = ""
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_GetChallanHdr  " & intLoggedCompanyID & ", " & _
                           Format(dtpSdate, "yyyyMMdd") & "," & _
                           Format(dtpEDate, "yyyyMMdd")
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Besides the date range, also sends SAddEdit and SOldChallan, so those must be set before the
    ''' call.
    ''' </summary>
    Public Function fnGetChallanDtl() As DataTable
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_GetChallanDtl " & intLoggedCompanyID & ", " & _
                     Format(dtpSdate, "yyyyMMdd") & "," & _
                     Format(dtpEDate, "yyyyMMdd") & ", '" & _
                     Replace(strSAddEdit, "'", "''") & "','" & _
                     Replace(strSOldChallan, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Sends the new and old challan numbers with SAddEdit. The method returns the procedure's
    ''' first table as is, and the caller decides what counts as a duplicate.
    ''' </summary>
    Public Function fnCheckDuplicateChallanNo() As DataTable
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_CheckDuplicateChallanNo " & intLoggedCompanyID & ", '" & Replace(strSChallan, "'", "''") & "', '" & Replace(strSAddEdit, "'", "''") & "','" & Replace(strSOldChallan, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs three steps in one transaction: unlink every detail row from the old challan, save the
    ''' header, then link the selected rows to the new challan. The transaction is committed only if
    ''' all three succeed.
    ''' </summary>
    Public Function fnSaveServiceTax_Challan() As Boolean
        Dim objTrans As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' If opening the connection throws, objTrans is still Nothing, so the Catch skips the
            ' rollback.
            objTrans = conn.BeginTransaction("Daybook Transaction")
            ' Every row is unlinked, selected or not, so rows deselected while editing lose their
            ' old challan link. Here, and in the second loop, a Nothing challan number is sent as
            ' an empty string.
            For Each dRow As DataRow In dtSChallanDtl.Rows
                strSql = "USP_RemoveChallanInOutstanding @CompanyId, @TransNo, @Challan, @AcName"
                SqlHelper.ExecuteNonQuery(objTrans, CommandType.Text, strSql, _
                    New SqlParameter("@CompanyId", SqlDbType.Int) With {.Value = intLoggedCompanyID}, _
                    New SqlParameter("@TransNo", dRow("Os_TransNo")), _
                    New SqlParameter("@Challan", CObj(If(strSOldChallan, ""))), _
                    New SqlParameter("@AcName", dRow("Os_AcName")))
            Next

            ' strSql here is the class-level field, not a local, so if the save fails it still
            ' holds the last statement tried for the error log. The header call gets both the old
            ' and the new challan number.
            strSql = "USP_SaveChallanHdr  '" & Replace(strSOldChallan, "'", "''") & "','" & Replace(strSChallan, "'", "''") & "', " & intLoggedCompanyID & ", " & Format(dtpSChDate, "yyyyMMdd") & "," & _
                                                    Format(dtpSdate, "yyyyMMdd") & "," & _
                                                    Format(dtpEDate, "yyyyMMdd") & ",'" & _
                                                    Replace(strSChqNo, "'", "''") & "'," & _
                                                    Format(dtpSChqDate, "yyyyMMdd") & ",'" & _
                                                    Replace(strSDrawnBank, "'", "''") & "'," & _
                                                    fnSqlNumber(dblSPayableAmt) & "," & _
                                                    fnSqlNumber(dblSPaidAmt) & "," & _
                                                    fnSqlNumber(dblSServTax) & "," & _
                                                    fnSqlNumber(dblSCess) & "," & _
                                                    fnSqlNumber(dblSHCess) & _
                                                    ""
            SqlHelper.ExecuteNonQuery(objTrans, CommandType.Text, strSql)

            ' Only rows whose Select column is True get the new challan number. The comparison
            ' needs the column to hold Boolean values.
            For Each dRow As DataRow In dtSChallanDtl.Rows
                If dRow("Select") = True Then

                    strSql = "USP_UpdateChallanInOutstanding @CompanyId, @TransNo, @Challan, @AcName"
                    SqlHelper.ExecuteNonQuery(objTrans, CommandType.Text, strSql, _
                        New SqlParameter("@CompanyId", SqlDbType.Int) With {.Value = intLoggedCompanyID}, _
                        New SqlParameter("@TransNo", dRow("Os_TransNo")), _
                        New SqlParameter("@Challan", CObj(If(strSChallan, ""))), _
                        New SqlParameter("@AcName", dRow("Os_AcName")))

                End If
            Next

            ' The function's return value is set through its own name, so it is only True after
            ' the commit succeeds.
            objTrans.Commit()
            fnSaveServiceTax_Challan = True
        Catch ex As Exception
            ' Logs the exception with the last SQL text tried and the method name before rolling
            ' back.
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveServiceTax_Challan")
            If objTrans IsNot Nothing Then objTrans.Rollback()
            fnSaveServiceTax_Challan = False
        Finally
            conn.Close()
        End Try
        ' Dispose runs after Finally. When objTrans was never created, it is skipped.
        If objTrans IsNot Nothing Then objTrans.Dispose()
    End Function

    ''' <summary>
    ''' Clears the challan number from matching Outstanding rows, then deletes the challan itself,
    ''' both scoped to the logged-in company. Both statements run in one transaction.
    ''' </summary>
    Public Function fnDeleteServiceTax_Challan() As Boolean
        Dim objTrans As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            objTrans = conn.BeginTransaction()
            ' Outstanding is updated first, so no Outstanding row is left pointing at a challan
            ' number that has been deleted.
            strSql = "update Outstanding set Os_ChNo = Null where Os_ChNo ='" & Replace(strSChallan, "'", "''") & "' AND Os_CompanyId =" & intLoggedCompanyID
            SqlHelper.ExecuteNonQuery(objTrans, CommandType.Text, strSql)
            strSql = "Delete from ServiceTax_Challan where Challan_No ='" & Replace(strSChallan, "'", "''") & "' and Ch_Coid =" & intLoggedCompanyID
            SqlHelper.ExecuteNonQuery(objTrans, CommandType.Text, strSql)
            objTrans.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteServiceTax_Challan")
            If objTrans IsNot Nothing Then objTrans.Rollback()
            Return False
        Finally
            ' The transaction is disposed before the connection closes, on both success and
            ' failure paths.
            If objTrans IsNot Nothing Then objTrans.Dispose()
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the report rows for the challan held in SChallan, or Nothing on failure.
    ''' </summary>
    Public Function fnGetReportSourceforServiceTaxChallan() As DataTable
        Dim strSql As String = ""
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute usp_GetReportSourceforServiceTaxChallan " & intLoggedCompanyID & ", '" & Replace(strSChallan, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the class-level strSql, so a call here overwrites the text the save and delete methods
    ''' would log.
    ''' </summary>
    Public Function fnGetpartyAccounts() As DataTable
        Dim ds As New DataTable
        Dim dsDataSet As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "usp_GetPartyName " & intLoggedCompanyID
            dsDataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return dsDataSet.Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Backs stracCriteria, the fourth argument of the receipt statement procedure after the date
    ''' range and strCriteria.
    ''' </summary>
    Public Property AcCriteria() As String
        Get
            Return stracCriteria
        End Get
        Set(ByVal value As String)
            stracCriteria = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike most report methods here, the receipt statement call sends no company id.
    ''' </summary>
    Public Function fnGetReportSourceForReceiptStatement() As DataTable
        Dim ds As New DataTable
        Dim dsDataSet As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "USP_GetReportSourceReceiptStatement '" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "','" & Replace(stracCriteria, "'", "''") & "'"
            dsDataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return dsDataSet.Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sent through fnSqlNumber as the fifth argument of the challan report procedure.
    ''' </summary>
    Public Property BurningLoss() As Double
        Get
            Return dblBurningLoss
        End Get
        Set(ByVal value As Double)
            dblBurningLoss = value
        End Set
    End Property
    ''' <summary>
    ''' Backs strItem, which fngetReportSourceForChallanreport sends as its last quoted argument.
    ''' </summary>
    Public Property IM() As String
        Get
            Return strItem
        End Get
        Set(ByVal Value As String)
            strItem = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the whole DataSet of challan parties for the company, or Nothing on failure.
    ''' </summary>
    Public Function fngetPartyForChallanreport() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_getChallanPartyForreport " & intLoggedCompanyID
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Needs strACName, the date range, BurningLoss, strCriteria and IM set beforehand. The Output
    ''' variable is never used, since the result is returned directly.
    ''' </summary>
    Public Function fngetReportSourceForChallanreport() As DataSet
        Dim Output As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_getReportSourceforChallan " & intLoggedCompanyID & ",'" & Replace(strACName, "'", "''") & "'," & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & "," & fnSqlNumber(dblBurningLoss) & ",'" & Replace(strCriteria, "'", "''") & "','" & Replace(strItem, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Needs dtpSdate, dtpEDate and strCriteria set. The opening balance method below takes the
    ''' same arguments, so callers can fetch both for one period.
    ''' </summary>
    Public Function fnGetReportSourceForRG1() As DataTable
        Dim strSql As String = ""
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_GetReportSourceForRG1 " & intLoggedCompanyID & "," & _
                Format(dtpSdate, "yyyyMMdd") & "," & _
                Format(dtpEDate, "yyyyMMdd") & ",'" & _
                Replace(strCriteria, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sends the same company id, date range and criteria as fnGetReportSourceForRG1, to the
    ''' opening balance procedure.
    ''' </summary>
    Public Function fnGetOpBalForRG1() As DataTable
        Dim strSql As String = ""
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_GetOpBalForRG1  " & intLoggedCompanyID & "," & _
                Format(dtpSdate, "yyyyMMdd") & "," & _
                Format(dtpEDate, "yyyyMMdd") & ",'" & _
                Replace(strCriteria, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Built the same way as the RG1 report call, against the RG23_1 procedure.
    ''' </summary>
    Public Function fnGetReportSourceForRG23_1() As DataTable
        Dim strSql As String = ""
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_GetReportSourceForRG23_1 " & intLoggedCompanyID & "," & _
                Format(dtpSdate, "yyyyMMdd") & "," & _
                Format(dtpEDate, "yyyyMMdd") & ",'" & _
                Replace(strCriteria, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sends the same company id, date range and criteria as fnGetReportSourceForRG23_1, and
    ''' returns the first table or Nothing.
    ''' </summary>
    Public Function fnGetOpBalForRG23_1() As DataTable

        Dim strSql As String = ""
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_GetOpBalForRG23_1  " & intLoggedCompanyID & "," & _
                Format(dtpSdate, "yyyyMMdd") & "," & _
                Format(dtpEDate, "yyyyMMdd") & ",'" & _
                Replace(strCriteria, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
End Class
