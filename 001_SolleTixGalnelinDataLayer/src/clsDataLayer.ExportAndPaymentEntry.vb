' Reads database, person and account lists for the application, computes a current account
' balance, fetches criteria-builder columns, and exports a person's or a group's data into a newly
' created database. Most methods follow one pattern: attach and open the shared conn only if it is
' closed, send a text command through libDAAB.SqlHelper, turn any exception into Nothing, 0 or an
' empty string, and close conn in Finally. Inputs are not parameters. They are class fields that
' callers set beforehand through the properties in the "Vars Property" region. fnExportData
' creates the database, runs a script file batch by batch, renames the database to Copy around the
' export procedure and then renames it back.
Imports libDAAB
Imports System.Data.SqlClient
Imports libMessages
Imports System.Data.SqlTypes
Imports System.Configuration
Imports System.IO

Partial Public Class clsDataLayer

#Region "Vars.."

    'Reporting Supporting Doc

    'Vars of fnGetPreviousJVNo

    'Reporting

    ' Voucher Entry 

    ' Balance Calculation

    'VarS of Opening Closing balance

    'Ledger Report 

    'fngetAllDetailsForReprint

    ' Tds fields On 24 Feb 2007
    Private intLoggedCompany As Integer


    'Vars of Labour Bill
    'Vars days vise report

    ' Vars NO Claim Bonus Form
    'Chq printing vars 20/1/09


