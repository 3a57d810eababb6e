' Saves capital-gain journal entries for a sold script and reads holding, trial-balance, script
' and report-set data for the same data-layer class. fnSaveCapgainEntry runs entirely on the
' caller's SqlTransaction. The other methods open the shared conn through fnAttachConnection when
' it is closed, and close it again in Finally. Every call is sent as a text command with single
' quotes doubled, and results or inputs pass through class fields such as strSql, StrMsg,
' strCriteria, intId and dtRSD. Because of this, the properties and fields a method reads must be
' set before it is called.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports libDAAB

Partial Public Class clsDataLayer

    ''' <summary>
    ''' Works from a trade row and a gain/loss table. For each sold lot of the script, it checks the
    ''' account, inserts a daybook capital-gain line and, the first time an account is met, writes a
    ''' type 7 header and a payment detail for that account's net gain or loss. It returns False at
    ''' the first error message the database reports, and True when dtShh_GainLoss is Nothing, in
    ''' which case nothing is written.
    ''' </summary>
    Public Function fnSaveCapgainEntry(transSave As SqlTransaction, ByVal drEntry As DataRow, dtShh_GainLoss As DataTable, strInvest As String) As Boolean
        Dim strScriptName As String = ""
        Dim strAccountHead As String
        Dim dblRate As Decimal = Nothing
        Try

            With drEntry
                Dim ds As DataSet
                strScriptName = .Item("Trd_ScriptName")
                ' The second assignment overwrites the first, so strScriptName holds Trd_TransNo,
                ' and that is what the daybook insert and the header receive.
                strScriptName = .Item("Trd_TransNo")
                strAccountHead = Replace(.Item("Trd_ScriptName"), "'", "''")
                dblRate = .Item("Trd_Rate")
                ' dtTransDate is a class-level field, so the trade date stays set on the instance
                ' after this call.
                dtTransDate = .Item("Trade_TransDt")
                Dim dblSaleAmt As Double
                Dim dblSaleRate As Double
                Dim dblGain As Double
                Dim strServiceParty As String = ""
                If Not dtShh_GainLoss Is Nothing Then
                    dtShh_GainLoss.DefaultView.RowFilter = ""
                    ' Only this script's rows that have a positive sales quantity are kept. The
                    ' script name is quote-escaped because it is embedded inside the filter
                    ' literal.
                    dtShh_GainLoss.DefaultView.RowFilter = "Script ='" & strAccountHead & "' and [Sales No.(s)] > 0"

                    ' Reset on each call so that account tracking starts empty for this trade.
                    strOrgLotHead = ""
                    Dim dblSalesQty As Double
                    For Each dr As DataRow In dtShh_GainLoss.DefaultView.ToTable.Rows
                        ' dblSaleAmt multiplies the lot's Rate by its quantity, while dblSaleRate
                        ' multiplies the trade's Trd_Rate by the same quantity. For example, Rate
                        ' 100, 5 sold and Trd_Rate 120 give 500 and 600.
                        dblSaleAmt = Math.Round(dr.Item("Rate") * dr.Item("Sales No.(s)"), 2)
                        dblSaleRate = Math.Round(dblRate * dr.Item("Sales No.(s)"), 2)
                        dblGain = Math.Round(dr.Item("Gain/Loss"), 2)
                        dblSalesQty = dr.Item("Sales No.(s)")
                        strServiceParty = Replace(dr.Item("Account"), "'", "''")

                        ' An empty scalar result means the account passed the check. Any text is
                        ' treated as an error and stops the save, and earlier statements stay in
                        ' transSave for the caller to handle.
                        strSql = "Execute usp_chkIsExistInAccount '" & strServiceParty & "', " & intLoggedCompanyID
                        StrMsg = libDAAB.SqlHelper.ExecuteScalar(transSave, CommandType.Text, strSql)
                        If StrMsg <> "" Then
                            Return False
                        End If
                        ' Dates are sent as yyyyMMdd and numbers go through fnSqlNumber. The lot's
                        ' own TransNo and the trade's strScriptName are both passed.
                        strSql = "Execute Usp_InsertDaybook_CapGain '" & Replace(dr.Item("Script"), "'", "''") & "', " & fnSqlNumber(dblSalesQty) & ", '" & Format(dr.Item("Deal Date"), "yyyyMMdd") & "', '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(dr.Item("Rate")) & ", " & fnSqlNumber(dblRate) & ", " & fnSqlNumber(dblSaleAmt) & ", " & fnSqlNumber(dblSaleRate) & ", " & fnSqlNumber(dblGain) & ", '" & Replace(dr.Item("TransNo").ToString, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", '" & Replace(strScriptName, "'", "''") & "','" & strServiceParty & "'"
                        libDAAB.SqlHelper.ExecuteNonQuery(transSave, CommandType.Text, strSql)

                        Dim strPrvScript As String = ""
                        ' strOrgLotHead is the concatenation of accounts already handled, each
                        ' between tabs, so the header and payment are written once per account
                        ' even when it holds several lots.
                        If strOrgLotHead.Contains(vbTab & strServiceParty & vbTab) = False Then
                            ' A copy of the already filtered rows, so the sum and narrative below
                            ' cover only this script's sold lots.
                            Dim dtAcJrnl As DataTable = dtShh_GainLoss.DefaultView.ToTable
                            ' Net gain/loss for the account across its lots, with 0 when Compute
                            ' returns DBNull. For example, lots of 50 and -20 give 30.
                            Dim dblGainLoss As Double = IIf(IsDBNull(dtAcJrnl.Compute("sum([Gain/Loss])", "Account='" & strServiceParty & "'")), 0, dtAcJrnl.Compute("sum([Gain/Loss])", "Account='" & strServiceParty & "'"))
                            ' Iterating the default view applies this filter, so the narrative
                            ' below is built only from this account's rows.
                            dtAcJrnl.DefaultView.RowFilter = "Account='" & strServiceParty & "'"
                            ' Builds a narrative such as "ABC Qty: 5 Pur Rate: 100 Sale Rate:
                            ' 120," for each lot, concatenated in view order.
                            For Each drow As DataRowView In dtAcJrnl.DefaultView
                                strPrvScript += drow("Script")
                                strPrvScript += " Qty: " & Math.Round(drow("sales No.(s)"), 2)
                                strPrvScript += " Pur Rate: " & Math.Round(drow("Rate"), 2)
                                ' Avoids dividing by zero, using Sales Amount directly when the
                                ' quantity is 0.
                                If drow("sales No.(s)") = 0 Then
                                    strPrvScript += " Sale Rate: " & Math.Round(drow("Sales Amount"), 2) & ","
                                Else
                                    ' Per-unit sale rate. For example, Sales Amount 600 over 5
                                    ' gives 120.
                                    strPrvScript += " Sale Rate: " & Math.Round(drow("Sales Amount") / drow("sales No.(s)"), 2) & ","
                                End If
                            Next
                            ' Drops the trailing comma left by the last lot.
                            If strPrvScript.Length > 0 Then strPrvScript = strPrvScript.Substring(0, strPrvScript.Length - 1)
                            ' Passed empty. The number used for the payment detail is the one the
                            ' procedure returns in Number.
                            Dim strTransNo As String = ""
                            ' The header carries the absolute amount. The sign is expressed only
                            ' through the C/D flag of the payment detail.
                            strSql = "Execute Usp_CallSaveDayBookHdr '" & Replace(strTransNo, "'", "''") & "', 7, '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(Math.Abs(dblGainLoss)) & ", '" & Replace(strbankname, "'", "''") & "', '" & Replace(strPlace, "'", "''") & "', '" & Replace(strChequeNo, "'", "''") & "', "
                            strSql = strSql & "NULL,"
                            strSql = strSql & "NULL,"
                            strSql = strSql & "'" & Replace(strPrvScript, "'", "''") & "', '" & Replace(strPaidTo, "'", "''") & "', " & IIf(blnMemo, 1, 0) & ", '" & Replace(strAuditRemark, "'", "''") & "', '" & Replace(strInvest, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", 0, 1, '" & Replace(strUserID, "'", "''") & "','" & Replace(strScriptName, "'", "''") & "',0,'" & Replace(strSupportDoc, "'", "''") & "' "
                            ' Me.strServiceParty is the class field, not the local account name
                            ' used elsewhere in this loop.
                            strSql = strSql & ",'" & Replace(Me.strServiceParty, "'", "''") & "'"

                            ds = libDAAB.SqlHelper.ExecuteDataset(transSave, CommandType.Text, strSql)
                            ' The first row of the result carries ErrMsg, the header id (stored in
                            ' the field intTrhID) and the assigned Number.
                            StrMsg = ds.Tables(0).Rows(0).Item("ErrMsg").ToString
                            intTrhID = ds.Tables(0).Rows(0).Item("Result")
                            strTransNo = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("Number")) = True, "", ds.Tables(0).Rows(0).Item("Number"))
                            If StrMsg <> "" Then
                                Return False
                            End If
                            ' A positive net gives "C". Zero or a loss gives "D", with the amount
                            ' made positive by Math.Abs.
                            strSql = "Usp_SavePaymentDtl  '" & Replace(strTransNo, "'", "''") & "', '" & IIf(dblGainLoss > 0, "C", "D") & "',"
                            strSql = strSql & fnSqlNumber(Math.Abs(dblGainLoss)) & ",'" & strServiceParty & "','" & Replace(strInvest, "'", "''") & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId
                            strSql = strSql & ", 0,0,0,0,'','', "
                            strSql = strSql & "Null"
                            strSql = strSql + ",'',0,0,0,0,0,'' "

                            libDAAB.SqlHelper.ExecuteNonQuery(transSave, CommandType.Text, strSql)

                        End If
                        ' The account is appended between tabs after every lot, so the header
                        ' block above runs once per account. For example, a second lot of the same
                        ' account finds its tab-wrapped name and is skipped.
                        strOrgLotHead = strOrgLotHead + vbTab + strServiceParty + vbTab
                    Next
                End If
            End With
            Return True
        Catch ex As Exception
            ' Exceptions go back to the caller, which owns transSave.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the first result table of usp_getMappedScript for the broker, or Nothing if the call
    ''' fails.
    ''' </summary>
    Public Function fnGetScriptMappingForBroker(ByVal broker As String) As DataTable
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then

                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute usp_getMappedScript  '" & Replace(broker, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()

        End Try
        ' Reached only when no exception occurred, after Finally has closed conn.
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Runs Usp_GetScriptList without arguments and returns its first table, or Nothing on failure.
    ''' </summary>
    Public Function fnGetScriptList(broker As String) As DataTable
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then

                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute  Usp_GetScriptList   "
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Uses the class field strCriteria as the filter. Because the Catch is empty, a failure makes
    ''' the function return Nothing by default.
    ''' </summary>
    Public Function fnGetTotalHoldingRepForMismatcheDBalancesOp() As DataTable
        Dim mySql As String
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            mySql = "Exec  Usp_getOpScriptSumForTotalHold  '" & Replace(strCriteria, "'", "''") & "',0"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, mySql)
            Return ds.Tables(0)

        Catch ex As Exception

        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sends the dtpSdate–dtpEDate range formatted with the invariant culture, so month names stay
    ''' in English whatever the machine locale.
    ''' </summary>
    Public Function fnGetTotalHoldingRepForMismatcheDBalancesAsOn() As DataTable
        Dim mySql As String

        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            mySql = "Exec Usp_getScriptSumForTotalHold  '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "',0 "
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, mySql)
            Return ds.Tables(0)
        Catch ex As Exception

        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sets the shared strMemo to "E" and returns the third result set (index 2) of the
    ''' trial-balance procedure for dtAsOnDate, or Nothing on failure.
    ''' </summary>
    Public Function fnGetReportSourceForLedgerGroupByLedgerHeadForMismatchBal() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then

                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim ds As DataSet
            strMemo = "E"
            strQry = "Usp_MakeCoTrialBalanceForTrialBal " & intLoggedCompanyID & ","
            strQry = strQry & "'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',0,'" & strMemo & "','" & Replace(strCriteria, "'", "''") & "'"

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)
            Return ds.Tables(2)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the whole dataset from Usp_Repair. An exception is swallowed and Nothing is
    ''' returned.
    ''' </summary>
    Public Function fnGetRepairReports() As DataSet
        Dim mySql As String

        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            mySql = "Exec Usp_Repair"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, mySql)
            Return ds
        Catch ex As Exception

        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Read by fnGetReportSetHdr and fnSaveReportSetDtl to choose the report set.
    ''' </summary>
    Public Property MenuTag() As String
        Get
            Return strMenuTag
        End Get
        Set(ByVal Value As String)
            strMenuTag = Value
        End Set
    End Property

    Public Property Instance() As String
        Get
            Return strInstance
        End Get
        Set(ByVal Value As String)
            strInstance = Value
        End Set
    End Property

    ''' <summary>
    ''' Detail rows for fnSaveReportSetDtl. Each row must have Control, Value, StartDate, EndDate
    ''' and Order columns.
    ''' </summary>
    Public Property RSD() As DataTable
        Get
            Return dtRSD
        End Get
        Set(ByVal Value As DataTable)
            dtRSD = Value
        End Set
    End Property

    Public Property Mapping() As DataTable
        Get
            Return dtMapping
        End Get
        Set(ByVal Value As DataTable)
            dtMapping = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the report-set header rows for the current MenuTag, or Nothing if the query fails.
    ''' </summary>
    Public Function fnGetReportSetHdr() As DataTable
        Dim mySql As String
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            mySql = "Exec  Usp_getReportSet_hdr '" & Replace(strMenuTag, "'", "''") & "'"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, mySql)
            Return ds.Tables(0)

        Catch ex As Exception

        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' With intId 0 it inserts a header and stores the returned id in intId, so a later save
    ''' updates instead. Otherwise it updates the header. In both cases it deletes all detail rows
    ''' and rewrites them from RSD, returning False on any exception.
    ''' </summary>
    Public Function fnSaveReportSetDtl() As Boolean
        Dim blnResult As Boolean = True
        Try
            Dim intResult As Integer
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            If intId = 0 Then
                strSql = "Execute Usp_InsertReportSet_Hdr '" & Replace(strName, "'", "''") & "', '" & Replace(strMenuTag, "'", "''") & "', '" & Replace(strInstance, "'", "''") & "', '" & Replace(strUserID, "'", "''") & "'"
                intResult = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
                intId = intResult

            Else
                strSql = "Execute Usp_UpdateReportSet_Hdr " & intId & ",'" & Replace(strName, "'", "''") & "', '" & Replace(strMenuTag, "'", "''") & "', '" & Replace(strInstance, "'", "''") & "', '" & Replace(strUserID, "'", "''") & "'"
                libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            End If
            strSql = "Execute Usp_DeleteReportSet_Dtl " & intId
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

            ' With no RSD the header is saved and its details are left cleared. Finally still
            ' closes the connection.
            If RSD Is Nothing Then
                Return True
            End If

            strSql = ""
            Dim strControl As String
            Dim strValue As String
            Dim blnStartDate As Boolean
            Dim blnEndDate As Boolean
            Dim intOrder As Integer
            For Each dr As DataRow In dtRSD.Rows
                strControl = dr.Item("Control")
                strValue = dr.Item("Value")
                blnStartDate = dr.Item("StartDate")
                blnEndDate = dr.Item("EndDate")
                intOrder = dr.Item("Order")
                ' Each row becomes its own Execute line joined by vbCrLf, so two rows give two
                ' statements sent in one command.
                strSql = strSql & "Execute Usp_InsertReportSet_Dtl " & intId & ", '" & Replace(strControl, "'", "''") & "','" & Replace(strValue, "'", "''") & "', " & IIf(blnStartDate, 1, 0) & ", " & IIf(blnEndDate, 1, 0) & "," & intOrder & "" & vbCrLf

            Next
            ' An empty RSD table builds no text, so nothing is sent.
            If strSql <> "" Then
                libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            End If
        Catch ex As Exception
            blnResult = False
        Finally
            conn.Close()
        End Try
        Return blnResult
    End Function
End Class
