' Account records and date-range master rows are read and written in SQL Server through SqlHelper,
' and property accessors expose the class fields those calls use. Each database method opens the
' shared conn when it is closed, runs a stored procedure as a text command and closes conn in its
' Finally block, so the connection is closed after every such call. Parameterised calls build
' SqlParameter arrays with fnTextParam and fnValueParam, and fnExecuteText names them
' positionally, so array order must match the procedure's parameter order. Callers set properties
' first; the save, delete and date-range methods read those fields. Exceptions inside the Try
' blocks become Nothing or False instead of propagating.
Option Strict Off
Option Explicit On
Imports libDAAB
Imports System.Data.SqlClient
Imports System
Partial Public Class clsDataLayer

    ''' <summary>
    ''' Builds an unnamed VarChar parameter; Size -1 makes it varchar(max). Nothing is sent as an
    ''' empty string, not a database null, and any other value goes through CStr, so an integer
    ''' company ID of 12 is sent as the text "12". fnExecuteText assigns the name later.
    ''' </summary>
    Private Shared Function fnTextParam(ByVal value As Object) As SqlParameter
        Dim param As New SqlParameter()
        param.SqlDbType = SqlDbType.VarChar
        param.Size = -1
        param.Value = If(value Is Nothing, "", CStr(value))
        Return param
    End Function

    ''' <summary>
    ''' No SqlDbType is set, so SqlClient infers the type from the value's runtime type. Nothing
    ''' becomes DBNull.Value, and DBNull.Value passed in is kept as a database null.
    ''' </summary>
    Private Shared Function fnValueParam(ByVal value As Object) As SqlParameter
        Dim param As New SqlParameter()
        param.Value = If(value Is Nothing, DBNull.Value, value)
        Return param
    End Function

    Private Shared Function fnExecuteText(ByVal strProc As String, ByVal params As SqlParameter()) As String
        Dim names(params.Length - 1) As String
        For intIndex As Integer = 0 To params.Length - 1
            params(intIndex).ParameterName = "@p" & intIndex
            names(intIndex) = params(intIndex).ParameterName
        Next
        Return "Execute " & strProc & " " & String.Join(", ", names)
    End Function

    ''' <summary>
    ''' Sends strState to USP_CheckForState and returns True only when the first cell of the first
    ''' row renders as exactly "True", which is how a bit value of 1 prints. Any other value, an
    ''' empty result (Rows(0) throws) or a connection error gives False.
    ''' </summary>
    Public Function fnCheckForState() As Boolean
        Try
            ' Opening only when closed lets the method reuse an open connection, but the Finally
            ' still closes it, so a caller cannot keep conn open across these calls.
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim params As SqlParameter() = {fnTextParam(strState)}
            strSql = fnExecuteText("USP_CheckForState", params)
            If SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql, params).Tables(0).Rows(0).Item(0).ToString = "True" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetAllGroupsIdName() As DataTable
        Dim dsgetAllGroupsName As New DataSet

        ' This local strSql shadows the class-level field, so this method leaves the shared
        ' command text untouched.
        Dim strSql As String = ""
        Try
            ' The company ID is concatenated into the text unquoted, so 5 gives "Execute
            ' usp_GetGroupsName 5"; the trailing empty string adds nothing.
            strSql = "Execute usp_GetGroupsName " & intLoggedCompanyID & ""
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dsgetAllGroupsName = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
        ' This runs after the Try, so an exception here reaches the caller instead of being turned
        ' into Nothing.
        Return dsgetAllGroupsName.Tables(0)
    End Function
    ''' <summary>
    ''' The properties from here down only read and write class fields; fnSaveAccountDetails sends
    ''' these same fields, so their values at save time decide what is stored.
    ''' </summary>
    Public Property TypeOfSupplier() As String
        Get
            Return strTypeOfSupp
        End Get
        Set(ByVal Value As String)
            strTypeOfSupp = Value
        End Set
    End Property
    Public Property PartyEccNo() As String
        Get
            Return strPartyEccNo
        End Get
        Set(ByVal Value As String)
            strPartyEccNo = Value
        End Set
    End Property
    Public Property BillPrefix() As String
        Get
            Return strbillprefix
        End Get
        Set(ByVal Value As String)
            strbillprefix = Value
        End Set
    End Property
    Public Property Tan() As String
        Get
            Return strTan
        End Get
        Set(ByVal Value As String)
            strTan = Value
        End Set
    End Property
    Public Property GrpId() As Integer
        Get
            Return intGrpId
        End Get
        Set(ByVal Value As Integer)
            intGrpId = Value
        End Set
    End Property
    Public Property DocThro() As String
        Get
            Return strDocThro
        End Get
        Set(ByVal Value As String)
            strDocThro = Value
        End Set
    End Property
    Public Property DocAddress() As String
        Get
            Return strDocAddress
        End Get
        Set(ByVal Value As String)
            strDocAddress = Value
        End Set
    End Property
    Public Property PartyHead() As String
        Get
            Return strPartHead
        End Get
        Set(ByVal Value As String)
            strPartHead = Value
        End Set
    End Property
    Public Property SName() As String
        Get
            Return strSName
        End Get
        Set(ByVal Value As String)
            strSName = Value
        End Set
    End Property
    Public Property GSTCountry() As String
        Get
            Return strGstcountry
        End Get
        Set(ByVal Value As String)
            strGstcountry = Value
        End Set
    End Property
    Public Property GSTCurr() As String
        Get
            Return strGstcurr
        End Get
        Set(ByVal Value As String)
            strGstcurr = Value
        End Set
    End Property

    Public Property BillingPlan() As String
        Get
            Return strbillingPlan
        End Get
        Set(ByVal Value As String)
            strbillingPlan = Value
        End Set
    End Property
    Public Property MRate() As Double
        Get
            Return dblMRate
        End Get
        Set(ByVal Value As Double)
            dblMRate = Value
        End Set
    End Property

    Public Property Division() As String
        Get
            Return strdivision
        End Get
        Set(ByVal Value As String)
            strdivision = Value
        End Set
    End Property
    Public Property Range() As String
        Get
            Return strRange
        End Get
        Set(ByVal Value As String)
            strRange = Value
        End Set
    End Property

    Public Function fnFillComboForAccount() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The ID is wrapped in quotes, so 7 produces "Execute usp_GetAccountName '7' " and
            ' reaches the procedure as a string literal.
            strSql = "Execute usp_GetAccountName '" & intCompanyId & "' "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnFillComboForState() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Takes no arguments; the first result table is returned, or Nothing if the call
            ' fails.
            strSql = "Execute usp_GetStateList"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnFillComboForGstCountry() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute usp_GetGSTCountryList"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnFillComboForGstCurr() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute usp_GetGSTCurrList"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the whole DataSet, so every result set the procedure produces reaches the caller,
    ''' not just the first table.
    ''' </summary>
    Public Function fnFillControlsForAccountDtyl() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim params As SqlParameter() = {fnTextParam(strName), fnValueParam(intCompanyId)}
            strSql = fnExecuteText("Usp_GetControlsOfAccountDtl", params)
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql, params)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnSaveAccountDetails() As Boolean
        ' Never assigned, so it holds the DateTime default; comparing a date field to it detects a
        ' date that was never set.
        Dim dtTemp As DateTime
        Dim tran As SqlTransaction = Nothing
        Try
            Dim tmpIsOMS As Integer, tmpPrintLTUdtls As Integer
            ' The procedure receives 1 or 0 for these flags instead of Boolean values.
            If blnIsOMS = True Then
                tmpIsOMS = 1
            Else
                tmpIsOMS = 0
            End If
            If blnPrintLUTdtls = True Then
                tmpPrintLTUdtls = 1
            Else
                tmpPrintLTUdtls = 0
            End If
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Starting the transaction after the connection is open ties the save to conn; it is
            ' committed on success and rolled back in the Catch.
            tran = conn.BeginTransaction("AccountDetails")
            ' An empty bill prefix is replaced by the four-character text "NULL", sent as ordinary
            ' VarChar rather than a database null. The field itself is overwritten, so BillPrefix
            ' returns "NULL" after the call.
            If strbillprefix = "" Or strbillprefix = Nothing Then strbillprefix = "NULL"
            Dim tinDateParam As SqlParameter
            ' An unset TIN date goes as a database null; a set one is formatted as yyyyMMdd and
            ' converted to an eight-digit integer, so the procedure receives a number, not a date.
            If dtAC_TINDate = dtTemp Then
                tinDateParam = fnValueParam(DBNull.Value)
            Else
                tinDateParam = fnValueParam(CInt(Format(dtAC_TINDate, "yyyyMMdd")))
            End If
            Dim cstDateParam As SqlParameter
            If dtAC_CSTDate = dtTemp Then
                cstDateParam = fnValueParam(DBNull.Value)
            Else
                cstDateParam = fnValueParam(CInt(Format(dtAC_CSTDate, "yyyyMMdd")))
            End If
            ' Order here is the procedure's positional parameter order. Inserting or moving an
            ' entry shifts every later @p name. Numeric fields such as intCompanyId and intGrpId
            ' go as text, while the fnValueParam entries keep their own types.
            Dim params As SqlParameter() = { _
                fnTextParam(strName), fnTextParam(stradd1), fnTextParam(stradd2), fnTextParam(strCity), fnTextParam(strPinCode), _
                fnTextParam(strState), fnTextParam(strContPerson1), fnTextParam(strTelephone), fnTextParam(strfax), fnTextParam(stremailid), _
                fnTextParam(strPan), fnTextParam(strTan), fnTextParam(intCompanyId), fnTextParam(intGrpId), fnTextParam(strbillprefix), _
                fnTextParam(strArea), fnTextParam(strCountry), fnTextParam(strwebsite), fnTextParam(strCPMobileNo1), fnTextParam(strContPerson2), _
                fnTextParam(strCPMobileNo2), fnTextParam(strContPerson3), fnTextParam(strCPMobileNo3), fnTextParam(strAC_TINNo), tinDateParam, _
                fnTextParam(strAC_CSTNo), cstDateParam, fnValueParam(tmpIsOMS), fnTextParam(strTaxAc), fnValueParam(intAC_Credit_Days), _
                fnValueParam(dblCrLimit), fnTextParam(strDisp_Thru), fnTextParam(strSalesMan), fnTextParam(strPaymentTerms), fnValueParam(dblDiscount), _
                fnTextParam(strDocThro), fnTextParam(strDocAddress), fnTextParam(strPartHead), fnTextParam(strPartyEccNo), fnTextParam(strSName), _
                fnValueParam(dblMRate), fnTextParam(strbillingPlan), fnTextParam(strTypeOfSupp), fnTextParam(strdivision), fnTextParam(strRange), _
                fnTextParam(StrServTaxRegNo), fnTextParam(StrServProvided), _
                fnTextParam(strServiceUserName), fnTextParam(strServicePassword), fnTextParam(strExciseUserName), fnTextParam(strExcisePassword), _
                fnTextParam(chrSerExciseType), fnTextParam(chrReturnType), fnTextParam(chrSSI), fnValueParam(IIf(blnRevenue = True, 1, 0)), _
                fnTextParam(strStateCode), fnTextParam(strAC_GSTINNo), fnTextParam(strTaxAc2), _
                fnTextParam(strGSTUserName), fnTextParam(strGSTPassword), _
                fnValueParam(tmpPrintLTUdtls), _
                fnValueParam(DBLDistance), _
                fnTextParam(strDispThGST), _
                fnTextParam(strGstcountry), _
                fnTextParam(strGstcurr), _
                fnTextParam(strudyam)}
            strSql = fnExecuteText("Usp_SaveEdit_AccountDtl", params)

            ' The transaction overload runs the command on the transaction's connection, which is
            ' required once a transaction is open on conn.
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql, params)
            tran.Commit()
            Return True
        Catch ex As Exception
            ' Logs a fixed procedure label rather than strSql, so the log shows which call failed
            ' but not its parameter placeholders.
            Call modDlErrorLog.FnLogDlError(ex, "Execute Usp_SaveEdit_AccountDtl", "clsDataLayer.fnSaveAccountDetails")
            ' tran is still Nothing if the failure happened before BeginTransaction, for example
            ' while opening the connection, so rollback is skipped then.
            If tran IsNot Nothing Then tran.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetTaxAccountforAcc_Dtl() As DataTable
        'Created for tax_account
        Dim dsGetTaxAccountName As DataTable = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' No Execute keyword is used; SQL Server runs a bare procedure name when it is the
            ' first statement of the batch. The company ID is concatenated after the name as an
            ' unquoted argument.
            strSql = "Usp_GetTaxAccountforAcc_Dtl  " & intLoggedInCompanyId & ""
            dsGetTaxAccountName = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            dsGetTaxAccountName = Nothing
        Finally
            conn.Close()
        End Try
        Return dsGetTaxAccountName
    End Function
    Public Function fnDeleteAccountDetails() As Boolean
        Dim tran As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("AccountDetails")
            Dim params As SqlParameter() = {fnTextParam(strName)}
            strSql = fnExecuteText("Usp_DeleteAccountDetails", params)
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql, params)
            tran.Commit()
            Return True
        Catch ex As Exception
            Call modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteAccountDetails")
            If tran IsNot Nothing Then tran.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnGetAutocompleteDataforAcc_Dtl() As DataSet
        'for getting auto complete data in account name
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' As with the tax-account query, the bare procedure name relies on being the batch's
            ' first statement.
            strSql = "Get_GetAutoCompleteDateForAccDtl "

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rows here are deleted first by fnAddEditDateRange, each identified by its Type, Start Date
    ''' and End Date columns.
    ''' </summary>
    Public Property DeleteRows() As DataTable
        Get
            Return dtDelRow
        End Get
        Set(ByVal Value As DataTable)
            dtDelRow = Value
        End Set
    End Property
    Public Property RangeName() As String
        Get
            Return strRangeName
        End Get
        Set(ByVal Value As String)
            strRangeName = Value
        End Set
    End Property
    Public Property DRType() As String
        Get
            Return strDRType
        End Get
        Set(ByVal Value As String)
            strDRType = Value
        End Set
    End Property
    Public Property OrdNo() As Integer
        Get
            Return intOrdNo
        End Get
        Set(ByVal Value As Integer)
            intOrdNo = Value
        End Set
    End Property
    ''' <summary>
    ''' fnUpdateDateRange reads previous values from the row's PrevType, PrevStartDate and
    ''' PrevEndDate columns, not from these fields.
    ''' </summary>
    Public Property PrevStartDate() As DateTime
        Get
            Return dtpPrevSTDate
        End Get
        Set(ByVal Value As DateTime)
            dtpPrevSTDate = Value
        End Set
    End Property
    Public Property PrevEndDate() As DateTime
        Get
            Return dtpPrevEDDate
        End Get
        Set(ByVal Value As DateTime)
            dtpPrevEDDate = Value
        End Set
    End Property
    Public Property PrevType() As String
        Get
            Return strPrevType
        End Get
        Set(ByVal Value As String)
            strPrevType = Value
        End Set
    End Property
    ''' <summary>
    ''' fnAddEditDateRange uses each row's RowState in this table to choose between insert and
    ''' update.
    ''' </summary>
    Public Property DR() As DataTable
        Get
            Return dtDR
        End Get
        Set(ByVal Value As DataTable)
            dtDR = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the date ranges for strDRType, or Nothing on failure; the local strQuery keeps the
    ''' shared strSql unchanged.
    ''' </summary>
    Public Function fnGetDateRangeMatser() As DataTable
        Dim dtDateRange As New DataTable
        Dim strQuery As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim params As SqlParameter() = {fnTextParam(strDRType)}
            strQuery = fnExecuteText("USP_GetDateRangeMaster", params)
            dtDateRange = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery, params).Tables(0)
        Catch ex As Exception
            dtDateRange = Nothing
        Finally
            conn.Close()
        End Try
        Return dtDateRange
    End Function

    ''' <summary>
    ''' Reads the Type, Start Date, End Date, Range Name, Order No and Lock columns of the row;
    ''' dates go as yyyyMMdd text and Lock as 1 or 0, with strUserID appended last. A missing column
    ''' or a DBNull Lock throws and yields False. There is no transaction, so each call commits on
    ''' its own.
    ''' </summary>
    Public Function fnAddDateRange(ByVal dr As DataRow) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String
            With dr
                Dim params As SqlParameter() = { _
                    fnTextParam(CStr(.Item("Type"))), fnTextParam(Format(.Item("Start Date"), "yyyyMMdd")), fnTextParam(Format(.Item("End Date"), "yyyyMMdd")), _
                    fnTextParam(CStr(.Item("Range Name"))), fnValueParam(.Item("Order No")), fnValueParam(IIf(CBool(.Item("Lock")), 1, 0)), fnTextParam(strUserID)}
                strQuery = fnExecuteText("USP_AddDateRange", params)
                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQuery, params)
            End With
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The row's Prev columns identify the stored range to change, and the current columns give its
    ''' new values; the parameter order must stay previous-key after new values as the procedure
    ''' expects.
    ''' </summary>
    Public Function fnUpdateDateRange(ByVal dr As DataRow) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String
            With dr
                Dim params As SqlParameter() = { _
                    fnTextParam(CStr(.Item("Type"))), fnTextParam(Format(.Item("Start Date"), "yyyyMMdd")), fnTextParam(Format(.Item("End Date"), "yyyyMMdd")), _
                    fnTextParam(CStr(.Item("PrevType"))), fnTextParam(Format(.Item("PrevStartDate"), "yyyyMMdd")), fnTextParam(Format(.Item("PrevEndDate"), "yyyyMMdd")), _
                    fnTextParam(CStr(.Item("Range Name"))), fnValueParam(.Item("Order No")), fnValueParam(IIf(CBool(.Item("Lock")), 1, 0)), fnTextParam(strUserID)}
                strQuery = fnExecuteText("USP_UpdateDateRange", params)
                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQuery, params)
            End With
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only Type and the two dates identify the range to delete, so those three columns must still
    ''' be readable from the row.
    ''' </summary>
    Public Function fnDeleteDateRange(ByVal dr As DataRow) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String
            With dr
                Dim params As SqlParameter() = { _
                    fnTextParam(CStr(.Item("Type"))), fnTextParam(Format(.Item("Start Date"), "yyyyMMdd")), fnTextParam(Format(.Item("End Date"), "yyyyMMdd"))}
                strQuery = fnExecuteText("USP_DeleteDateRange", params)
                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQuery, params)
            End With
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Applies pending edits in order: all deletions from dtDelRow first, stopping at the first
    ''' failure, then inserts for Added rows and updates for Modified rows of dtDR. Unchanged rows
    ''' are skipped and leave blnResult True. Each call commits separately, so rows processed before
    ''' a failure stay changed in the database. If both tables are Nothing or empty, blnResult keeps
    ''' its default and the method returns False; if deletions succeed and dtDR is empty, it returns
    ''' True.
    ''' </summary>
    Public Function fnAddEditDateRange() As Boolean
        Dim blnResult As Boolean
        Try
            Dim intRow As Integer
            If dtDelRow IsNot Nothing AndAlso dtDelRow.Rows.Count > 0 Then
                For intRow = 0 To dtDelRow.Rows.Count - 1
                    blnResult = fnDeleteDateRange(dtDelRow.Rows(intRow))
                    If Not blnResult Then Return False
                Next
            End If
            If dtDR IsNot Nothing AndAlso dtDR.Rows.Count > 0 Then
                blnResult = True
                For intRow = 0 To dtDR.Rows.Count - 1
                    ' RowState is not reset here, so calling this again without AcceptChanges
                    ' sends the same inserts and updates again.
                    If dtDR.Rows(intRow).RowState = DataRowState.Added Then
                        blnResult = fnAddDateRange(dtDR.Rows(intRow))
                    ElseIf dtDR.Rows(intRow).RowState = DataRowState.Modified Then
                        blnResult = fnUpdateDateRange(dtDR.Rows(intRow))
                    End If
                    If Not blnResult Then
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            blnResult = False
        Finally
            ' Each helper has already closed conn; closing a closed SqlConnection does nothing, so
            ' this is harmless on every path.
            conn.Close()
        End Try
        Return blnResult
    End Function

End Class