#End Region

    ''' <summary>
    ''' Attaches with DataBaseType.Master rather than User and returns the whole DataSet from
    ''' Usp_GetDataBaseList. The attach runs only when conn is closed, so a conn left open is used
    ''' as-is. Any failure returns Nothing, and the Finally always closes conn, so the next call
    ''' attaches again.
    ''' </summary>
    Public Function fngetDataBaseList() As DataSet
        Dim dsDataBaseList As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = "Usp_GetDataBaseList"
            dsDataBaseList = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            dsDataBaseList = Nothing
        Finally
            conn.Close()
        End Try
        Return dsDataBaseList
    End Function

    Public Function fngetPersons() As DataSet
        Dim dsPersons As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The form type picks the procedure. Only the exact text "Export Group Data" selects
            ' Usp_GetPersonGroup; every other value, including Nothing, falls through to
            ' Usp_GetPerson.
            If strFormType = "Export Group Data" Then
                strSql = "Usp_GetPersonGroup "
            Else
                strSql = "Usp_GetPerson "
            End If
            dsPersons = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            dsPersons = Nothing
        Finally
            conn.Close()
        End Try
        Return dsPersons
    End Function

    ''' <summary>
    ''' Returns True only after the export procedure commits and the database is renamed back and
    ''' set to multi-user. A failing script batch returns False at once. A SqlException in the
    ''' export is logged and rolled back, and the method still tries to rename the database back.
    ''' Any other failure in the Try also gives False. Callers must first set strNewDbName,
    ''' strFormType, intPersonId, the period dates, the year fields and strUserID.
    ''' </summary>
    Public Function fnExportData() As Boolean
        ' This first attach and open sits outside the Try. A failure here reaches the caller as an
        ' exception instead of as False.
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, True)
            conn.Open()
        End If
        Dim connNew As New SqlConnection(conn.ConnectionString)
        Dim blnExport As Boolean
        Try
            ' Used below to read the scriptPath setting from the application configuration.
            Dim appReader As New AppSettingsReader
            ' Keeps the current login name so that it can be restored once the database and its
            ' users exist.
            Dim strOrgUser As String = user
            ' conn must be closed before its ConnectionString is changed, because changing the
            ' string of an open connection throws.
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            ' Replace works on the whole string, so every occurrence of the user text becomes
            ' "sa". The password key is then appended for that login.
            conn.ConnectionString = Replace(conn.ConnectionString, user, "sa") & " password=" & DbPassword
            If conn.State = ConnectionState.Closed Then
                conn.Open()
            End If
            ' Brackets quote the name and any ] inside it is doubled, so a]b becomes [a]]b]. The
            ' collation fixes case-insensitive, accent-sensitive comparison for the new database.
            strSql = "Create Database [" & Replace(strNewDbName, "]", "]]") & "]" & vbCrLf & "COLLATE SQL_Latin1_General_CP1_CI_AS"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            ' Swapping the database name in the connection string makes the following CREATE USER
            ' and CREATE SCHEMA statements run inside the new database, not the one previously
            ' attached.
            conn.ConnectionString = Replace(conn.ConnectionString, strdbname, strNewDbName) & " password=" & DbPassword
            If conn.State = ConnectionState.Closed Then
                conn.Open()
            End If
            ' The appadmin and sbMaster logins must already exist on the server. Otherwise CREATE
            ' USER fails, the outer Catch returns False, and the new database stays behind without
            ' its users.
            strSql = "CREATE USER [appadmin] FOR LOGIN [appadmin] With DEFAULT_SCHEMA = [appadmin]"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            strSql = "CREATE SCHEMA [appadmin] AUTHORIZATION [appadmin]"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            ' The four role memberships are sent as one batch, one sp_addrolemember call per line.
            ' The same layout is repeated for sbMaster below.
            strSql = "exec sp_addrolemember db_datareader, appadmin " & vbCrLf
            strSql &= "exec sp_addrolemember db_dataWriter, appadmin " & vbCrLf
            strSql &= "exec sp_addrolemember db_ddladmin, appadmin " & vbCrLf
            strSql &= "exec sp_addrolemember db_owner, appadmin "
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            strSql = "CREATE USER [sbMaster] FOR LOGIN [sbMaster] With DEFAULT_SCHEMA = [sbMaster]"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            strSql = "CREATE SCHEMA [sbMaster] AUTHORIZATION [sbMaster]"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            strSql = "exec sp_addrolemember db_datareader, sbMaster " & vbCrLf
            strSql &= "exec sp_addrolemember db_dataWriter, sbMaster " & vbCrLf
            strSql &= "exec sp_addrolemember db_ddladmin, sbMaster " & vbCrLf
            strSql &= "exec sp_addrolemember db_owner, sbMaster "
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            ' Only the user ID is switched back to the original login; the rest of the string is
            ' kept. The database part still points at the new database, so the
            ' script below builds its objects there.
            Dim csbOrg As New SqlConnectionStringBuilder(conn.ConnectionString)
            csbOrg.UserID = strOrgUser
            ' A separator and the password key are appended after the builder's output, so the
            ' reopened connection logs in as the original user with the stored password.
            conn.ConnectionString = csbOrg.ConnectionString & ";" & " password=" & DbPassword
            If conn.State = ConnectionState.Closed Then
                conn.Open()
            End If
            ' GetValue throws if scriptPath is missing from appSettings. The outer Catch turns
            ' that into False, and by then the database and users already exist.
            Dim strScriptPath As String = CStr(appReader.GetValue("scriptPath", GetType(String)))
            Dim fiScript As New FileInfo(strScriptPath)
            ' GO is a client batch separator and not T-SQL, so each batch has to be sent on its
            ' own. A CRLF is added at the end, each line of only "GO"+CRLF is widened to
            ' CRLF+" GO "+CRLF and the text is split on that token. For example,
            ' "A"+CRLF+"GO"+CRLF+"B" gives "A"+CRLF and "B"+CRLF.
            Dim strScriptText As String
            ' Using disposes the reader even when ReadToEnd throws.
            Using srScript As StreamReader = fiScript.OpenText()
                strScriptText = srScript.ReadToEnd()
            End Using
            ' The regex matches GO only when it is alone on its line, with nothing but leading
            ' spaces or tabs before it and CRLF right after. Trailing spaces, another case such as
            ' "go", or a bare LF line ending leave that line inside its batch. Split returns a
            ' String array held in an Object, so elements are read late-bound and converted with
            ' CStr.
            Dim arrScript As Object = Split(System.Text.RegularExpressions.Regex.Replace(strScriptText & vbCrLf, "^[ \t]*GO\r\n", vbCrLf & " GO " & vbCrLf, System.Text.RegularExpressions.RegexOptions.Multiline), vbCrLf & " GO " & vbCrLf)
            Dim intCnt As Integer
            Dim trans As SqlTransaction
            ' Every non-blank element runs, the last one too, whether or not a GO follows it.
            For intCnt = 0 To UBound(arrScript)
                strSql = CStr(arrScript(intCnt))
                If strSql.Trim() <> "" Then
                    ' A failing batch ends the export with False; the batches after it do not run.
                    Try
                        libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
                    Catch ex As Exception
                        ' Returning here still runs the outer Finally, which closes conn. The
                        ' batches that already ran stay applied in the new database, and the
                        ' database is not renamed.
                        Return False
                    End Try
                End If
            Next
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            If conn.State = ConnectionState.Closed Then
                ' The connection is attached again with DataBaseType.User before the rename
                ' statements, replacing the string that pointed at the new database.
                fnAttachConnection(DataBaseType.User, True)
                conn.Open()
            End If
            ' sp_renamedb needs exclusive use, so the database first goes to single-user mode and
            ' ROLLBACK IMMEDIATE ends other sessions' open work. The name is bracket-escaped in
            ' ALTER and quote-doubled in the literal, so x'y becomes 'x''y'. If a database named
            ' Copy already exists, the rename fails and the outer Catch returns False.
            strSql = " ALTER DATABASE [" & Replace(strNewDbName, "]", "]]") & "] SET SINGLE_USER with ROLLBACK IMMEDIATE  " & vbCrLf
            strSql = strSql & " exec Sp_ReNameDb '" & Replace(strNewDbName, "'", "''") & "','Copy'"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            ' Multi-user mode is restored on Copy before the fresh connection below opens.
            strSql = " ALTER DATABASE Copy SET multi_USER  " & vbCrLf
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            conn.Close()
            ' A fresh SqlConnection replaces conn, and fnAttachConnection runs on it before Open.
            conn = New SqlConnection
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, True)
                conn.Open()
            End If
            ' The named transaction covers only the export procedure call. The renames before and
            ' after run outside it and are not undone by Rollback.
            trans = conn.BeginTransaction("Period Master")
            Try
                If strFormType = "Export Person Data" Then
                    ' The arguments are positional. The dates use dd-MMM-yyyy, whose month
                    ' abbreviation comes from the invariant culture. The user ID is inserted unquoted,
                    ' so it must be numeric text. The last argument is the source database name.
                    strSql = "Usp_ExportPersonData " & intPersonId & ",'" & Replace(strNewDbName, "'", "''") & "','" & dtPeriodStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtPeriodEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strFinancialYear, "'", "''") & "','" & Replace(strAsseementYear, "'", "''") & "',''," & strUserID & ",'" & Replace(conn.Database, "'", "''") & "'"
                Else
                    ' Every form type other than the exact "Export Person Data" takes this branch.
                    ' It differs from the person branch only in the procedure name and in passing
                    ' 'C:\' as the seventh argument instead of an empty literal.
                    strSql = "Usp_ExportGroupData " & intPersonId & ",'" & Replace(strNewDbName, "'", "''") & "','" & dtPeriodStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtPeriodEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strFinancialYear, "'", "''") & "','" & Replace(strAsseementYear, "'", "''") & "','C:\'," & strUserID & ",'" & Replace(conn.Database, "'", "''") & "'"
                End If
                libDAAB.SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql)
                trans.Commit()
                blnExport = True
            Catch ex As SqlException
                modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnExportData")
                trans.Rollback()
                blnExport = False
            End Try
            ' Restores the requested name and multi-user mode after success or a rolled-back
            ' SqlException. A failure here sends the outer Catch to overwrite a committed True
            ' with False.
            strSql = " ALTER DATABASE Copy SET SINGLE_USER " & vbCrLf
            strSql = strSql & " exec Sp_ReNameDb 'Copy','" & Replace(strNewDbName, "'", "''") & "'"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            strSql = " ALTER DATABASE [" & Replace(strNewDbName, "]", "]]") & "] SET multi_USER  " & vbCrLf
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
        Catch ex As Exception
            blnExport = False
        Finally
            conn.Close()
        End Try
        Return blnExport
    End Function

    ''' <summary>
    ''' The scalar is the first column of the first row, converted with CInt. An error or a value
    ''' CInt cannot convert gives 0, so the caller cannot tell a zero count from a failure.
    ''' </summary>
    Public Function fngetgrpCompanyCnt() As Integer
        Dim intGrpCompanyCnt As Integer
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "usp_chkGrpComCnt "
            ' No row makes ExecuteScalar return Nothing, which CInt turns into 0.
            intGrpCompanyCnt = CInt(libDAAB.SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql))
        Catch ex As Exception
            intGrpCompanyCnt = 0
        Finally
            conn.Close()
        End Try
        Return intGrpCompanyCnt
    End Function

    ''' <summary>
    ''' Sends the proposed new database name, quote-doubled, to Usp_ValidateInitial and returns its
    ''' first scalar as text. An error gives an empty string, while no row gives Nothing from CStr,
    ''' so callers should check for both.
    ''' </summary>
    Public Function fnValidateInitial() As String
        Dim strResult As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_ValidateInitial '" & Replace(strNewDbName, "'", "''") & "'"
            strResult = CStr(libDAAB.SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql))
        Catch ex As Exception
            strResult = ""
        Finally
            conn.Close()
        End Try
        Return strResult
    End Function

