' Saves TDS certificate receipts, fetches report and lookup data, stores and reads grid sort
' orders, and chooses which stored procedure suggests auto-billing start dates. Every method takes
' its inputs from class-level fields rather than parameters, so callers must set fields such as
' dtTDSCert, strACName, strBSEcode, strFormType or dtpBillEDate before calling. The shared
' connection conn is attached and opened only when it is closed, and it is closed again after each
' call. The properties are plain accessors over fields that the query methods read directly.
Imports SolleTix.Galnelin.ModuleCommonVariables
Imports System.Data
Imports libDAAB.SqlHelper
Imports System.Data.SqlClient
Imports SolleTix.Galnelin.libMessages.clsMessages
Imports System.Math

Partial Public Class clsDataLayer

#Region "Declarations"

#End Region



    ''' <summary>
    ''' Sends one USP_SaveTDSCertificateReceipt call per row of dtTDSCert inside a single
    ''' transaction. It returns True only when every row is saved, and False after logging the error
    ''' and rolling back.
    ''' </summary>
    Public Function fnSaveTDSCertificateReceipt() As Boolean

        Dim tr As SqlTransaction
        Dim strLoanNo As String
        Dim strQuery As String = ""

        Try
            ' Only a closed connection is attached and opened, so an open connection is reused as
            ' it is.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Because all rows share this transaction, one failing row undoes the rows saved
            ' before it.
            tr = conn.BeginTransaction("Invoice Transaction")


            '-----------insert Certificate details-------------------
            For intcnt = 0 To dtTDSCert.Rows.Count - 1
                Dim dRow As DataRow = dtTDSCert.Rows(intcnt)
                strLoanNo = dRow("Entry No")
                ' The value read here is overwritten in both branches below, so the flag sent to
                ' the procedure depends only on whether "Recd Date" holds a value.
                If IsDBNull(dRow("Certificate Recd")) Then
                    blnCertRecd = False
                Else
                    blnCertRecd = dRow("Certificate Recd")
                End If

                If IsDBNull(dRow("Recd Date")) Then
                    blnCertRecd = False
                    ' With no receipt date, the flag goes as 0 and the date goes as the SQL
                    ' literal NULL.
                    strQuery = " USP_SaveTDSCertificateReceipt '" & Replace(strLoanNo, "'", "''") & "'," & IIf(blnCertRecd = True, 1, 0) & "," & intLoggedCompanyID & "" & ",NULL"
                Else
                    blnCertRecd = True
                    Dim dtReceiptDate As Date
                    dtReceiptDate = dRow("Recd Date")
                    ' Single quotes in the entry number are doubled, so A'1 is sent as 'A''1'. The
                    ' date goes unquoted as eight yyyyMMdd digits.
                    strQuery = " USP_SaveTDSCertificateReceipt '" & Replace(strLoanNo, "'", "''") & "'," & IIf(blnCertRecd = True, 1, 0) & "," & intLoggedCompanyID & "" & "," & Format(dtReceiptDate, "yyyyMMdd") & ""
                End If
                ExecuteNonQuery(tr, CommandType.Text, strQuery)
            Next

            tr.Commit()
            fnSaveTDSCertificateReceipt = True

        Catch ex As Exception
            FnLogDlError(ex, strQuery, "clsDataLayer.fnSaveTDSCertificateReceipt")
            fnSaveTDSCertificateReceipt = False
            ' If the failure happens before BeginTransaction returns, tr is still Nothing and
            ' there is nothing to roll back.
            If tr IsNot Nothing Then tr.Rollback()

        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the dataset from USP_GetReportSourceForTDSCertificates for the logged-in company and
    ''' account name, or Nothing if anything throws.
    ''' </summary>
    Public Function fnGetReportSourceForTDSCertificates() As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Values go as SQL parameters rather than spliced text. A Nothing strACName is sent as
            ' an empty string.
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute USP_GetReportSourceForTDSCertificates @CompanyID, @ACName",
                New SqlParameter("@CompanyID", intLoggedCompanyID), New SqlParameter("@ACName", If(strACName, "")))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Returns the first table that Usp_GetScriptsForMappingThrBSECODE gives for strBSEcode, or
    ''' Nothing on any exception.
    ''' </summary>
    Public Function fnGetScriptsForMappingThrBSECODE() As DataTable
        Dim strSql As String = ""

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If


            ' Doubling single quotes keeps the code inside its quoted literal.
            strSql = "Execute Usp_GetScriptsForMappingThrBSECODE  '" & Replace(strBSEcode, "'", "''") & "'"

            fnGetScriptsForMappingThrBSECODE = ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnGetScriptsForMappingThrBSECODE = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' DgvName, SortOrder and RptType hold the values that fnSaveSort writes; RptType is also the
    ''' key that fnGetSortOrder reads by.
    ''' </summary>
    Property DgvName() As String
        Get
            DgvName = StrDgvName
        End Get
        Set(ByVal Value As String)
            StrDgvName = Value
        End Set
    End Property

    Property SortOrder() As String
        Get
            SortOrder = StrSortOrder
        End Get
        Set(ByVal Value As String)
            StrSortOrder = Value
        End Set
    End Property

    Property RptType() As String
        Get
            RptType = StrRptType
        End Get
        Set(ByVal Value As String)
            StrRptType = Value
        End Set
    End Property

    ''' <summary>
    ''' Saves the sort order for the form type, grid name and report type through usp_SaveSortOrder,
    ''' returning True if the call runs without an exception.
    ''' </summary>
    Public Function fnSaveSort() As Boolean
        Dim strSql As String = ""

        ' Arguments go in the order form type, grid name, sort order, report type, each with its
        ' single quotes doubled.
        strSql = "Execute usp_SaveSortOrder   '" & Replace(strFormType, "'", "''") & "','" & Replace(StrDgvName, "'", "''") & "','" & Replace(StrSortOrder, "'", "''") & "','" & Replace(StrRptType, "'", "''") & "'"
        ' This open is outside the Try, so a failure to connect reaches the caller instead of
        ' returning False.
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If

        Try
            ExecuteNonQuery(conn, CommandType.Text, strSql)
            fnSaveSort = True
        Catch ex As Exception
            fnSaveSort = False
        End Try
        conn.Close()
        Return fnSaveSort
    End Function
    ''' <summary>
    ''' Reads the stored sort order by form type and report type only, without the grid name, and
    ''' returns the first table of the result.
    ''' </summary>
    Public Function fnGetSortOrder() As DataTable
        Dim strSql As String
        Dim DsSort As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute usp_GetSortOrder   '" & Replace(strFormType, "'", "''") & "','" & Replace(StrRptType, "'", "''") & "'"
            DsSort = ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ' Returning here skips the final Return, so any exception gives Nothing.
            Return Nothing
        Finally
            conn.Close()
        End Try
        Return DsSort.Tables(0)
    End Function
    Public Property KKCessHead() As String
        Get
            KKCessHead = strKKCessHead
        End Get
        Set(ByVal Value As String)
            strKKCessHead = Value
        End Set
    End Property
    Public Property KKCessPer() As Double
        Get
            KKCessPer = dblKKCessPer
        End Get
        Set(ByVal Value As Double)
            dblKKCessPer = Value
        End Set
    End Property

    Public Property KKCessAmt() As Double
        Get
            KKCessAmt = dblKKCessAmt
        End Get
        Set(ByVal Value As Double)
            dblKKCessAmt = Value
        End Set
    End Property
    Public Property CessAccount() As String
        Get
            CessAccount = strCessAccount
        End Get
        Set(ByVal Value As String)
            strCessAccount = Value
        End Set
    End Property
    Public Property HECessAccount() As String
        Get
            HECessAccount = strHECessAccount
        End Get
        Set(ByVal Value As String)
            strHECessAccount = Value
        End Set
    End Property
    Public Property HCessPer() As Double
        Get
            HCessPer = dblHCessPer
        End Get
        Set(ByVal Value As Double)
            dblHCessPer = Value
        End Set
    End Property
    ''' <summary>
    ''' fnGetAutoBillingCheckList compares this value with "M" to pick the monthly procedures; any
    ''' other value is passed on as text to the Q_S_Y procedures.
    ''' </summary>
    Public Property AC_M_Q_S_Y() As String
        Get
            AC_M_Q_S_Y = strAC_M_Q_S_Y
        End Get
        Set(ByVal Value As String)
            strAC_M_Q_S_Y = Value
        End Set
    End Property
    ''' <summary>
    ''' Passed only when the bill end date is the 31 March that falls in the year of
    ''' PeriodStartDate.
    ''' </summary>
    Public Property PrevYrDatabase() As String
        Get
            PrevYrDatabase = strPrevYrDatabase
        End Get
        Set(ByVal Value As String)
            strPrevYrDatabase = Value
        End Set
    End Property
    Public Property TaxHead2() As String
        Get
            TaxHead2 = strTaxHead2
        End Get
        Set(ByVal Value As String)
            strTaxHead2 = Value
        End Set
    End Property
    Public Property Tax1Per() As Double
        Get
            Tax1Per = dblTax1Per
        End Get
        Set(ByVal Value As Double)
            dblTax1Per = Value
        End Set
    End Property
    Public Property Tax2Per() As Double
        Get
            Tax2Per = dblTax2Per
        End Get
        Set(ByVal Value As Double)
            dblTax2Per = Value
        End Set
    End Property
    Public Property IsGST() As Boolean
        Get
            IsGST = blnIsGST
        End Get
        Set(ByVal Value As Boolean)
            blnIsGST = Value
        End Set
    End Property
    Public Property GSTCutoffdate() As Date
        Get
            GSTCutoffdate = dtGSTCutoffdate
        End Get
        Set(ByVal Value As Date)
            dtGSTCutoffdate = Value
        End Set
    End Property

    ''' <summary>
    ''' Picks one of four suggested-bill-start-date procedures from the bill end date and the
    ''' billing frequency in AC_M_Q_S_Y, passing the account name, the end date as yyyyMMdd and the
    ''' company.
    ''' </summary>
    Public Function fnGetAutoBillingCheckList() As DataSet
        Dim strQuery As String = ""
        Dim _dtAutoBillingCheckList As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' For example, if PeriodStartDate falls in 2023, an end date of 31 March 2023 takes
            ' the _LastYear procedures with strPrevYrDatabase, while 31 March 2024 or any other
            ' date takes the plain ones.
            If dtpBillEDate.Month = 3 And dtpBillEDate.Day = 31 And dtpBillEDate.Year = PeriodStartDate.Year Then
                ' A frequency of "M" uses the procedure without a frequency argument; other values
                ' also send strAC_M_Q_S_Y.
                If AC_M_Q_S_Y = "M" Then
                    strSql = "Execute Usp_GetSuggestedBillStartDate_LastYear '" & Replace(strACName, "'", "''") & "'," & Format(dtpBillEDate, "yyyyMMdd") & "," & intLoggedCompanyID & ",'" & Replace(strPrevYrDatabase, "'", "''") & "'"
                    fnGetAutoBillingCheckList = ExecuteDataset(conn, CommandType.Text, strSql)
                Else
                    strSql = "Execute Usp_GetSuggestedBillStartDateFor_Q_S_Y_LastYear '" & Replace(strACName, "'", "''") & "'," & Format(dtpBillEDate, "yyyyMMdd") & "," & intLoggedCompanyID & ",'" & Replace(strAC_M_Q_S_Y, "'", "''") & "','" & Replace(strPrevYrDatabase, "'", "''") & "'"
                    fnGetAutoBillingCheckList = ExecuteDataset(conn, CommandType.Text, strSql)
                End If
            Else
                If AC_M_Q_S_Y = "M" Then
                    strSql = "Execute Usp_GetSuggestedBillStartDate '" & Replace(strACName, "'", "''") & "'," & Format(dtpBillEDate, "yyyyMMdd") & "," & intLoggedCompanyID
                    fnGetAutoBillingCheckList = ExecuteDataset(conn, CommandType.Text, strSql)
                Else
                    strSql = "Execute Usp_GetSuggestedBillStartDateFor_Q_S_Y '" & Replace(strACName, "'", "''") & "'," & Format(dtpBillEDate, "yyyyMMdd") & "," & intLoggedCompanyID & ",'" & Replace(strAC_M_Q_S_Y, "'", "''") & "'"
                    fnGetAutoBillingCheckList = ExecuteDataset(conn, CommandType.Text, strSql)
                End If
            End If
            fnGetAutoBillingCheckList = ExecuteDataset(conn, CommandType.Text, strQuery)
            _dtAutoBillingCheckList = fnGetAutoBillingCheckList.Tables(0)

        Catch ex As Exception

        Finally
            ' The connection is closed even when an exception is caught above.
            conn.Close()
        End Try
    End Function


End Class
