Option Strict Off
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports libDAAB

Imports System.Data.Common


Partial Public Class clsDataLayer


    ''' <summary>
    ''' Loads the breakdown of the transaction named by strTransNo for the logged-in company and
    ''' returns the whole DataSet, or Nothing if opening, building or running the call throws. For
    ''' example, strTransNo "JV/12" and company 3 give "Execute USP_GetTransactionDetailsforJv
    ''' 'JV/12',3".
    ''' </summary>
    Public Function fnGetBrakupdtlforBankandJV() As DataSet
        Dim dtBrDtlDs As New DataSet
        Dim tab As DataTable = New DataTable
        Try

                ' The connection is attached and opened only when closed, but the Finally block
                ' closes it in every case, so a connection the caller had open comes back closed.
                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If
                ' Single quotes are doubled so the value stays one SQL literal: "AB'1" is sent as
                ' 'AB''1'.
                strSql = "Execute USP_GetTransactionDetailsforJv '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ""
                dtBrDtlDs = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Catch ex As Exception
                ' Callers must test for Nothing; the exception itself is dropped.
                dtBrDtlDs = Nothing
            Finally
                conn.Close()
            End Try
            Return dtBrDtlDs
    End Function
    ''' <summary>
    ''' Checks the cheque number in strChequeNo against the transaction, the account in strACName
    ''' and the company. It returns the procedure's scalar as text, or the literal "Error" on any
    ''' exception, so callers must tell that marker apart from a real answer.
    ''' </summary>
    Public Function fnDuplicateChequeNo() As String
        Dim strRes As String

        Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If

                strSql = "Execute USP_DuplicateChequeNo '" & Replace(strTransNo, "'", "''") & "', '" & Replace(strChequeNo, "'", "''") & "', '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID & ""

                strRes = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
            Catch ex As Exception
                strRes = "Error"
            Finally
                conn.Close()
            End Try

            Return strRes
    End Function
    ''' <summary>
    ''' Same flow as fnGetBrakupdtlforBankandJV, but the statement has no "Execute" keyword, which
    ''' works only because the procedure call is the first statement in the batch.
    ''' </summary>
    Public Function fnGetTransactionDetails() As DataSet

        Dim dsTrnDtlDs As DataSet = New DataSet
            Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If
                dsTrnDtlDs = SqlHelper.ExecuteDataset(conn, CommandType.Text, "USP_GetTransactionDetails '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID)
            Catch ex As Exception
                dsTrnDtlDs = Nothing
            Finally
                conn.Close()
            End Try
            Return dsTrnDtlDs
    End Function
    ''' <summary>
    ''' Looks up whether the account in strACName has a cheque book for the company. It returns the
    ''' scalar as text, or "Error" on failure, like fnDuplicateChequeNo.
    ''' </summary>
    Public Function fnIsChqBookExist() As String
        Dim strRes As String

            Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If
                strSql = "Execute Usp_IsChqBookExist'" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID & ""

                strRes = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
            Catch ex As Exception
                strRes = "Error"
            Finally
                conn.Close()
            End Try

        Return strRes

    End Function
    ''' <summary>
    ''' Runs the document-number procedure for the company and document type in intDocID and returns
    ''' only its first result table. If no result set comes back, Tables(0) throws, and that is
    ''' reported as Nothing like any other failure.
    ''' </summary>
    Public Function fnGenerateDrCrNo() As DataTable
            Dim ds As DataSet = New DataSet
            Dim dt As DataTable = New DataTable

            Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If

                strSql = "Execute USP_CallGenerateDrCrNo " & intLoggedCompanyID & ", " & intDocID
                ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
                dt = ds.Tables(0)


        Catch ex As Exception
                dt = Nothing
            Finally
                conn.Close()
            End Try

            Return dt
    End Function
    ''' <summary>
    ''' Picks one of two procedures by blnNarComPeriod: when True the company-and-year variant runs,
    ''' otherwise the plain one. Both take only the company id. The first table is returned, or
    ''' Nothing on failure.
    ''' </summary>
    Public Function fnGetPreviousEntry() As DataTable
        Dim dt As DataTable = New DataTable
        Dim ds As DataSet = New DataSet

            Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If

                Dim strQry As String
                If blnNarComPeriod = True Then
                    strQry = "Usp_PrevEntryNarCoYr " & intLoggedCompanyID
                Else
                    strQry = "Usp_PrevEntryNar " & intLoggedCompanyID
                End If

                ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)
                dt = ds.Tables(0)

        Catch ex As Exception
                dt = Nothing
            Finally
                conn.Close()
            End Try

            Return dt
    End Function
    ''' <summary>
    ''' Fetches the previous entry for the account in strACName. The company comes from
    ''' intLoggedInCompanyId, a different field from the intLoggedCompanyID most methods here read,
    ''' so both must be set.
    ''' </summary>
    Public Function fnGetPreviousAcEntry() As DataTable
        Dim dt As DataTable = New DataTable
        Dim ds As DataSet = New DataSet

            Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If

                Dim strQry As String
                strQry = "Execute Usp_PrevEntryAcNar '" & Replace(strACName, "'", "''") & "'," & intLoggedInCompanyId & ""

                ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)
                dt = ds.Tables(0)

        Catch ex As Exception
                dt = Nothing
            Finally
                conn.Close()
            End Try

            Return dt
    End Function
    ''' <summary>
    ''' Calls the procedure with no arguments, so the result does not depend on any company or
    ''' transaction field, and returns the first table.
    ''' </summary>
    Public Function fnGetHelpFromMaster() As DataTable
        Dim dt As DataTable = New DataTable
        Dim ds As DataSet = New DataSet

            Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If

                Dim strQry As String
                strQry = "Usp_GetHelpFromMaster "
                ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)
                dt = ds.Tables(0)

        Catch ex As Exception
                dt = Nothing
            Finally
                conn.Close()
            End Try

            Return dt
    End Function
    ''' <summary>
    ''' Keyed by strTrNo, not strTransNo, together with intLoggedInCompanyId. The full DataSet is
    ''' returned so callers can read every result table.
    ''' </summary>
    Public Function fnGetDetailsOfPolicy() As DataSet
        Dim dt As DataTable = New DataTable
        Dim ds As DataSet = New DataSet

            Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If

                Dim strQry As String
                strQry = "Usp_GetDetailsofOpPolicy  '" & Replace(strTrNo, "'", "''") & "', " & intLoggedInCompanyId & ""

                ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)


        Catch ex As Exception
                ds = Nothing
            Finally
                conn.Close()
            End Try

            Return ds
    End Function
    ''' <summary>
    ''' Keyed by strTrNo like fnGetDetailsOfPolicy, but the company comes from intLoggedCompanyID.
    ''' </summary>
    Public Function fnGetScriptsForDividend() As DataSet
        Dim dt As DataTable = New DataTable
        Dim ds As DataSet = New DataSet

            Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If

                Dim strQry As String
                strQry = "Usp_GetScriptsForDividend  '" & Replace(strTrNo, "'", "''") & "', " & intLoggedCompanyID & ""

                ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)


        Catch ex As Exception
                ds = Nothing
            Finally
                conn.Close()
            End Try

            Return ds
    End Function
    ''' <summary>
    ''' Returns every result table of the account listing for intLoggedInCompanyId, or Nothing on
    ''' failure.
    ''' </summary>
    Public Function fnGetAllAccounts() As DataSet
        Dim dt As DataTable = New DataTable
        Dim ds As DataSet = New DataSet

            Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If

                Dim strQry As String
                strQry = "Usp_GetAllAccount  " & intLoggedInCompanyId & ""

                ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)


        Catch ex As Exception
                ds = Nothing
            Finally
                conn.Close()
            End Try

            Return ds
    End Function
    ''' <summary>
    ''' Reads a scalar flag for strTransNo and converts it to Boolean under Option Strict Off. On
    ''' any exception, including a scalar that cannot convert, the result is True, so a failed check
    ''' treats the entry as a system entry.
    ''' </summary>
    Public Function fnIsSysEntry() As Boolean
        Dim blnSysEntry As Boolean

            Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If

                strSql = "Execute Usp_getIsSysEntry'" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ""

                blnSysEntry = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
            Catch ex As Exception
                blnSysEntry = True
            Finally
                conn.Close()
            End Try

            Return blnSysEntry
    End Function
    ''' <summary>
    ''' Same key as fnIsSysEntry, but returns the first table of the result instead of one value, or
    ''' Nothing on failure.
    ''' </summary>
    Public Function fnIsSysEntryfrmBCJ() As DataTable
        Dim tab As DataTable

            Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If

                strSql = "Execute Usp_getIsSysEntryfrmBCJ '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ""

                tab = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
            Catch ex As Exception
                tab = Nothing
            Finally
                conn.Close()
            End Try

            Return tab
    End Function
    ''' <summary>
    ''' The scalar is converted to Boolean and then, because the return type is String, turned into
    ''' "True" or "False". Any failure yields "True", so the entry is treated as locked. The
    ''' arguments go company first, then transaction, the reverse of the other calls here.
    ''' </summary>
    Public Function fnGetIsEntryLock() As String
        Dim bLock As Boolean

            Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If
                strSql = "Execute Usp_GetIsLock " & intLoggedInCompanyId & ",'" & Replace(strTransNo, "'", "''") & "'"

                bLock = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
            Catch ex As Exception
                bLock = True
            Finally
                conn.Close()

            End Try

            Return bLock
    End Function
    ''' <summary>
    ''' Sends company, account and document id, in that order, and returns the first table, or
    ''' Nothing on failure.
    ''' </summary>
    Public Function fnGetDbhPaidTo() As DataTable
        Dim dt As DataTable
        Dim ds As DataSet = New DataSet

            Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If
                Dim strPaidToQry As String

                strPaidToQry = "Usp_GetLastEntryPaidTO  " & intLoggedCompanyID & ",'" & Replace(strACName, "'", "''") & "'," & intDocID
                dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strPaidToQry).Tables(0)

        Catch ex As Exception
                dt = Nothing
            Finally
                conn.Close()
            End Try

            Return dt
    End Function

    ''' <summary>
    ''' Holds the master name that fnUserDetails and fnUserDetailsforRateMaster send. Shadows hides
    ''' any inherited member with the same name.
    ''' </summary>
    Public Shadows Property MasterName() As String
        Get
            Return strMasterName
        End Get
        Set(ByVal Value As String)
            strMasterName = Value
        End Set
    End Property

    ''' <summary>
    ''' Supplies the second argument of the master branch in fnUserDetails.
    ''' </summary>
    Public Shadows Property MasterType() As String
        Get
            Return strMasterType
        End Get
        Set(ByVal Value As String)
            strMasterType = Value
        End Set
    End Property

    ''' <summary>
    ''' With FormType "M" the call is keyed by master name and type; any other FormType keys it by
    ''' strTransNo. Both branches use intCompanyId. The local strQry1 hides the class field of the
    ''' same name, so this method never changes what Qry holds.
    ''' </summary>
    Public Function fnUserDetails() As DataTable
        Dim dt As DataTable
        Dim strQry1 As String = ""
            Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If

                If FormType = "M" Then
                    strQry1 = "usp_getUserDetailsForMaster '" & Replace(strMasterName, "'", "''") & "','" & Replace(strMasterType, "'", "''") & "'," & intCompanyId & ""

                Else
                    strQry1 = "Usp_GetUserDetails '" & Replace(strTransNo, "'", "''") & "', " & intCompanyId & ""
                End If
                dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry1).Tables(0)
        Catch ex As Exception
                dt = Nothing
            Finally
                conn.Close()
            End Try

            Return dt
    End Function
    ''' <summary>
    ''' Unlike fnUserDetails, FormType is passed to the procedure as a quoted argument instead of
    ''' choosing a branch.
    ''' </summary>
    Public Function fnUserDetailsforRateMaster() As DataTable
        Dim dt As DataTable
        Dim strQry1 As String = ""
        Try

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If


                strQry1 = "Usp_GetUserDetailsForRateMaster '" & Replace(strMasterName, "'", "''") & "','" & Replace(FormType, "'", "''") & "'," & intCompanyId & ""


                dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry1).Tables(0)
        Catch ex As Exception
                dt = Nothing
            Finally
                conn.Close()
            End Try

            Return dt
    End Function

    ''' <summary>
    ''' Stores the raw statement text that fnReturnOutput runs as it stands, with no escaping, so it
    ''' must be set before that call.
    ''' </summary>
    Public Shadows Property Qry() As String
        Get
            Return strQry1
        End Get
        Set(ByVal Value As String)
            strQry1 = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs whatever text Qry last set and returns the first result table, or Nothing if the text
    ''' is empty or invalid, execution fails, or no table comes back.
    ''' </summary>
    Public Function fnReturnOutput() As DataTable
    
        Dim dt As DataTable = New DataTable
        Dim ds As DataSet = New DataSet

            Try

                If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
        dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry1).Tables(0)

        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Returns all result tables of the broker list for intLoggedCompanyID, or Nothing on failure.
    ''' </summary>
    Public Function fnGetBrokerForFilter() As DataSet
        Dim dsBroker As New DataSet
            Try
                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If
                strSql = "Usp_GetBrokerForFilter " & intLoggedCompanyID
                dsBroker = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)


            Catch ex As Exception
                dsBroker = Nothing
            Finally
                conn.Close()

            End Try
            Return dsBroker
        End Function
    ''' <summary>
    ''' Plain holders for shared state: opening balances, a breakdown table and the deleted
    ''' transaction text. No method in this part reads or writes them.
    ''' </summary>
    Shadows Property OPBal() As DataTable
        Get
            Return dtOPBal
        End Get
        Set(ByVal Value As DataTable)
            dtOPBal = Value
        End Set
    End Property

    Shadows Property BrDtl() As DataTable
        Get
            Return dtBrDtl
        End Get
        Set(ByVal Value As DataTable)
            dtBrDtl = Value
        End Set
    End Property

    Shadows Property DeletedTrans() As String
        Get
            Return strDeletedTrans
        End Get
        Set(ByVal Value As String)
            strDeletedTrans = Value
        End Set
    End Property

    ''' <summary>
    ''' The query text is built before the connection is opened. The connection is closed inside the
    ''' Try and again in Finally; the second close is harmless because closing a closed
    ''' SqlConnection does nothing.
    ''' </summary>
    Public Function fnGetAccOpeningBalances() As DataSet

        Dim strQuery As String = ""
        Dim dsAccOpBal As DataSet = New DataSet

            Try

                strQuery = "Execute usp_GetAccOpeningBalances " & intLoggedCompanyID & ""

                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If
                dsAccOpBal = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
                conn.Close()
            Catch ex As Exception
                dsAccOpBal = Nothing
            Finally
                conn.Close()
            End Try

            Return dsAccOpBal
    End Function
    ''' <summary>
    ''' Follows the same close-twice pattern as fnGetAccOpeningBalances. It returns every result
    ''' table of the company's cess and service tax lookup, or Nothing on failure.
    ''' </summary>
    Public Function fnGetCess_HCESS_SERVTAX() As DataSet

        Dim strQuery As String = ""
        Dim dsCessHCessSTax As DataSet = New DataSet
        Try

            strQuery = "Execute Usp_GetCess_HCESS_SERVTAX " & intLoggedCompanyID & ""

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            dsCessHCessSTax = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
            conn.Close()
        Catch ex As Exception
            dsCessHCessSTax = Nothing
        Finally
            conn.Close()
        End Try

        Return dsCessHCessSTax
    End Function

End Class
