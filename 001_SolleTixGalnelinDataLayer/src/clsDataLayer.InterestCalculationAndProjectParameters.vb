' Holds the inputs and runs the queries for the capital gain, interest calculation, project
' parameter and cash withdrawal/deposit features of clsDataLayer. Values are set through
' properties and shared fields, then each query method builds an EXECUTE string from them and runs
' it on the shared connection conn. Every method opens conn through fnAttachConnection when it is
' closed, and closes it again in Finally. The read methods return Nothing on any exception rather
' than throwing. fnSaveTransforIntCalc posts one voucher per row of InterestAcDt inside a single
' transaction, and it sets intDocID, which fnGetProjectParameter later reads.
Imports System.Data.SqlClient
Imports libDAAB
Imports libDAAB.SqlHelper

Imports system.windows.forms
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices.Marshal
Imports SolleTix.Galnelin.DataLayer.modDlErrorLog
Partial Public Class clsDataLayer
#Region " Capital Gain Summary Report "

    ''' <summary>
    ''' The Dcg_ properties and CapginTable only store and return their backing fields. The setters
    ''' do no checks, so negative amounts or an empty lot number are kept exactly as given.
    ''' </summary>
    Public Property Dcg_SoldDate() As Date
        Get
            Return Dcg_SoldDatedt
        End Get
        Set(ByVal value As Date)
            Dcg_SoldDatedt = value
        End Set
    End Property
    Public Property Dcg_Purrt() As Double
        Get
            Return dblDcg_Purrt
        End Get
        Set(ByVal value As Double)
            dblDcg_Purrt = value
        End Set
    End Property
    Public Property Dcg_Salert() As Double
        Get
            Return dblDcg_Salertdt
        End Get
        Set(ByVal value As Double)
            dblDcg_Salertdt = value
        End Set
    End Property
    Public Property Dcg_Puramt() As Double
        Get
            Return dblDcg_Puramt
        End Get
        Set(ByVal value As Double)
            dblDcg_Puramt = value
        End Set
    End Property
    Public Property Dcg_Saleamt() As Double
        Get
            Return dblDcg_Saleamt
        End Get
        Set(ByVal value As Double)
            dblDcg_Saleamt = value
        End Set
    End Property
    Public Property Dcg_CapGain() As Double
        Get
            Return dblDcg_CapGain
        End Get
        Set(ByVal value As Double)
            dblDcg_CapGain = value
        End Set
    End Property
    Public Property Dcg_LotNo() As String
        Get
            Return strDcg_LotNo
        End Get
        Set(ByVal value As String)
            strDcg_LotNo = value
        End Set
    End Property
    Public Property Dcg_ShTransNo() As String
        Get
            Return strDcg_ShTransNo
        End Get
        Set(ByVal value As String)
            strDcg_ShTransNo = value
        End Set
    End Property
    Public Property Dcg_AccountHead() As String
        Get
            Return strDcg_AccountHead
        End Get
        Set(ByVal value As String)
            strDcg_AccountHead = value
        End Set
    End Property
    Public Property CapginTable() As DataTable
        Get
            Return dtCapgain
        End Get
        Set(ByVal value As DataTable)
            dtCapgain = value
        End Set
    End Property


#End Region

