Option Explicit On

Imports LibDLBO.PersonalpackBO
Imports libDAAB.SqlHelper
Imports System
Imports System.Data
Imports System.Data.SqlClient.SqlDbType
Imports System.Data.SqlClient
Imports LibDLBO.CommonBO
Imports System.Windows
Imports LibDLBO.IncomeBO
Imports LibDLBO.MFBO
Imports LibDLBO.MFBO.DataComparision
Imports LibDLBO.MFBO.WorkingDatabases
Imports LibDLBO.MFBO.DBFUnity
Imports LibMessages.Message
Imports System.Security.Cryptography
Imports System.Web
Imports LibDLBO.Bhavcopy
Imports libMessages


Partial Public Class clsDataLayer

    '******MarketRate
    '*******


    Public Function fnUpdateMarketRate() As String
        ' Holds the code that goes into both procedure calls; a DBNull "BSE Code" becomes an empty
        ' string, so that row's stored code is set to empty rather than the row being skipped.
        Dim strBSECode As String = ""
        Dim cmdmarketrate As New SqlClient.SqlCommand
        ' Holds the most recent command text so the catch block can log the statement that failed.
        Dim strsqlCmd As String
        ' The function returns this value: an empty string when every row commits, or "Failed"
        ' after any error and rollback.
        Dim strMarketRate As String = ""
        ' Starts as Nothing so the catch block can tell whether a transaction was ever begun
        ' before it tries to roll back.
        Dim trnMarketRate As SqlTransaction = Nothing
        Try
            ' A state of 0 is ConnectionState.Closed, so a connection that is already open is
            ' reused as it is.
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' One transaction covers every row of dtMarketRateDetails, so either every rate and
            ' code update commits or none does.
            trnMarketRate = conn.BeginTransaction()
            With dtMarketRateDetails
                For intRows As Integer = 0 To dtMarketRateDetails.Rows.Count - 1
                    If Not IsDBNull(dtMarketRateDetails.Rows(intRows).Item("BSE Code")) Then
                        strBSECode = dtMarketRateDetails.Rows(intRows).Item("BSE Code")
                    Else
                        strBSECode = ""
                    End If

                    ' Reading SMrdId into an Integer means a DBNull or non-numeric id throws here,
                    ' which rolls back the updates already made for earlier rows.
                    Dim intSmrdId As Integer
                    intSmrdId = dtMarketRateDetails.Rows(intRows).Item("SMrdId")
                    With .Rows(intRows)
                        ' Only a positive rate is written. A row with a rate of 0 or less still
                        ' gets its BSE code updated below, so its code changes while its stored
                        ' rate stays as it was.
                        If .Item("Mrd_Rate") > 0 Then
                            ' The rate date is formatted as eight digits, year then month then
                            ' day, and passed unquoted as a number. The script name and BSE code
                            ' have single quotes doubled so they stay inside their literals.
                            strsqlCmd = "Usp_UpdateMarketRateForScript  " & Format(dtpratedate, "yyyyMMdd") & ", '" & Replace(.Item("Mrd_ScriptName"), "'", "''") & "', " & fnSqlNumber(.Item("Mrd_Rate")) & ",'" & Replace(strBSECode, "'", "''") & "', " & .Item("SMrdId") & "  "
                            SqlHelper.ExecuteNonQuery(trnMarketRate, CommandType.Text, strsqlCmd)
                        End If
                        ' This runs for every row, whether or not the rate above was written.
                        strsqlCmd = "Usp_UpdateBSECodeFromMarketRate  '" & Replace(strBSECode, "'", "''") & "', " & .Item("SMrdId") & "  "
                        SqlHelper.ExecuteNonQuery(trnMarketRate, CommandType.Text, strsqlCmd)
                    End With

                Next
            End With
            ' Reached only after every row has been sent without an exception.
            trnMarketRate.Commit()
        Catch ex As Exception
            FnLogDlError(ex, strsqlCmd, "clsDataLayer.fnUpdateMarketRate")
            If trnMarketRate IsNot Nothing Then
                ' A failing rollback is swallowed, so the caller still gets "Failed" and the
                ' connection is still closed in Finally.
                Try : trnMarketRate.Rollback() : Catch : End Try
            End If
            strMarketRate = "Failed"
        Finally
            conn.Close()
        End Try
        Return strMarketRate
    End Function

    ''' <summary>
    ''' Gets the rate source table, filtered by blnShowourscript. Returns Nothing on any error, so
    ''' callers must tell Nothing apart from an empty table.
    ''' </summary>
    Public Function fnGetRate() As DataTable
        Dim dtMarketRate As New DataTable
        Dim dsMarketrate As New DataSet

        Try


            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The Boolean is sent as 1 or 0.
            Dim strCommand As String = "Execute Usp_GetMarketRateFromScriptandShrHdr " & IIf(blnShowourscript = True, 1, 0) & " "
            dsMarketrate = SqlHelper.ExecuteDataset(conn, CommandType.Text, strCommand)
            dtMarketRate = dsMarketrate.Tables(0)

        Catch ex As Exception
            dtMarketRate = Nothing
        Finally
            conn.Close()
        End Try
        Return dtMarketRate
    End Function

    ''' <summary>
    ''' Like fnGetRate, but it also passes dtpratedate, so the rows come for that one rate date.
    ''' </summary>
    Public Function fnGetRateForEntryModule() As DataTable
        Dim dtMarketRate As New DataTable
        Dim dsMarketrate As New DataSet

        Try


            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The date goes after the 1/0 flag as an eight-digit number in year-month-day order,
            ' matching the format fnUpdateMarketRate uses.
            Dim strCommand As String = "Execute Usp_GetMarketRateForEntryModule " & IIf(blnShowourscript = True, 1, 0) & "," & Format(dtpratedate, "yyyyMMdd") & " "
            dsMarketrate = SqlHelper.ExecuteDataset(conn, CommandType.Text, strCommand)
            dtMarketRate = dsMarketrate.Tables(0)

        Catch ex As Exception
            dtMarketRate = Nothing
        Finally
            conn.Close()
        End Try
        Return dtMarketRate
    End Function

    ''' <summary>
    ''' intdays is the only argument fnGetDateFromMark_Rt_Hdr sends, so set it before calling that
    ''' method.
    ''' </summary>
    Public Property Days() As Integer
        Get
            Return intdays
        End Get
        Set(ByVal value As Integer)
            intdays = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as the third argument by both market rate analysis methods, with its single quotes
    ''' doubled.
    ''' </summary>
    Public Property MarketRateReportType() As String
        Get
            Return strMarketRateReportType
        End Get
        Set(ByVal value As String)
            strMarketRateReportType = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the analysis for the rate date from dtpratedate, the class criteria and the report
    ''' type. Any error yields Nothing rather than an exception.
    ''' </summary>
    Public Function fnGetMakRateRepForAll() As DataTable
        Dim dtMarketRate As New DataTable
        Dim dsMarketrate As New DataSet

        Try


            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strCommand As String = "Execute Usp_GetDatasourceforMarketRateAnalysis " & Format(dtpratedate, "yyyyMMdd") & ", '" & Replace(strCriteria, "'", "''") & "','" & Replace(strMarketRateReportType, "'", "''") & "'"
            dsMarketrate = SqlHelper.ExecuteDataset(conn, CommandType.Text, strCommand)
            dtMarketRate = dsMarketrate.Tables(0)

        Catch ex As Exception
            dtMarketRate = Nothing
        Finally
            conn.Close()
        End Try
        Return dtMarketRate
    End Function

    ''' <summary>
    ''' Same arguments and order as fnGetMakRateRepForAll; only the procedure name differs.
    ''' </summary>
    Public Function fnGetMarketRateRepForOnlyOurScripts() As DataTable
        Dim dtMarketRate As New DataTable
        Dim dsMarketrate As New DataSet

        Try


            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strCommand As String = "Execute Usp_GetDatasourceforMRtAnlOurScripts " & Format(dtpratedate, "yyyyMMdd") & " ,'" & Replace(strCriteria, "'", "''") & "','" & Replace(strMarketRateReportType, "'", "''") & "'"
            dsMarketrate = SqlHelper.ExecuteDataset(conn, CommandType.Text, strCommand)
            dtMarketRate = dsMarketrate.Tables(0)

        Catch ex As Exception
            dtMarketRate = Nothing
        Finally
            conn.Close()
        End Try
        Return dtMarketRate
    End Function

    Public Function fnGetDateFromMark_Rt_Hdr() As DataTable
        Dim dtMarketRate As New DataTable
        Dim dsMarketrate As New DataSet

        Try


            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' intdays is concatenated as a bare integer, so a negative value is sent as written,
            ' for example -5.
            Dim strCommand As String = "Execute Usp_GetDateFromMark_Rt_Hdr " & intdays & " "
            dsMarketrate = SqlHelper.ExecuteDataset(conn, CommandType.Text, strCommand)
            dtMarketRate = dsMarketrate.Tables(0)

        Catch ex As Exception
            dtMarketRate = Nothing
        Finally
            conn.Close()
        End Try
        Return dtMarketRate
    End Function
    '///////////////Lot wise
    Public Property Lotwise() As Boolean
        Get
            Return blnLotwise
        End Get
        Set(ByVal value As Boolean)
            blnLotwise = value
        End Set
    End Property

    Public Property Summ() As Integer
        Get
            Return intSummary
        End Get
        Set(ByVal value As Integer)
            intSummary = value
        End Set
    End Property
    Public Property RepType() As Integer
        Get
            Return intRepType
        End Get
        Set(ByVal value As Integer)
            intRepType = value
        End Set
    End Property

    Public Property HoldingType() As Integer
        Get
            Return intHoldingType
        End Get
        Set(ByVal value As Integer)
            intHoldingType = value
        End Set
    End Property

    ''' <summary>
    ''' blnOp chooses the opening-balance procedures in the holding report methods below, and those
    ''' calls send no start or end date.
    ''' </summary>
    Public Property OpeningData() As Boolean
        Get
            Return blnOp
        End Get
        Set(ByVal value As Boolean)
            blnOp = value
        End Set
    End Property

    Public Property InvAbove() As Double
        Get
            Return dlbinvabove
        End Get
        Set(ByVal value As Double)
            dlbinvabove = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike most methods here, errors are rethrown, not turned into Nothing. The caller gets a
    ''' plain Exception that carries only the original message.
    ''' </summary>
    Public Function fnGetHoldingLots(ByVal TransActiondate As Date, ByVal strCritaria As String, ByVal strCritaria1 As String) As DataSet
        Try

            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' This writes the class field strSql, not a local, so the field keeps this statement
            ' after the call returns.
            strSql = "Execute Usp_getHoldingLotForScript " & Format(TransActiondate, "yyyyMMdd") & ",'" & Replace(strCritaria, "'", "''") & "','" & Replace(strCritaria1, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Takes the same three inputs as fnGetHoldingLots and throws the same way, but calls the
    ''' summary procedure.
    ''' </summary>
    Public Function fnGetHoldingLotsSummary(ByVal TransActiondate As Date, ByVal strCritaria As String, ByVal strCritaria1 As String) As DataSet
        Try

            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_getHoldingLotForScriptForSummary " & Format(TransActiondate, "yyyyMMdd") & ",'" & Replace(strCritaria, "'", "''") & "','" & Replace(strCritaria1, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try

    End Function


    Public Function fnGetScriptTypeForHolding() As DataSet
        Dim dsScriptType As DataSet
        Dim strCommand As String
        Try

            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strCommand = "Exec Usp_GetScriptForHolding"
            dsScriptType = SqlHelper.ExecuteDataset(conn, CommandType.Text, strCommand)

        Catch ex As Exception
            ' On error the method returns Nothing, so callers must check before reading Tables.
            dsScriptType = Nothing
        Finally
            conn.Close()
        End Try
        Return dsScriptType

    End Function

    Public Function fnGetBrokerAndDP() As DataSet
        Dim dsBrokerDP As DataSet
        Dim strCommand As String
        Try

            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strCommand = "Exec Usp_GetBrokerAndDP"
            dsBrokerDP = SqlHelper.ExecuteDataset(conn, CommandType.Text, strCommand)

        Catch ex As Exception
            dsBrokerDP = Nothing
        Finally
            conn.Close()
        End Try
        Return dsBrokerDP

    End Function


    ''' <summary>
    ''' The flag set through ShowNetAmtForGrpEntry picks the group procedure. Both procedures get
    ''' the transaction number as quoted text and the company id as a bare number.
    ''' </summary>
    Public Function fnGetTrNofromTrdDtl() As DataSet
        Dim dsTranNo As DataSet
        Dim strCommand As String
        Try

            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            If blnShowNetAmtForGrpEntry = False Then
                strCommand = "Exec Usp_GetTrnoFrmTrdDtl '" & Replace(strTransNo, "'", "''") & "'," & intCompanyId & ""
            Else
                strCommand = "Exec Usp_GetGroupTrnoFrmTrdDtl '" & Replace(strTransNo, "'", "''") & "'," & intCompanyId & ""
            End If

            dsTranNo = SqlHelper.ExecuteDataset(conn, CommandType.Text, strCommand)

        Catch ex As Exception
            dsTranNo = Nothing
        Finally
            conn.Close()
        End Try
        Return dsTranNo

    End Function

    ''' <summary>
    ''' The branches are checked in order. blnUS88 wins even when blnOp is set, so the opening
    ''' procedure runs only when blnUS88 is False and blnOp is True.
    ''' </summary>
    Public Function fnGetPHoldingRepForSummary() As DataTable
        Dim dtHolding As DataTable
        Dim dsHolding As DataSet

        Try


            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strCommand As String
            If blnUS88 = True Then
                ' Dates use dd-MMM-yyyy with the invariant culture, so the month is always an
                ' English abbreviation whatever the machine's locale.
                strCommand = "Exec Usp_getPersonSumForTotalHold_newforUS88 '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "', " & intHoldingType & ""
            ElseIf blnOp = False Then
                strCommand = "Exec Usp_getPersonSumForTotalHold_new '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "', " & intHoldingType & ""
            Else
                ' Opening holdings have no period, so only the criteria and the holding type are
                ' sent.
                strCommand = "Exec Usp_getOpPersonSumForTotalHold '" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""
            End If

            dsHolding = SqlHelper.ExecuteDataset(conn, CommandType.Text, strCommand)
            dtHolding = dsHolding.Tables(0)

        Catch ex As Exception
            dtHolding = Nothing
        Finally
            conn.Close()
        End Try
        Return dtHolding
    End Function

    ''' <summary>
    ''' Chooses the procedure the same way as fnGetPHoldingRepForSummary, and also passes
    ''' intCompanyId before the holding type.
    ''' </summary>
    Public Function fnGetpHoldingRepPersonwithSecurity() As DataTable
        Dim dtHolding As DataTable
        Dim dsHolding As DataSet

        Try


            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strCommand As String
            If blnUS88 = True Then
                strCommand = "Exec Usp_getPersonSumForTotalHoldBySecurityTypeforUS88 '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "', " & intCompanyId & "," & intHoldingType & ""
            ElseIf blnOp = False Then
                strCommand = "Exec Usp_getPersonSumForTotalHoldBySecurityType '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "', " & intCompanyId & "," & intHoldingType & ""
            Else
                strCommand = "Exec Usp_getOpPersonSumForTotalHoldBySecurityType '" & Replace(strCriteria, "'", "''") & "'," & intCompanyId & "," & intHoldingType & ""
            End If

            dsHolding = SqlHelper.ExecuteDataset(conn, CommandType.Text, strCommand)
            dtHolding = dsHolding.Tables(0)

        Catch ex As Exception
            dtHolding = Nothing
        Finally
            conn.Close()
        End Try
        Return dtHolding
    End Function

    ''' <summary>
    ''' intRepType 1 gives the person detail report and 2 gives the lot-wise report. Any other value
    ''' leaves strCommand empty, and that empty text is what gets executed.
    ''' </summary>
    Public Function fnGetpHoldingRepPersonwiseDtls() As DataTable
        Dim dtHolding As DataTable
        Dim dsHolding As DataSet
        Dim strCommand As String = ""

        Try


            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The type 1 calls take the security type but no holding type; the type 2 calls take
            ' both.
            If intRepType = 1 Then

                If blnOp = False Then
                    strCommand = "Exec Usp_getPersonDtlForTotalHold '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intCompanyId & ", '" & Replace(strSecurityType, "'", "''") & "'"
                Else
                    strCommand = "Exec Usp_getOpPersonDtlForTotalHold '" & Replace(strCriteria, "'", "''") & "'," & intCompanyId & ",'" & Replace(strSecurityType, "'", "''") & "'"
                End If



            ElseIf intRepType = 2 Then

                ' The filter is appended to the class field strCriteria itself, so it stays there
                ' after the call. For example, criteria "X" becomes "X  and (Qty <>0 or amount
                ' <>0)", and a second call adds the filter again.
                If blnUS88 = True Then
                    If strCriteria <> "" Then
                        strCriteria += "  and (Qty <>0 or amount <>0)"
                    Else
                        ' With no criteria there is nothing to join, so the filter is added
                        ' without "and". Empty criteria become " (Qty <>0 or amount <>0)".
                        strCriteria += " (Qty <>0 or amount <>0)"
                    End If
                    ' Quote doubling runs after the filter is appended; the filter holds no
                    ' quotes, so it passes through unchanged.
                    strCommand = "Exec Usp_GetReportSourceForLotWiseHoldingWithPersonforUS88 " & intCompanyId & ", '" & Replace(strSecurityType, "'", "''") & "','" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""

                ElseIf blnOp = False Then
                    If strCriteria <> "" Then
                        strCriteria += "  and (Qty <>0 or amount <>0)"
                    Else
                        strCriteria += " (Qty <>0 or amount <>0)"
                    End If
                    strCommand = "Exec Usp_GetReportSourceForLotWiseHoldingWithPerson " & intCompanyId & ", '" & Replace(strSecurityType, "'", "''") & "','" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""
                Else
                    ' The opening lot-wise call neither adds the quantity filter nor sends dates.
                    strCommand = "Exec Usp_GetReportSourceForOPLotWiseHoldingWithPerson " & intCompanyId & ",'" & Replace(strSecurityType, "'", "''") & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""
                End If
            End If

            dsHolding = SqlHelper.ExecuteDataset(conn, CommandType.Text, strCommand)
            dtHolding = dsHolding.Tables(0)

        Catch ex As Exception
            dtHolding = Nothing
        Finally
            conn.Close()
        End Try
        Return dtHolding
    End Function

    ''' <summary>
    ''' Builds its command the same way as fnGetpHoldingRepPersonwiseDtls. The one difference is the
    ''' type 2 branch with both blnUS88 and blnOp False, which calls the transfer procedure.
    ''' </summary>
    Public Function fnGetpHoldingRepForTrfOneToOther() As DataTable
        Dim dtHolding As DataTable
        Dim dsHolding As DataSet
        Dim strCommand As String = ""

        Try


            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            If intRepType = 1 Then

                If blnOp = False Then
                    strCommand = "Exec Usp_getPersonDtlForTotalHold '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intCompanyId & ", '" & Replace(strSecurityType, "'", "''") & "'"
                Else
                    strCommand = "Exec Usp_getOpPersonDtlForTotalHold '" & Replace(strCriteria, "'", "''") & "'," & intCompanyId & ",'" & Replace(strSecurityType, "'", "''") & "'"
                End If


            ElseIf intRepType = 2 Then

                If blnUS88 = True Then
                    If strCriteria <> "" Then
                        strCriteria += "  and (Qty <>0 or amount <>0)"
                    Else
                        strCriteria += " (Qty <>0 or amount <>0)"
                    End If
                    strCommand = "Exec Usp_GetReportSourceForLotWiseHoldingWithPersonforUS88 " & intCompanyId & ", '" & Replace(strSecurityType, "'", "''") & "','" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""

                ElseIf blnOp = False Then
                    ' This also changes the class field strCriteria for every later call that
                    ' reads it.
                    If strCriteria <> "" Then
                        strCriteria += "  and (Qty <>0 or amount <>0)"
                    Else
                        strCriteria += " (Qty <>0 or amount <>0)"
                    End If
                    ' This is the only branch that differs from the person-wise detail method; it
                    ' shares that method's arguments and their order.
                    strCommand = "Exec Usp_GetReportSourceForTrfFromOneToOther " & intCompanyId & ", '" & Replace(strSecurityType, "'", "''") & "','" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""
                Else
                    strCommand = "Exec Usp_GetReportSourceForOPLotWiseHoldingWithPerson " & intCompanyId & ",'" & Replace(strSecurityType, "'", "''") & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""
                End If
            End If

            ' Any failure here or above yields Nothing after the connection is closed.
            dsHolding = SqlHelper.ExecuteDataset(conn, CommandType.Text, strCommand)
            dtHolding = dsHolding.Tables(0)

        Catch ex As Exception
            dtHolding = Nothing
        Finally
            conn.Close()
        End Try
        Return dtHolding
    End Function

End Class