#Region "Vars Property.."

    ''' <summary>
    ''' Each property in this region only reads or writes its backing field, with no checks. The
    ''' methods in this class read those fields directly, so a caller uses these setters to supply
    ''' their inputs before calling a method.
    ''' </summary>
    Public Property SupportDoc() As String
        Get
            Return strSupportDoc
        End Get
        Set(ByVal Value As String)
            strSupportDoc = Value
        End Set
    End Property

    Public Property JvDetails() As DataTable
        Get
            Return dtJvDetails
        End Get
        Set(ByVal Value As DataTable)
            dtJvDetails = Value
        End Set
    End Property
    Public Property DeletedPArty() As String()
        Get
            Return strDeletedPArty
        End Get
        Set(ByVal Value As String())
            strDeletedPArty = Value
        End Set
    End Property
    Public Property IsBankentry() As Boolean
        Get
            Return blnisBankentry
        End Get
        Set(ByVal Value As Boolean)
            blnisBankentry = Value
        End Set
    End Property
    Public Property ImAmt() As Double
        Get
            Return dblImAmt
        End Get
        Set(ByVal Value As Double)
            dblImAmt = Value
        End Set
    End Property
    Public Property ImAc() As String
        Get
            Return strImAc
        End Get
        Set(ByVal Value As String)
            strImAc = Value
        End Set
    End Property
    Public Property ImNarr() As String
        Get
            Return strImNarr
        End Get
        Set(ByVal Value As String)
            strImNarr = Value
        End Set
    End Property
    Public Property ImDrCr() As String
        Get
            Return strImDrCr
        End Get
        Set(ByVal Value As String)
            strImDrCr = Value
        End Set
    End Property

    ' Reporting 
    Public Property ReportType() As String
        Get
            Return strReportType
        End Get
        Set(ByVal Value As String)
            strReportType = Value
        End Set
    End Property

    ' Voucher Entry 
    Public Property Doc_ID() As Integer
        Get
            ' intDocID is sent unquoted to the pay-from, pay-to and report account procedures
            ' below.
            Return intDocID
        End Get
        Set(ByVal Value As Integer)
            intDocID = Value
        End Set
    End Property
    Public Property Ac_Name() As String
        Get
            ' strACName is quote-doubled into USP_CurrentBalance and USP_GetCCApplicabilityTdsPer.
            Return strACName
        End Get
        Set(ByVal Value As String)
            strACName = Value
        End Set
    End Property

    ' Balance Calculation
    Public Property AsOnDate() As Date
        Get
            ' dtAsOnDate reaches USP_CurrentBalance in dd-MMM-yyyy form.
            Return dtAsOnDate
        End Get
        Set(ByVal Value As Date)
            dtAsOnDate = Value
        End Set
    End Property

    Public Property TransNo() As String
        Get
            ' strTransNo is the fourth argument of USP_CurrentBalance, with quotes doubled.
            Return strTransNo
        End Get
        Set(ByVal Value As String)
            strTransNo = Value
        End Set
    End Property

    Public Property TransNoJv() As String
        Get
            Return strTransNoJv
        End Get
        Set(ByVal Value As String)
            strTransNoJv = Value
        End Set
    End Property
    Public Property View() As String
        Get
            ' Assigning to the property name returns the field. strView becomes the @View
            ' parameter of fnGetFieldsForCriteriaBuilder.
            View = strView
        End Get
        Set(ByVal Value As String)
            strView = Value
        End Set
    End Property

    ' Opening Closing Balance 
    Public Property Sdate() As Date
        Get
            Return dtpSdate
        End Get
        Set(ByVal Value As Date)
            dtpSdate = Value
        End Set
    End Property
    Public Property Edate() As Date
        Get
            Return dtpEDate
        End Get
        Set(ByVal Value As Date)
            dtpEDate = Value
        End Set
    End Property
    'Ledger Report 
    Public Property StartDate() As Date
        Get
            ' dtStartDate and dtEndDate reach USP_CurrentBalance as eight-digit yyyyMMdd text.
            Return dtStartDate
        End Get
        Set(ByVal Value As Date)
            dtStartDate = Value
        End Set
    End Property
    Public Property IsGridReport() As Boolean
        Get
            Return blnIsGridRep
        End Get
        Set(ByVal Value As Boolean)
            blnIsGridRep = Value
        End Set
    End Property
    Public Property EndDate() As Date
        Get
            Return dtEndDate
        End Get
        Set(ByVal Value As Date)
            dtEndDate = Value
        End Set
    End Property
    Public Property IsAllowAgingMainParty() As Boolean
        Get
            Return blnIsAllowAgingMainParty
        End Get
        Set(ByVal Value As Boolean)
            blnIsAllowAgingMainParty = Value
        End Set
    End Property
    Public Property TransactionDateInt() As Integer
        Get
            Return dtTransDateInt
        End Get
        Set(ByVal Value As Integer)
            dtTransDateInt = Value
        End Set
    End Property

    ' fngetAllDetailsForReprint
    Public Property TransHdrID() As Integer
        Get
            Return intTrhID
        End Get
        Set(ByVal Value As Integer)
            intTrhID = Value
        End Set
    End Property
    Public Property DR_CR() As String
        Get
            Return strDRCR
        End Get
        Set(ByVal Value As String)
            strDRCR = Value
        End Set
    End Property
    Public Property PrevDR_CR() As String
        Get
            Return strPrevDRCR
        End Get
        Set(ByVal Value As String)
            strPrevDRCR = Value
        End Set
    End Property
    Public Property CC_ID() As Integer
        Get
            Return IntCCID
        End Get
        Set(ByVal Value As Integer)
            IntCCID = Value
        End Set
    End Property
    Public Property Amount() As Double
        Get
            Return dblAmount
        End Get
        Set(ByVal Value As Double)
            dblAmount = Value
        End Set
    End Property
    Public Property PrevAmount() As Double
        Get
            Return dblPrevAmount
        End Get
        Set(ByVal Value As Double)
            dblPrevAmount = Value
        End Set
    End Property
    Public Property Paid_To() As String
        Get
            Return strPaidTo
        End Get
        Set(ByVal Value As String)
            strPaidTo = Value
        End Set
    End Property
    Public Property AuditRemark() As String
        Get
            Return strAuditRemark
        End Get
        Set(ByVal Value As String)
            strAuditRemark = Value
        End Set
    End Property
    Public Property IsMemo() As Boolean
        Get
            Return blnMemo
        End Get
        Set(ByVal Value As Boolean)
            blnMemo = Value
        End Set
    End Property
    Public Property RevChg() As Boolean
        Get
            Return blnRevChg
        End Get
        Set(ByVal Value As Boolean)
            blnRevChg = Value
        End Set
    End Property
    Public Property LockStatus() As Integer
        Get
            Return blnLockStatus
        End Get
        Set(ByVal Value As Integer)
            blnLockStatus = Value
        End Set
    End Property
    Public Property ChequeNo() As String
        Get
            Return strChequeNo
        End Get
        Set(ByVal Value As String)
            strChequeNo = Value
        End Set
    End Property
    Public Property ChequeDate() As String
        Get
            Return dtChqDate
        End Get
        Set(ByVal Value As String)
            dtChqDate = Value
        End Set
    End Property
    Public Property ChequeClearingDate() As String
        Get
            Return dtChqClDate
        End Get
        Set(ByVal Value As String)
            dtChqClDate = Value
        End Set
    End Property
    Public Property EntryTable() As DataTable
        Get
            Return dtEntryDetails
        End Get
        Set(ByVal Value As DataTable)
            dtEntryDetails = Value
        End Set
    End Property
    Public Property DeletedIds() As String
        Get
            Return strDelIDs
        End Get
        Set(ByVal Value As String)
            strDelIDs = Value
        End Set
    End Property
    Public Property FirstTrdID() As Integer
        Get
            Return intTrdID
        End Get
        Set(ByVal Value As Integer)
            intTrdID = Value
        End Set
    End Property
    Public Property Narration() As String
        Get
            Return strNarration
        End Get
        Set(ByVal Value As String)
            strNarration = Value
        End Set
    End Property
    Public Property Mode() As String
        Get
            Return strMode
        End Get
        Set(ByVal Value As String)
            strMode = Value
        End Set
    End Property
    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal Value As String)
            strCriteria = Value
        End Set
    End Property
    Public Property PRA() As String
        Get
            Return strPRA
        End Get
        Set(ByVal Value As String)
            strPRA = Value
        End Set
    End Property
    Public Property Criteria1() As String
        Get
            Return strCriteria1
        End Get
        Set(ByVal Value As String)
            strCriteria1 = Value
        End Set
    End Property
    Public Property ConsiderComPeriodForNar() As Boolean
        Get
            Return blnNarComPeriod
        End Get
        Set(ByVal Value As Boolean)
            blnNarComPeriod = Value
        End Set
    End Property
    Public Property ConsiderSrNo() As Boolean
        Get
            Return blnConsiderSrNo
        End Get
        Set(ByVal Value As Boolean)
            blnConsiderSrNo = Value
        End Set
    End Property
    Public Property Message() As String
        Get
            Message = StrMsg
        End Get
        Set(ByVal Value As String)
            StrMsg = Value
        End Set
    End Property
    Public Property TrfIndex() As Integer
        Get
            Return intTrfIndex
        End Get
        Set(ByVal Value As Integer)
            intTrfIndex = Value
        End Set
    End Property
    Public Property PrevAcName() As String
        Get
            Return strPrevAcName
        End Get
        Set(ByVal Value As String)
            strPrevAcName = Value
        End Set
    End Property
    Public Property Place() As String
        Get
            Return strPlace
        End Get
        Set(ByVal Value As String)
            strPlace = Value
        End Set
    End Property
    Public Property SupPlace() As String
        Get
            Return strSupPlace
        End Get
        Set(ByVal Value As String)
            strSupPlace = Value
        End Set
    End Property
    Public Property MainCC() As String
        Get
            Return strMainCC
        End Get
        Set(ByVal Value As String)
            strMainCC = Value
        End Set
    End Property
    Public Property dt_Aging() As DataTable
        Get
            Return dtAging
        End Get
        Set(ByVal Value As DataTable)
            dtAging = Value
        End Set
    End Property
    Public Property EditedParty() As String
        Get
            Return strEditedParty
        End Get
        Set(ByVal Value As String)
            strEditedParty = Value
        End Set
    End Property

    'Tds fields on 24 Feb 2007
    Public Property TDSNatureID() As Integer
        Get
            Return intTDSNatureID
        End Get
        Set(ByVal value As Integer)
            intTDSNatureID = value
        End Set
    End Property
    Public Property CessPersent() As Double
        Get
            Return dblCessPercent
        End Get
        Set(ByVal value As Double)
            dblCessPercent = value
        End Set
    End Property
    Public Property CessAmount() As Double
        Get
            Return dblCessAmount
        End Get
        Set(ByVal value As Double)
            dblCessAmount = value
        End Set
    End Property
    Public Property SurChargeAmount() As Double
        Get
            Return dblSurAmount
        End Get
        Set(ByVal value As Double)
            dblSurAmount = value
        End Set
    End Property
    Public Property Cheque() As String
        Get
            Return strCheque
        End Get
        Set(ByVal value As String)
            strCheque = value
        End Set
    End Property
    Public Property Deleted() As DataTable
        Get
            Return DtDeleted
        End Get
        Set(ByVal Value As DataTable)
            DtDeleted = Value
        End Set
    End Property
    Public Property OrgParty() As String
        Get
            Return strOrgParty
        End Get
        Set(ByVal Value As String)
            strOrgParty = Value
        End Set
    End Property
    ' Frm mfg bank 
    Public Property Mfg() As DataTable
        Get
            Return DtMfg
        End Get
        Set(ByVal Value As DataTable)
            DtMfg = Value
        End Set
    End Property

    ' Labour Bill
    Public Property blnIsLabourBill() As Boolean
        Get
            Return IsLabourBill
        End Get
        Set(ByVal Value As Boolean)
            IsLabourBill = Value
        End Set
    End Property

    Public Property TransactionDate() As Date
        Get
            Return dtTransDate
        End Get
        Set(ByVal Value As Date)
            dtTransDate = Value
        End Set
    End Property
    Public Property Lock_Status() As Boolean
        Get
            Return blnLock_Status
        End Get
        Set(ByVal Value As Boolean)
            blnLock_Status = Value
        End Set
    End Property

    Public Property GrpCompanyId() As Integer
        Get
            Return intGrpCompanyId
        End Get
        Set(ByVal Value As Integer)
            intGrpCompanyId = Value
        End Set
    End Property
    Public Property IsSystemEntry() As Boolean
        Get
            Return blnIsSystemEntry
        End Get
        Set(ByVal Value As Boolean)
            blnIsSystemEntry = Value
        End Set
    End Property


    ''Criteria Here
    Public Property FormType() As String
        Get
            ' strFormType is compared with the exact texts "Export Group Data" in fngetPersons and
            ' "Export Person Data" in fnExportData. Other spellings silently take the default
            ' branch.
            Return strFormType
        End Get
        Set(ByVal Value As String)
            strFormType = Value
        End Set
    End Property
    Public Property GrTransNo() As String
        Get
            Return strGrTransNo
        End Get
        Set(ByVal Value As String)
            strGrTransNo = Value
        End Set
    End Property
    Public Property DtPoilicy() As DataTable
        Get
            DtPoilicy = dtPolicyentry
        End Get
        Set(ByVal Value As DataTable)
            dtPolicyentry = Value
        End Set
    End Property
    Public Property DebitCredit() As String
        Get
            Return strDC
        End Get
        Set(ByVal Value As String)
            strDC = Value
        End Set
    End Property
    Public Property TrNo() As String
        Get
            TrNo = strTrNo
        End Get
        Set(ByVal Value As String)
            strTrNo = Value
        End Set
    End Property
    Public Property Dividend() As DataTable
        Get
            Dividend = dtDividend
        End Get
        Set(ByVal Value As DataTable)
            dtDividend = Value
        End Set
    End Property
    Public Property ImportPayEntry() As Boolean
        Get
            Return blnImportPayentry
        End Get
        Set(ByVal Value As Boolean)
            blnImportPayentry = Value
        End Set
    End Property
    Public Property TrvExp() As DataTable
        Get
            TrvExp = dtTrvExp
        End Get
        Set(ByVal Value As DataTable)
            dtTrvExp = Value
        End Set
    End Property

    ' No claim bonus form 
    Public Property AcNameForJv() As String
        Get
            Return strAcNameforJv
        End Get
        Set(ByVal Value As String)
            strAcNameforJv = Value
        End Set
    End Property

    'Chq printing 20/1/09
    Public Property Accounts() As String
        Get
            Return strAccounts
        End Get
        Set(ByVal Value As String)
            strAccounts = Value
        End Set
    End Property
    Public Property ACPayeeOnly() As Boolean
        Get
            Return blnACPayeeOnly
        End Get
        Set(ByVal Value As Boolean)
            blnACPayeeOnly = Value
        End Set
    End Property
    Public Property ChangeAmount() As Double
        Get
            Return dblChangeAmount
        End Get
        Set(ByVal Value As Double)
            dblChangeAmount = Value
        End Set
    End Property
    Public Property ChangePercent() As Double
        Get
            Return dblChangePercent
        End Get
        Set(ByVal Value As Double)
            dblChangePercent = Value
        End Set
    End Property
    Public Property KasarChanged() As Boolean
        Get
            Return blnKasarChanged
        End Get
        Set(ByVal Value As Boolean)
            blnKasarChanged = Value
        End Set
    End Property
    Public Property TotalBagQty() As Integer
        Get
            Return intTotalBagQty
        End Get
        Set(ByVal Value As Integer)
            intTotalBagQty = Value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Sends the quote-doubled account name and the logged company id, and returns only the first
    ''' table. Any failure, including a result with no tables, returns Nothing.
    ''' </summary>
    Public Function fnCCApplicableTdsPer() As DataTable
        Dim dsCCApplicableTdsPer As New DataSet
        Dim dtCCApplicableTdsPer As New DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtCCApplicableTdsPer = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, "USP_GetCCApplicabilityTdsPer  '" & Replace(Me.strACName, "'", "''") & "'," & intLoggedCompanyID).Tables(0)

        Catch ex As Exception
            dtCCApplicableTdsPer = Nothing
        Finally
            conn.Close()
        End Try
        Return dtCCApplicableTdsPer
    End Function
    ''' <summary>
    ''' The logged company id is the only argument and is sent unquoted. The whole DataSet is
    ''' returned, or Nothing on any failure.
    ''' </summary>
    Public Function fnGetAutocompleteforPaymentEntry() As DataSet
        Dim dsAotoComplete As New DataSet
        Dim dtAotoComplete As New DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dsAotoComplete = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, "USP_GetAutocompleteforPaymentEntry  " & Me.intLoggedCompanyID & "")

        Catch ex As Exception
            dsAotoComplete = Nothing
        Finally
            conn.Close()
        End Try
        Return dsAotoComplete
    End Function
#Region "Current Balance.."

    ''' <summary>
    ''' Returns the first table of the balance result. An error from the procedure, or a result with
    ''' no tables, returns Nothing.
    ''' </summary>
    Public Function fnCalculateBalance() As DataTable
        Dim dsCalc_Balance As New DataSet
        Dim dtCalc_Balance As New DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The as-on date is sent as dd-MMM-yyyy, with invariant-culture month names. The
            ' start and end dates are sent as yyyyMMdd, eight digits with no separators. Account
            ' name and transaction number have quotes doubled.
            strSql = "Execute USP_CurrentBalance '" & Replace(strACName, "'", "''") & "', '" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', " & intLoggedCompanyID & ",'" & Replace(strTransNo, "'", "''") & "','" & Format(dtStartDate, "yyyyMMdd") & "','" & Format(dtEndDate, "yyyyMMdd") & "'"
            dsCalc_Balance = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dtCalc_Balance = dsCalc_Balance.Tables(0)
        Catch ex As Exception
            dtCalc_Balance = Nothing
        Finally
            conn.Close()
        End Try
        Return dtCalc_Balance
    End Function

#End Region

#Region "Pay From/To Ac.."

    ''' <summary>
    ''' The pay-from procedure takes the document id first and the company id second. fnGetPayToAc
    ''' sends the same two values in the opposite order.
    ''' </summary>
    Public Function fnGetPayFromAc() As DataTable
        Dim dsFromAc As New DataSet
        Dim dtFromAc As New DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_GetPayFromAc " & intDocID & "," & intLoggedCompanyID
            dsFromAc = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dtFromAc = dsFromAc.Tables(0)
        Catch ex As Exception
            dtFromAc = Nothing
        Finally
            conn.Close()
        End Try
        Return dtFromAc
    End Function
    ''' <summary>
    ''' Same arguments as fnGetPayFromAc, document id then company id. The first table is returned,
    ''' or Nothing on any failure.
    ''' </summary>
    Public Function fnGetACForReport() As DataTable
        Dim dsFromAc As New DataSet
        Dim dtFromAc As New DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_GetACForReport " & intDocID & "," & intLoggedCompanyID
            dsFromAc = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dtFromAc = dsFromAc.Tables(0)
        Catch ex As Exception
            dtFromAc = Nothing
        Finally
            conn.Close()
        End Try
        Return dtFromAc
    End Function
    ''' <summary>
    ''' The leading Execute keeps the call valid even if other statements come before it in the
    ''' batch. A bare procedure name runs only as the first statement of a batch.
    ''' </summary>
    Public Function fnGetACForReportForChqPrint() As DataTable
        Dim dsFromAc As New DataSet
        Dim dtFromAc As New DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetACForReportForChqPrint " & intDocID & "," & intLoggedCompanyID
            dsFromAc = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dtFromAc = dsFromAc.Tables(0)
        Catch ex As Exception
            dtFromAc = Nothing
        Finally
            conn.Close()
        End Try
        Return dtFromAc
    End Function


    ''' <summary>
    ''' Company id comes before document id here, unlike the three account readers above.
    ''' </summary>
    Public Function fnGetPayToAc() As DataTable
        Dim dsToAC As New DataSet
        Dim dtToAc As New DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Usp_GetPayToAc " & intLoggedCompanyID & "," & intDocID
            dsToAC = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dtToAc = dsToAC.Tables(0)

        Catch ex As Exception
            dtToAc = Nothing
        Finally
            conn.Close()
        End Try

        Return dtToAc

    End Function

#End Region

#Region "Criteria Builder.."

    ''' <summary>
    ''' The only method in this class that passes its input as a SqlParameter, so strView needs no
    ''' quote doubling. The whole DataSet is returned, or Nothing on any failure.
    ''' </summary>
    Public Function fnGetFieldsForCriteriaBuilder() As DataSet
        Dim dsGetFieldsforCrtBuilder As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dsGetFieldsforCrtBuilder = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_SelectColumnsForCriteria @View", New SqlParameter("@View", strView))
        Catch ex As Exception
            dsGetFieldsforCrtBuilder = Nothing
        Finally
            conn.Close()
        End Try
        Return dsGetFieldsforCrtBuilder
    End Function


#End Region

End Class