#Region " Interest Calculation "
    ''' <summary>
    ''' Surcharge, cess and TDS percentages are Integers, so a fractional rate cannot be held. Only
    ''' fnGetReportSourceForInterestCalSumm sends them, as whole numbers concatenated into its
    ''' EXECUTE string.
    ''' </summary>
    Public Property SurcharPer() As Integer
        Get
            Return intSurcharPer
        End Get
        Set(ByVal value As Integer)
            intSurcharPer = value
        End Set
    End Property
    Public Property CessPer() As Integer
        Get
            Return intCessPer
        End Get
        Set(ByVal value As Integer)
            intCessPer = value
        End Set
    End Property
    Public Property TDSPer() As Integer
        Get
            Return intTDSPer
        End Get
        Set(ByVal value As Integer)
            intTDSPer = value
        End Set
    End Property
    Public Property DivideBy() As Integer
        Get
            Return intDivideBy
        End Get
        Set(ByVal value As Integer)
            intDivideBy = value
        End Set
    End Property
    ''' <summary>
    ''' dblInterest goes through fnSqlNumber into both interest report calls. Both reports also take
    ''' CalType as their final argument.
    ''' </summary>
    Public Property Interest() As Double
        Get
            Return dblInterest
        End Get
        Set(ByVal value As Double)
            dblInterest = value
        End Set
    End Property
    Public Property CalType() As Integer
        Get
            Return intCalType
        End Get
        Set(ByVal value As Integer)
            intCalType = value
        End Set
    End Property
    ''' <summary>
    ''' strInterestAc becomes strACName on every header and detail line that fnSaveTransforIntCalc
    ''' posts.
    ''' </summary>
    Public Property InterestAC() As String
        Get
            Return strInterestAc
        End Get
        Set(ByVal value As String)
            strInterestAc = value
        End Set
    End Property
    ''' <summary>
    ''' The TDS account is used as the paid-to head of the TDS detail line in fnSaveTransforIntCalc.
    ''' </summary>
    Public Property IntTDSAC() As String
        Get
            Return strIntTDSAc
        End Get
        Set(ByVal value As String)
            strIntTDSAc = value
        End Set
    End Property
    ''' <summary>
    ''' fnSaveTransforIntCalc walks this table. Each row must have the columns "a/c Head",
    ''' "Interest", "Net Interest" and "TDS Amount". If the table is Nothing, the first access
    ''' throws, and the save is logged, rolled back and returns False.
    ''' </summary>
    Public Property InterestAcDt() As DataTable
        Get
            Return dtInterestAC
        End Get
        Set(ByVal value As DataTable)
            dtInterestAC = value
        End Set
    End Property
    Public Property InterestAcDtforTDS() As DataTable
        Get
            Return dtIntACforTDS
        End Get
        Set(ByVal value As DataTable)
            dtIntACforTDS = value
        End Set
    End Property
    ''' <summary>
    ''' This one date, formatted yyyyMMdd, is the header date for every voucher posted in a single
    ''' save.
    ''' </summary>
    Public Property InterestDate() As Date
        Get
            Return dtpIntdate
        End Get
        Set(ByVal value As Date)
            dtpIntdate = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the summary report data, or Nothing on any error, so callers must test for Nothing
    ''' before binding.
    ''' </summary>
    Function fnGetReportSourceForInterestCalSumm() As DataSet
        Dim dsFirst As DataSet
        Dim mStrSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Arguments are positional and must match the procedure's parameter order. Dates use
            ' dd-MMM-yyyy with the invariant culture, so the month is an English three-letter
            ' abbreviation whatever the machine locale. Text values have their single quotes
            ' doubled, so a name containing an apostrophe stays inside its literal.
            mStrSql = "Execute USP_GetReportSourceForIntCalcSumm " & intLoggedCompanyID & ","
            mStrSql = mStrSql & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            mStrSql = mStrSql & "'" & Replace(strCriteria, "'", "''") & "',"
            mStrSql = mStrSql & "'" & Replace(strMemo, "'", "''") & "',"
            mStrSql = mStrSql & fnSqlNumber(dblInterest) & ",'" & Replace(strGroupName, "'", "''") & "'," & intTDSPer & "," & intSurcharPer & "," & intCessPer & "," & intCalType
            ' The DataSet is filled before Finally closes conn, so closing does not empty the
            ' result.
            dsFirst = SqlHelper.ExecuteDataset(conn, CommandType.Text, mStrSql)
            Return dsFirst
        Catch Ex As Exception
            dsFirst = Nothing
            Return dsFirst
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same argument pattern as the summary report, except that strACName takes the place of the
    ''' three percentages.
    ''' </summary>
    Function fnGetReportSourceStateInterestCalcLedger() As DataSet
        Dim dsfirst As DataSet
        Dim mstrSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            mstrSql = "Execute USP_GetReportSourceForIntCalcLedger " & intLoggedCompanyID & ","
            mstrSql = mstrSql & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            mstrSql = mstrSql & "'" & Replace(strCriteria, "'", "''") & "',"
            mstrSql = mstrSql & "'" & Replace(strMemo, "'", "''") & "',"
            mstrSql = mstrSql & fnSqlNumber(dblInterest) & ",'" & Replace(strGroupName, "'", "''") & "','" & Replace(strACName, "'", "''") & "'," & intCalType
            dsfirst = SqlHelper.ExecuteDataset(conn, CommandType.Text, mstrSql)
            Return dsfirst
        Catch ex As Exception
            dsfirst = Nothing
            Return dsfirst
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Only the logged company ID is sent. Nothing is returned on failure.
    ''' </summary>
    Function fnGetInterestAcforIntCalc() As DataSet
        Dim dsfirst As DataSet
        Dim mstrSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            mstrSql = "Execute USP_GetInterestACforIntCalc  " & intLoggedCompanyID & ""
            dsfirst = SqlHelper.ExecuteDataset(conn, CommandType.Text, mstrSql)
            Return dsfirst
        Catch ex As Exception
            dsfirst = Nothing
            Return dsfirst
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' For each row of dtInterestAC, saves a daybook header with Usp_CallSaveDayBookHdr, then
    ''' writes a net interest detail line and, if there is any TDS, a TDS detail line. All calls
    ''' share one transaction. It commits and returns True only when no header returned an ErrMsg.
    ''' Any exception is logged, the work is rolled back and the result is False.
    ''' </summary>
    Function fnSaveTransforIntCalc() As Boolean
        Dim mstrSql, strQuery As String
        Dim trnSave As SqlClient.SqlTransaction
        Dim dcmDeleteTrans As New SqlClient.SqlCommand
        Dim blnFooddtl As Boolean
        Dim mdtTrnDate As Date
        Dim mstrAccount As String
        Dim mstrChequeNo, mdtChqdate, mdtchqcldt As String
        Dim mdtPostDt As String
        Dim strEnroll As String
        Dim mstrGrTrnno As String
        Dim mblnAccountPayeeOnly As Boolean
        Dim strTran As String
        Dim temp As String
        Dim dblGrossInt As Double
        Dim dsTemp As DataSet
        Dim strAC As String
        strTran = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Every command below is run through trnSave, so a rollback undoes the headers and
            ' detail lines of all rows already processed.
            trnSave = conn.BeginTransaction("Daybook Transaction")
            ' intDocID is a shared field and stays 7 after this call, so a later
            ' fnGetProjectParameter reads the parameters for 7.
            intDocID = 7
            Dim CrType As String = "Cr"
            Dim DrType As String = "Dr"
            For i As Integer = 0 To dtInterestAC.Rows.Count - 1
                ' Clearing strTransNo means each row's header call is sent an empty number, not
                ' the number returned for the previous row.
                strTransNo = ""
                dblAmount = 0.0
                dblGrossInt = 0
                Dim drl As DataRow = dtInterestAC.Rows(i)
                ' strPaidTo and strACName are shared fields overwritten per row. After the save
                ' they keep the last row's values.
                strPaidTo = drl("a/c Head")
                strACName = strInterestAc
                dblAmount = drl("Interest")
                dblGrossInt = drl("Interest")
                drl = Nothing
                ' The header takes the absolute amount, while dblGrossInt keeps the sign to pick
                ' Cr or Dr. For example, an Interest of -250 gives a header amount of 250 and
                ' leads to the Cr branch.
                If dblAmount < 0 Then
                    dblAmount = -dblAmount
                End If
                Dim strTrnNo As String = strTransNo
                ' Bank, place, cheque, narration, memo, lock, user and similar fields come from
                ' shared state set before the call. Every row's header gets the same values.
                mstrSql = "Execute Usp_CallSaveDayBookHdr '" & Replace(strTransNo, "'", "''") & "', " & intDocID & ", '" & Format(dtpIntdate, "yyyyMMdd") & "', " & fnSqlNumber(dblAmount) & ", '" & Replace(strbankname, "'", "''") & "', '" & Replace(strPlace, "'", "''") & "', '" & Replace(strChequeNo, "'", "''") & "', "
                ' dtChqDate is a string. Empty text becomes SQL NULL; any other text is converted
                ' with CType, and text that cannot be read as a date throws, which rolls back the
                ' whole save.
                If dtChqDate = "" Then
                    mstrSql = mstrSql & "NULL,"
                Else
                    mstrSql = mstrSql & "'" & CType(dtChqDate, Date).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                End If
                If dtChqClDate = "" Then
                    mstrSql = mstrSql & "NULL,"
                Else
                    mstrSql = mstrSql & "'" & CType(dtChqClDate, Date).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                End If
                mstrSql = mstrSql & "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strPaidTo, "'", "''") & "', " & IIf(blnMemo = True, 1, 0) & ", '" & Replace(strAuditRemark, "'", "''") & "', '" & Replace(strACName, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", " & IIf(blnLock_Status = True, 1, 0) & ", " & IIf(blnIsSystemEntry = True, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "','" & Replace(strGrTransNo, "'", "''") & "'," & IIf(blnACPayeeOnly = False, 0, 1) & ",'" & Replace(strSupportDoc, "'", "''") & "' "
                mstrSql = mstrSql & ",'" & Replace(strServiceParty, "'", "''") & "'"

                ' The header call must return a first table whose first row has ErrMsg, Result and
                ' Number columns. A missing table or row throws and ends in a rollback.
                dsTemp = SqlHelper.ExecuteDataset(trnSave, CommandType.Text, mstrSql)
                ' StrMsg is set on every row, and the loop stops at the first header that returns
                ' an ErrMsg, so after the loop it holds that error or the last header's empty one.
                StrMsg = dsTemp.Tables(0).Rows(0).Item("ErrMsg").ToString
                If StrMsg <> "" Then Exit For
                ' intTrhID is overwritten on each row, so after the loop it holds the last saved
                ' header's Result.
                intTrhID = CInt(dsTemp.Tables(0).Rows(0).Item("Result"))
                ' A NULL Number becomes an empty string. That row then gets no detail lines, but
                ' its header stays in the transaction.
                strTransNo = CStr(IIf(IsDBNull(dsTemp.Tables(0).Rows(0).Item("Number")), "", dsTemp.Tables(0).Rows(0).Item("Number")))
                If strTransNo <> "" Then
                    ' The sign of the gross interest picks the side. Below 0, both lines are
                    ' posted as Cr; otherwise both are posted as Dr.
                    If dblGrossInt < 0 Then
                        ' Detail lines under the returned number are cleared through
                        ' USP_DeletePaymentEntryDtl before the new lines are inserted.
                        mstrSql = "USP_DeletePaymentEntryDtl  '" & Replace(strTran, "'", "''") & "'," & intLoggedCompanyID & ""
                        SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, mstrSql)

                        mstrSql = "USP_DeletePaymentEntryDtl  '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ""
                        SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, mstrSql)

                        strAC = ""
                        dblAmount = 0
                        ' The net line also uses the absolute value. For example, Interest -1000,
                        ' Net Interest -900 and TDS Amount -100 give a header of 1000, a Cr line
                        ' of 900 to the a/c head and a Cr line of 100 to the TDS account.
                        dblAmount = CDbl(dtInterestAC.Rows(i)("Net Interest"))
                        If dblAmount < 0 Then
                            dblAmount = -dblAmount
                        End If
                        ' The literal zeros, empty strings and Null after the company IDs fill the
                        ' remaining positional parameters, so adding a parameter means matching
                        ' that exact order.
                        mstrSql = "Usp_SavePaymentDtl  '" & Replace(strTransNo, "'", "''") & "', '" & CrType & "', "
                        mstrSql = mstrSql & fnSqlNumber(dblAmount) & ",'" & Replace(strPaidTo, "'", "''") & "','" & Replace(strACName, "'", "''") & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                        mstrSql = mstrSql & ", 0,0,0,0,'','', "
                        mstrSql = mstrSql & "Null"
                        mstrSql = mstrSql & ",'',0,0,0,0,0,'' "

                        SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, mstrSql)
                        strAC = ""
                        dblAmount = 0
                        Dim drtds As DataRow = dtInterestAC.Rows(i)
                        ' The TDS line is charged to IntTDSAC instead of the row's a/c head. The
                        ' next row resets strPaidTo from "a/c Head".
                        strPaidTo = strIntTDSAc
                        strACName = strInterestAc
                        dblAmount = drtds("TDS Amount")
                        drtds = Nothing
                        If dblAmount < 0 Then
                            dblAmount = -dblAmount
                        End If

                        ' A zero TDS amount writes no line; a negative one is first made positive.
                        If dblAmount <> 0 Then
                            mstrSql = "Usp_SavePaymentDtl  '" & Replace(strTransNo, "'", "''") & "', '" & CrType & "', "
                            mstrSql = mstrSql & fnSqlNumber(dblAmount) & ",'" & Replace(strPaidTo, "'", "''") & "','" & Replace(strACName, "'", "''") & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                            mstrSql = mstrSql & ", 0,0,0,0,'','', "
                            mstrSql = mstrSql & "Null"
                            mstrSql = mstrSql & ",'',0,0,0,0,0,'' "

                            SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, mstrSql)
                        End If
                    Else
                        ' This branch mirrors the Cr branch line for line, posting the same net
                        ' and TDS amounts as Dr when the gross interest is zero or positive.
                        mstrSql = "USP_DeletePaymentEntryDtl  '" & Replace(strTran, "'", "''") & "'," & intLoggedCompanyID & ""
                        SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, mstrSql)

                        mstrSql = "USP_DeletePaymentEntryDtl  '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ""
                        SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, mstrSql)

                        strAC = ""
                        dblAmount = 0
                        dblAmount = CDbl(dtInterestAC.Rows(i)("Net Interest"))
                        If dblAmount < 0 Then
                            dblAmount = -dblAmount
                        End If
                        mstrSql = "Usp_SavePaymentDtl  '" & Replace(strTransNo, "'", "''") & "', '" & DrType & "', "
                        mstrSql = mstrSql & fnSqlNumber(dblAmount) & ",'" & Replace(strPaidTo, "'", "''") & "','" & Replace(strACName, "'", "''") & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                        mstrSql = mstrSql & ", 0,0,0,0,'','', "
                        mstrSql = mstrSql & "Null"
                        mstrSql = mstrSql & ",'',0,0,0,0,0,'' "

                        SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, mstrSql)
                        strAC = ""
                        dblAmount = 0
                        Dim drtds As DataRow = dtInterestAC.Rows(i)
                        strPaidTo = strIntTDSAc
                        strACName = strInterestAc
                        dblAmount = drtds("TDS Amount")
                        drtds = Nothing
                        If dblAmount < 0 Then
                            dblAmount = -dblAmount
                        End If
                        If dblAmount <> 0 Then
                            mstrSql = "Usp_SavePaymentDtl  '" & Replace(strTransNo, "'", "''") & "', '" & DrType & "', "
                            mstrSql = mstrSql & fnSqlNumber(dblAmount) & ",'" & Replace(strPaidTo, "'", "''") & "','" & Replace(strACName, "'", "''") & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                            mstrSql = mstrSql & ", 0,0,0,0,'','', "
                            mstrSql = mstrSql & "Null"
                            mstrSql = mstrSql & ",'',0,0,0,0,0,'' "
                            SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, mstrSql)
                        End If
                    End If
                End If

            Next


            ' StrMsg is a shared field. With zero rows the loop never sets it, so the outcome
            ' depends on the value it already held. On rollback, strTransNo is cleared so no
            ' number from an undone voucher is left behind. On commit it keeps the last row's
            ' number.
            If StrMsg <> "" Then
                fnSaveTransforIntCalc = False
                trnSave.Rollback()
                strTransNo = ""
            Else
                fnSaveTransforIntCalc = True
                trnSave.Commit()
            End If
        Catch ex As Exception
            ' mstrSql holds the most recently built statement, so the log shows the SQL in
            ' progress when the exception occurred.
            FnLogDlError(ex, mstrSql, "clsDataLayer.fnSaveTransforIntCalc")
            ' trnSave is still Nothing when opening the connection or beginning the transaction
            ' failed, so there is then nothing to roll back.
            If trnSave IsNot Nothing Then trnSave.Rollback()
            fnSaveTransforIntCalc = False
        Finally
            conn.Close()
        End Try
        ' Dispose runs after Finally has closed conn, on both the success and failure paths.
        If trnSave IsNot Nothing Then trnSave.Dispose()
    End Function
