' Reads and writes income-tax bank accounts, company checks, document parameters and master/detail
' lookups through stored procedures built as SQL text. Each method reads class fields that callers
' set first through the properties here, so values must be assigned before the matching call.
' Every method opens the shared conn only when it is closed, after fnAttachConnection for the User
' database, and closes it in Finally. Failures never throw to the caller: they come back as False,
' Nothing or an error string, and only the two bank-account methods and fnSaveDocParam log through
' FnLogDlError.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Math
Imports System.globalization
Imports Microsoft.VisualBasic
Imports System.Convert
Imports libMessages.Messages
Imports SolleTix.Spectrum
Imports System.Drawing.Imaging
Imports libDAAB


Partial Public Class clsDataLayer
    ''' <summary>
    ''' Sends the fields set through BankID, BankName, BranchName, IFSCCode, AccountType,
    ''' AccountNumber and IsRefundAccount, with intId, in one EXEC statement. Returns True once the
    ''' statement runs without an exception.
    ''' </summary>
    Public Function fnSaveITBankAccount() As Boolean
        Dim strSQL As String = ""
        Try
            ' The connection is opened only when closed, but Finally closes it even if it was
            ' already open before the call.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Text values have single quotes doubled and are wrapped in quotes, while numbers and
            ' the flag go in bare. For example, BankID 3, intId 7, bank name St. Mary's and a
            ' refund account produce EXEC brarevo.Usp_SaveITBankAccount 3,7,'St. Mary''s',...,1.
            strSQL = "EXEC brarevo.Usp_SaveITBankAccount " & intBankID & "," & intId & ",'" & Replace(strITRBankName, "'", "''") & "','" & Replace(strBranchName, "'", "''") & "','" & Replace(strIFSCCode, "'", "''") & "','" & Replace(strAccountType, "'", "''") & "','" & Replace(strAccountNumber, "'", "''") & "'," & IIf(blnIsRefundAccount, 1, 0)
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSQL)
            Return (True)
        Catch ex As Exception
            ' Any failure, including a failed open, is logged and returns False.
            FnLogDlError(ex, strSQL, "clsDataLayer.fnSaveITBankAccount")
            Return (False)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by intBankID and intId only, so those two fields must be set first. Any failure is
    ''' logged with the statement text and returns False.
    ''' </summary>
    Public Function fnDeleteITBankAccount() As Boolean
        Dim strSQL As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSQL = "EXEC brarevo.Usp_DeleteITBankAccount " & intBankID & "," & intId
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSQL)
            Return (True)
        Catch ex As Exception
            FnLogDlError(ex, strSQL, "clsDataLayer.fnDeleteITBankAccount")
            Return (False)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' BankID through IsRefundAccount only read and write the fields that fnSaveITBankAccount
    ''' concatenates into its command. fnDeleteITBankAccount uses BankID alone of these.
    ''' </summary>
    Public Property BankID() As Integer
        Get
            Return intBankID
        End Get
        Set(ByVal value As Integer)
            intBankID = value
        End Set
    End Property

    Public Property BankName() As String
        Get
            Return strITRBankName
        End Get
        Set(ByVal value As String)
            strITRBankName = value
        End Set
    End Property

    Public Property BranchName() As String
        Get
            Return strBranchName
        End Get
        Set(ByVal value As String)
            strBranchName = value
        End Set
    End Property

    Public Property IFSCCode() As String
        Get
            Return strIFSCCode
        End Get
        Set(ByVal value As String)
            strIFSCCode = value
        End Set
    End Property

    Public Property AccountType() As String
        Get
            Return strAccountType
        End Get
        Set(ByVal value As String)
            strAccountType = value
        End Set
    End Property

    Public Property AccountNumber() As String
        Get
            Return strAccountNumber
        End Get
        Set(ByVal value As String)
            strAccountNumber = value
        End Set
    End Property

    Public Property IsRefundAccount() As Boolean
        Get
            Return blnIsRefundAccount
        End Get
        Set(ByVal value As Boolean)
            blnIsRefundAccount = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the procedure's scalar result as a string, checked against intId, strName and
    ''' strShortName. On any exception it returns "Error:- " followed by the exception text instead
    ''' of logging, so callers must tell errors apart by that prefix.
    ''' </summary>
    Public Function fnIsDuplicateCompany() As String
        Dim strsql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strsql = "Execute Usp_CallDuplicateCompany " & intId & ", '" & Replace(strName, "'", "''") & "', '" & Replace(strShortName, "'", "''") & "'"
            Return (SqlHelper.ExecuteScalar(conn, CommandType.Text, strsql))

        Catch ex As Exception
            Return ("Error:- " + ex.ToString)
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnIsGroupCompany() As Boolean
        Dim strsql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strsql = "Execute Usp_IsGroupCompany " & intId
            ' Takes the first column of the first row of the first table and converts it to
            ' Boolean. A missing row or a value that cannot convert raises an exception, so False
            ' also stands for failure.
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strsql).Tables(0).Rows(0)(0))

        Catch ex As Exception
            Return (False)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as fnIsGroupCompany for intId, with a different procedure. Errors are swallowed
    ''' and returned as False, without logging.
    ''' </summary>
    Public Function fnIsLastGroupCompany() As Boolean
        Dim strsql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strsql = "Execute Usp_IsLastGroupCompany " & intId
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strsql).Tables(0).Rows(0)(0))

        Catch ex As Exception
            Return (False)
        Finally
            conn.Close()
        End Try
    End Function
    Public Property DocType() As String
        Get
            Return strDocType
        End Get
        Set(ByVal value As String)
            strDocType = value
        End Set
    End Property

    ''' <summary>
    ''' CommonNarr through LetterHead hold the values that fnSaveDocParam sends along with intDocID
    ''' and strUserID.
    ''' </summary>
    Public Property CommonNarr() As Boolean
        Get
            Return blnCommonNarr
        End Get
        Set(ByVal value As Boolean)
            blnCommonNarr = value
        End Set
    End Property

    ''' <summary>
    ''' Logincom is backed by blnLogin, which fnSaveDocParam sends as its fifth argument.
    ''' </summary>
    Public Property Logincom() As Boolean
        Get
            Return blnLogin
        End Get
        Set(ByVal value As Boolean)
            blnLogin = value
        End Set
    End Property

    Public Property NarrMode() As String
        Get
            Return strNarrMode
        End Get
        Set(ByVal value As String)
            strNarrMode = value
        End Set
    End Property

    Public Property AllowPost() As Boolean
        Get
            Return blnAllowpost
        End Get
        Set(ByVal value As Boolean)
            blnAllowpost = value
        End Set
    End Property

    Public Property WarnOnNag() As Boolean
        Get
            Return blnWarnOnNag
        End Get
        Set(ByVal value As Boolean)
            blnWarnOnNag = value
        End Set
    End Property

    Public Property TakeVoucher() As Boolean
        Get
            Return blnTakeVoucher
        End Get
        Set(ByVal value As Boolean)
            blnTakeVoucher = value
        End Set
    End Property

    Public Property ShowLedger() As Boolean
        Get
            Return blnShowLedger
        End Get
        Set(ByVal value As Boolean)
            blnShowLedger = value
        End Set
    End Property

    Public Property PrintVoucher() As Boolean
        Get
            Return blnPrintVoucher
        End Get
        Set(ByVal value As Boolean)
            blnPrintVoucher = value
        End Set
    End Property

    ''' <summary>
    ''' LetterHead is a string backed by rbtLetterHead and is sent quoted as the last procedure
    ''' argument.
    ''' </summary>
    Public Property LetterHead() As String
        Get
            Return rbtLetterHead
        End Get
        Set(ByVal value As String)
            rbtLetterHead = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the procedure with no arguments, since appending "" adds nothing. Returns its first
    ''' table, or Nothing on any failure, which is not logged.
    ''' </summary>
    Public Function fnFillDocName() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' strSql here is a class-level field, so the statement text stays set after the call
            ' and is shared with the other methods that use it.
            strSql = "Execute UspGet_Doc_Name " & ""
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the parameter rows for intDocID and returns the first table, or Nothing on failure.
    ''' </summary>
    Public Function fnSetControlOnDocType() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' intDocID is sent as a quoted literal, so 12 becomes '12'.
            strSql = "Execute Usp_GetParam '" & intDocID & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Saves all document parameters for intDocID in one statement inside a transaction. Returns
    ''' True after the commit, or False after logging and rolling back.
    ''' </summary>
    Public Function fnSaveDocParam() As Boolean
        Dim sqltrn As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' If opening the connection or beginning the transaction throws, sqltrn stays Nothing
            ' and the Catch skips the rollback.
            sqltrn = conn.BeginTransaction("Policy")
            ' The argument order is fixed: doc id, narration mode, then CommonNarr, AllowPost,
            ' Login, WarnOnNag, TakeVoucher, ShowLedger and PrintVoucher as 1 or 0, then the user
            ' id. The procedure matches these by position.
            strSql = "Execute Usp_SaveEdit_DocParameter  '" & intDocID & "','" & Replace(strNarrMode, "'", "''") & "'," & IIf(blnCommonNarr, 1, 0) & "," & IIf(blnAllowpost, 1, 0) & "," & IIf(blnLogin, 1, 0) & "," & IIf(blnWarnOnNag, 1, 0) & _
            "," & IIf(blnTakeVoucher, 1, 0) & "," & IIf(blnShowLedger, 1, 0) & "," & IIf(blnPrintVoucher, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "'"
            ' The letterhead is appended as the final argument after the user id.
            strSql = strSql & ",'" & Replace(rbtLetterHead, "'", "''") & "'"
            ' The statement runs on the transaction overload so it joins sqltrn, which is bound to
            ' conn.
            SqlHelper.ExecuteNonQuery(sqltrn, CommandType.Text, strSql)
            sqltrn.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveDocParam")
            If sqltrn IsNot Nothing Then sqltrn.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' The batch starts with the procedure name and has no EXEC, which SQL Server accepts only when
    ''' the call is the first statement of the batch. Filters by intLoggedCompanyID and strCriteria
    ''' and returns the first table, or Nothing on failure.
    ''' </summary>
    Public Function fnSelectMasterForMasterDetailsEditForSelectedCol() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strsqlvou As String = "Usp_SelectMasterForMasterDetailsEditForSelectedCol " & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strsqlvou).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sends strView as a quoted argument and returns the first table of column rows, or Nothing on
    ''' failure.
    ''' </summary>
    Public Function fnGetColumnsforMasterdetail() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strsqlvou As String = "Usp_SelectColumnsForCriteriaforAccountsDetails '" & Replace(strView, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strsqlvou).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other readers, this returns the whole DataSet so every result set of the
    ''' procedure reaches the caller. It filters by intLoggedCompanyID and strgpname and returns
    ''' Nothing on failure.
    ''' </summary>
    Public Function fnShowDetailsForMasterDetailsEdit() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strsqlvou As String = "Usp_SelectMasterForMasterDetailsEdit " & intLoggedCompanyID & ",'" & Replace(strgpname, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strsqlvou)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
End Class