#End Region

#Region "Cash Withdrwal & Deposit Report"
    ''' <summary>
    ''' Returns the first table from usp_SelectDocumentS, or Nothing if the query or table access
    ''' fails.
    ''' </summary>
    Function fnGetDocumentName() As DataTable
        Dim dtDocN As New DataTable
        Dim dsDocn As New DataSet
        Dim mstrCommand As String

        Try
            mstrCommand = "Execute usp_SelectDocumentS "
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dsDocn = SqlHelper.ExecuteDataset(conn, CommandType.Text, mstrCommand)
            dtDocN = dsDocn.Tables(0)
            Return dtDocN
        Catch ex As Exception
            dtDocN = Nothing
            Return dtDocN
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the voucher option flags for the current intDocID from the first returned row. If
    ''' there is no row, a NULL value or a failed conversion, every flag is set to False, including
    ''' blnNarrCoPeriodWise, which the success path never sets.
    ''' </summary>
    Sub fnGetProjectParameter()
        Dim dtGetProjParam As New DataTable
        Dim dsProjParam As New DataSet
        Dim strSQL As String = ""

        Try
            strSQL = "Execute Usp_GetProjParam " & intDocID

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dsProjParam = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
            ' conn is closed here and again in Finally. Closing an already closed SqlConnection
            ' does nothing, so the second close is harmless.
            conn.Close()
            Dim dr As DataRow = dsProjParam.Tables(0).Rows(0)
            ' Each column is converted implicitly to Boolean, so a DBNull throws. The catch then
            ' resets all flags, including any set by earlier lines.
            blnNarr = dr("Narr")
            blnComNarr = dr("Common_Narr")
            blnPostDated = dr("Post_Dated")
            blnCrDr = dr("CrDr_ToBy")
            blnWarnNegBal = dr("Warn_On_Neg")
            blnNetAmtFirstInput = dr("NetAmt_FirstInput")
            blnShowCurbal = dr("Show_CurrentBal")
            blnPrintVoucher = dr("Print_Voucher")
            dr = Nothing

        Catch ex As Exception
            blnNarr = False
            blnComNarr = False
            blnNarrCoPeriodWise = False
            blnPostDated = False
            blnCrDr = False
            blnWarnNegBal = False
            blnNetAmtFirstInput = False
            blnShowCurbal = False
            blnPrintVoucher = False
        Finally
            conn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the first table of all project parameters, or Nothing on error. The command text has
    ''' no EXECUTE, which T-SQL accepts because the procedure name is the first statement in the
    ''' batch.
    ''' </summary>
    Function fnGetAllProjectParameters() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSelect As String = " Usp_GetAllProjParam "
            fnGetAllProjectParameters = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSelect).Tables(0)
        Catch ex As Exception
            fnGetAllProjectParameters = Nothing
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' These properties expose the flags loaded by fnGetProjectParameter. Setting one changes only
    ''' the in-memory value, not the stored parameter.
    ''' </summary>
    Public Property ShowCurrentbalance() As Boolean
        Get
            Return blnShowCurbal
        End Get
        Set(ByVal value As Boolean)
            blnShowCurbal = value
        End Set
    End Property

    Public Property NetAmtFirstInput() As Boolean
        Get
            Return blnNetAmtFirstInput
        End Get
        Set(ByVal value As Boolean)
            blnNetAmtFirstInput = value
        End Set
    End Property

    Public Property WarnOnNegativeBalance() As Boolean
        Get
            Return blnWarnNegBal
        End Get
        Set(ByVal value As Boolean)
            blnWarnNegBal = value
        End Set
    End Property

    Public Property CrDr() As Boolean
        Get
            Return blnCrDr
        End Get
        Set(ByVal value As Boolean)
            blnCrDr = value
        End Set
    End Property

    Public Property PostDatedEntries() As Boolean
        Get
            Return blnPostDated
        End Get
        Set(ByVal value As Boolean)
            blnPostDated = value
        End Set
    End Property

    Public Property NarrCoPeriodWise() As Boolean
        Get
            Return blnNarrCoPeriodWise
        End Get
        Set(ByVal value As Boolean)
            blnNarrCoPeriodWise = value
        End Set
    End Property

    Public Property ComNarr() As Boolean
        Get
            Return blnComNarr
        End Get
        Set(ByVal value As Boolean)
            blnComNarr = value
        End Set
    End Property

    Public Property Narr() As Boolean
        Get
            Return blnNarr
        End Get
        Set(ByVal value As Boolean)

            blnNarr = value
        End Set
    End Property
    ''' <summary>
    ''' Withdrawals and Deposit are only read when fnGetReportSourceForCashWithdrawDeposit picks
    ''' strType.
    ''' </summary>
    Public Property Withdrawals() As Boolean
        Get
            Return blnWithdrawals
        End Get
        Set(ByVal value As Boolean)
            blnWithdrawals = value
        End Set
    End Property

    Public Property Deposit() As Boolean
        Get
            Return blnDeposit
        End Get
        Set(ByVal value As Boolean)
            blnDeposit = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the cash withdrawal or deposit report for the date range and strCriteria, or Nothing
    ''' on error.
    ''' </summary>
    Function fnGetReportSourceForCashWithdrawDeposit() As DataSet
        Dim dsCash As DataSet
        Dim mstrSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Withdrawals wins when both flags are True, giving "C". When neither is True, strType
            ' keeps whatever value it already held.
            If blnWithdrawals = True Then
                strType = "C"
            ElseIf blnDeposit = True Then
                strType = "D"
            End If
            mstrSql = "EXECUTE USP_GetReportSourceForCashWithdrawalsDeposit '" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strType, "'", "''") & "', '" & Replace(strCriteria, "'", "''") & "'"
            dsCash = SqlHelper.ExecuteDataset(conn, CommandType.Text, mstrSql)
            Return dsCash
        Catch ex As Exception
            dsCash = Nothing
            Return dsCash
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' strType is a shared field, so this call uses whatever type was last set, including the one
    ''' chosen by the cash report. Nothing is returned on failure.
    ''' </summary>
    Function fnGetBankAccountForAllPerson() As DataSet
        Dim dsBankAcForAllperson As DataSet
        Dim mstrSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            mstrSql = "Execute [Usp_GetBankAccountsForAllPerson] '" & Replace(strType, "'", "''") & "'"
            dsBankAcForAllperson = SqlHelper.ExecuteDataset(conn, CommandType.Text, mstrSql)
            Return dsBankAcForAllperson
        Catch ex As Exception
            dsBankAcForAllperson = Nothing
            Return dsBankAcForAllperson
        Finally
            conn.Close()
        End Try

    End Function


#End Region

End Class
