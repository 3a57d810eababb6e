' Broker and DP master records are kept here, along with lookups of the capital and broker account
' heads, all through stored procedures run on the shared connection `conn`. The caller first sets
' instance fields through the properties or directly (`strName`, the address fields, `intId`,
' `strremark`, `strUserID`, `strACName` and others). Each method then opens `conn` through
' `fnAttachConnection` if it is closed, builds an `Execute` string in `strSql` with quotes
' doubled, and runs it through `SqlHelper`. The save, edit and delete methods run inside a
' transaction and report success as a Boolean, logging failures with the password masked. Most of
' the read methods return `Nothing` on any error.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Windows.Forms
Imports System.Object

Imports libDAAB
Imports Solletix.translationClass
Imports SolleTix.LibDLPackV03


Partial Public Class clsDataLayer

    ''' <summary>
    ''' Returns the first column of the first row from `Usp_GetCapitalAcName` for `intCompanyId`,
    ''' assigned to a String.
    ''' </summary>
    Public Function fnGetCapitalAcName() As String
        Dim strCapitalACName As String = ""
        Try
            ' The same opening step appears in every method: if `conn` is already open it is
            ' reused as it is, otherwise it is attached to the User database and opened.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' `intCompanyId` is appended with no quotes, so it goes to the procedure as a numeric
            ' literal, for example `Execute Usp_GetCapitalAcName 5`.
            strSql = "Execute Usp_GetCapitalAcName " & intCompanyId
            strCapitalACName = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)

            Return strCapitalACName

        Catch ex As Exception
            ' Unlike the other read methods in this file, which return `Nothing`, this one passes
            ' the failure back to the caller.
            Throw ex
        Finally
            ' `Finally` runs even after `Return`, so `conn` is closed when every method here
            ' finishes, including one that found it already open.
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sent only by the broker insert and update, as their last argument. The DP methods ignore it.
    ''' </summary>
    Public Overloads Property Broker_DP() As String
        Get
            Return strBroker_DP
        End Get
        Set(ByVal Value As String)
            strBroker_DP = Value
        End Set
    End Property


    Public Overloads Property Address1() As String
        Get
            Return stradd1
        End Get
        Set(ByVal Value As String)
            stradd1 = Value
        End Set
    End Property


    Public Overloads Property Address2() As String
        Get
            Return stradd2
        End Get
        Set(ByVal Value As String)
            stradd2 = Value
        End Set
    End Property

    Public Overloads Property Address3() As String
        Get
            Return stradd3
        End Get
        Set(ByVal Value As String)
            stradd3 = Value
        End Set
    End Property

    Public Overloads Property Address4() As String
        Get
            Return stradd4
        End Get
        Set(ByVal Value As String)
            stradd4 = Value
        End Set
    End Property

    Public Overloads Property Email() As String
        Get
            Return stremailid
        End Get
        Set(ByVal Value As String)
            stremailid = Value
        End Set
    End Property

    Public Overloads Property Smtp() As String
        Get
            Return strSmtp
        End Get
        Set(ByVal Value As String)
            strSmtp = Value
        End Set
    End Property

    Public Overloads Property Phone() As String
        Get
            Return strphoneno
        End Get
        Set(ByVal Value As String)
            strphoneno = Value
        End Set
    End Property

    Public Overloads Property Fax() As String
        Get
            Return strfax
        End Get
        Set(ByVal Value As String)
            strfax = Value
        End Set
    End Property

    Public Overloads Property Website() As String
        Get
            Return strwebsite
        End Get
        Set(ByVal Value As String)
            strwebsite = Value
        End Set
    End Property

    Public Overloads Property LogInId() As String
        Get
            Return strLogInId
        End Get
        Set(ByVal Value As String)
            strLogInId = Value
        End Set
    End Property

    ''' <summary>
    ''' Besides being sent in the insert and update statements, this value is what `fnGetSqlForLog`
    ''' masks before a failed statement is logged.
    ''' </summary>
    Public Overloads Property Password() As String
        Get
            Return strpassword
        End Get
        Set(ByVal Value As String)
            strpassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent to the insert and update procedures as the unquoted number 1 when True and 0 when
    ''' False.
    ''' </summary>
    Public Overloads Property Lock() As Boolean
        Get
            Return blnlock
        End Get
        Set(ByVal Value As Boolean)
            blnlock = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first table from `Usp_GetDetailsOfBrokerMaster`, or `Nothing` if any step fails,
    ''' so callers must check for `Nothing` before binding.
    ''' </summary>
    Public Function fnFilldgvBroker() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetDetailsOfBrokerMaster"

            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            ' Assigning the function name sets the return value. The error is neither logged nor
            ' rethrown.
            fnFilldgvBroker = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up brokers named `strName`. How the caller reads a duplicate from the returned table
    ''' depends on the columns the procedure returns.
    ''' </summary>
    Public Function fnCheckduplicateBroker() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' Single quotes are doubled so the name stays one string literal: O'Neil becomes
            ' `'O''Neil'`.
            strSql = "Execute Usp_Checkduplicatebrokername '" & Replace(strName, "'", "''") & "'"
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnCheckduplicateBroker = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a broker from the current field values and returns True after commit, or False after
    ''' logging and rolling back.
    ''' </summary>
    Public Function fnSaveDetailsOfBroker() As Boolean
        Dim objtransaction As System.Data.SqlClient.SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' The statement runs on this transaction, so if it fails nothing is committed and the
            ' `Catch` block rolls it back.
            objtransaction = conn.BeginTransaction("ChequeBook")
            ' The argument order must match `Usp_InsertBroker_Master`: name, four address lines,
            ' phone, fax, email, website, login, password, remark, lock flag, user, account name,
            ' `Broker_DP`.
            strSql = "Execute Usp_InsertBroker_Master  '" & _
                     Replace(strName, "'", "''") & "','" & _
                     Replace(stradd1, "'", "''") & "','" & _
                     Replace(stradd2, "'", "''") & "','" & _
                     Replace(stradd3, "'", "''") & "','" & _
                     Replace(stradd4, "'", "''") & "' ,'" & _
                     Replace(strphoneno, "'", "''") & "','" & _
                     Replace(strfax, "'", "''") & "','" & _
                     Replace(stremailid, "'", "''") & "','" & _
                     Replace(strwebsite, "'", "''") & "','" & _
                     Replace(strLogInId, "'", "''") & "','" & _
                     Replace(strpassword, "'", "''") & "','" & _
                     Replace(strremark, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "','" & Replace(strACName, "'", "''") & "','" & Replace(strBroker_DP, "'", "''") & "'"

            SqlHelper.ExecuteNonQuery(objtransaction, CommandType.Text, strSql)
            objtransaction.Commit()

            Return True
        Catch ex As Exception
            ' The statement is logged through `fnGetSqlForLog`, which replaces the quoted password
            ' with `'*****'`.
            FnLogDlError(ex, fnGetSqlForLog(), "clsDataLayer.fnSaveDetailsOfBroker")
            fnSaveDetailsOfBroker = False
            ' The transaction is Nothing only when the failure came before `BeginTransaction`, for
            ' example while opening the connection.
            If objtransaction IsNot Nothing Then objtransaction.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Argument order here is name then id, while the DP version below takes id then name.
    ''' </summary>
    Public Function fnCheckduplicatebrokernameInEdit() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' `intId` is sent wrapped in quotes, as it is in the other id-based calls in this
            ' file.
            strSql = "Execute Usp_CheckduplicateBrokerInEdit '" & Replace(strName, "'", "''") & "', '" & intId & "'"
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnCheckduplicatebrokernameInEdit = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the lock status row for broker `intId`, or `Nothing` on failure.
    ''' </summary>
    Public Function fncheckLockstatusForBrokerAdmin() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckLockStatusForBroker  '" & intId & "' "
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fncheckLockstatusForBrokerAdmin = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same argument list as the insert, with `intId` added at the front to select the broker being
    ''' updated.
    ''' </summary>
    Public Function fnEditDetailsOfBroker() As Boolean
        Dim objtransaction As System.Data.SqlClient.SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            objtransaction = conn.BeginTransaction("ChequeBook")
            strSql = "Execute Usp_UpdateBroker_Master  '" & _
                     intId & "','" & _
                     Replace(strName, "'", "''") & "','" & _
                     Replace(stradd1, "'", "''") & "','" & _
                     Replace(stradd2, "'", "''") & "','" & _
                     Replace(stradd3, "'", "''") & "','" & _
                     Replace(stradd4, "'", "''") & "' ,'" & _
                     Replace(strphoneno, "'", "''") & "','" & _
                     Replace(strfax, "'", "''") & "','" & _
                     Replace(stremailid, "'", "''") & "','" & _
                     Replace(strwebsite, "'", "''") & "','" & _
                     Replace(strLogInId, "'", "''") & "','" & _
                     Replace(strpassword, "'", "''") & "','" & _
                     Replace(strremark, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "','" & Replace(strACName, "'", "''") & "', '" & Replace(strBroker_DP, "'", "''") & "'"

            SqlHelper.ExecuteNonQuery(objtransaction, CommandType.Text, strSql)
            objtransaction.Commit()

            Return True
        Catch ex As Exception
            FnLogDlError(ex, fnGetSqlForLog(), "clsDataLayer.fnEditDetailsOfBroker")
            fnEditDetailsOfBroker = False
            If objtransaction IsNot Nothing Then objtransaction.Rollback()
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Deletes broker `intId` inside a transaction and returns False after logging and rolling back
    ''' if it fails.
    ''' </summary>
    Public Function fnDeleteBrokerdetails() As Boolean
        Dim objtransaction As System.Data.SqlClient.SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            objtransaction = conn.BeginTransaction("ChequeBook")
            strSql = "Execute Usp_DeleteBroker_Master  '" & intId & "' "

            SqlHelper.ExecuteNonQuery(objtransaction, CommandType.Text, strSql)
            objtransaction.Commit()
            Return True
        Catch ex As Exception
            ' The raw `strSql` is logged here because the delete statement holds only the id, with
            ' no password.
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteBrokerdetails")
            fnDeleteBrokerdetails = False
            If objtransaction IsNot Nothing Then objtransaction.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the whole DataSet rather than its first table, so callers can read every result set
    ''' `Usp_CheckBrokerUsed` produces for `strName`.
    ''' </summary>
    Public Function fncheckBrokerUsed() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckBrokerUsed   '" & Replace(strName, "'", "''") & "' "
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            fncheckBrokerUsed = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first table from `Usp_IsBrokerResent` for `strName`, or `Nothing` on failure.
    ''' </summary>
    Public Function fncheckBrokerIsPresent() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_IsBrokerResent   '" & Replace(strName, "'", "''") & "' "
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fncheckBrokerIsPresent = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Filters by `intLoggedCompanyID`, a different field from the `intCompanyId` used by
    ''' `fnGetCapitalAcName`, and returns the full DataSet.
    ''' </summary>
    Public Function fnGetBrkAcHead() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetBrokerAcHead " & intLoggedCompanyID
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            fnGetBrkAcHead = Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sent only by the DP insert and update, second after the name.
    ''' </summary>
    Public Overloads Property IDNo() As String
        Get
            Return stridno
        End Get
        Set(ByVal Value As String)
            stridno = Value
        End Set
    End Property


    ''' <summary>
    ''' Sent only by the DP insert and update, third after the name.
    ''' </summary>
    Public Overloads Property ClientId() As String
        Get
            Return strclientid
        End Get
        Set(ByVal Value As String)
            strclientid = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first table from `Usp_GetDetailsOfDPMaster`, or `Nothing` if any step fails.
    ''' </summary>
    Public Function fnFilldgvDP() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetDetailsOfDPMaster "

            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnFilldgvDP = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up DPs named `strName` through `Usp_CheckduplicateDPname`. Returns `Nothing` on
    ''' failure.
    ''' </summary>
    Public Function fnCheckduplicateDP() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckduplicateDPname  '" & Replace(strName, "'", "''") & "'"
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnCheckduplicateDP = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a DP from the current field values, committing on success and logging and rolling
    ''' back on failure.
    ''' </summary>
    Public Function fnSaveDetailsOfDP() As Boolean
        Dim objtransaction As System.Data.SqlClient.SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            objtransaction = conn.BeginTransaction("ChequeBook")
            ' Unlike the broker insert, this list adds `stridno` and `strclientid` after the name
            ' and ends at `strUserID`, with no account name or `Broker_DP`.
            strSql = "Execute Usp_InsertDP_Master  '" & _
                     Replace(strName, "'", "''") & "','" & _
                     Replace(stridno, "'", "''") & "','" & _
                     Replace(strclientid, "'", "''") & "','" & _
                     Replace(stradd1, "'", "''") & "','" & _
                     Replace(stradd2, "'", "''") & "','" & _
                     Replace(stradd3, "'", "''") & "','" & _
                     Replace(stradd4, "'", "''") & "' ,'" & _
                     Replace(strphoneno, "'", "''") & "','" & _
                     Replace(strfax, "'", "''") & "','" & _
                     Replace(stremailid, "'", "''") & "','" & _
                     Replace(strwebsite, "'", "''") & "','" & _
                     Replace(strLogInId, "'", "''") & "','" & _
                     Replace(strpassword, "'", "''") & "','" & _
                     Replace(strremark, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'"

            SqlHelper.ExecuteNonQuery(objtransaction, CommandType.Text, strSql)
            objtransaction.Commit()

            Return True
        Catch ex As Exception
            FnLogDlError(ex, fnGetSqlForLog(), "clsDataLayer.fnSaveDetailsOfDP")
            fnSaveDetailsOfDP = False
            If objtransaction IsNot Nothing Then objtransaction.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes id then name, the reverse of the broker version.
    ''' </summary>
    Public Function fnCheckduplicateDPNameInEdit() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckduplicatedDPpnameInEdit  '" & intId & "','" & Replace(strName, "'", "''") & "'"
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnCheckduplicateDPNameInEdit = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the lock status row for DP `intId`, or `Nothing` on failure.
    ''' </summary>
    Public Function fncheckLockstatusForDPAdmin() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckLockStatusForDP  '" & intId & "' "
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fncheckLockstatusForDPAdmin = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same argument list as the DP insert, with `intId` at the front to select the DP being
    ''' updated.
    ''' </summary>
    Public Function fnEditDPDetails() As Boolean
        Dim objtransaction As System.Data.SqlClient.SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            objtransaction = conn.BeginTransaction("ChequeBook")
            strSql = "Execute Usp_UpdateDP_Master  '" & intId & "','" & _
                     Replace(strName, "'", "''") & "','" & _
                     Replace(stridno, "'", "''") & "','" & _
                     Replace(strclientid, "'", "''") & "','" & _
                     Replace(stradd1, "'", "''") & "','" & _
                     Replace(stradd2, "'", "''") & "','" & _
                     Replace(stradd3, "'", "''") & "','" & _
                     Replace(stradd4, "'", "''") & "' ,'" & _
                     Replace(strphoneno, "'", "''") & "','" & _
                     Replace(strfax, "'", "''") & "','" & _
                     Replace(stremailid, "'", "''") & "','" & _
                     Replace(strwebsite, "'", "''") & "','" & _
                     Replace(strLogInId, "'", "''") & "','" & _
                     Replace(strpassword, "'", "''") & "','" & _
                     Replace(strremark, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & _
                     Replace(strUserID, "'", "''") & "'"


            SqlHelper.ExecuteNonQuery(objtransaction, CommandType.Text, strSql)
            objtransaction.Commit()

            Return True
        Catch ex As Exception
            FnLogDlError(ex, fnGetSqlForLog(), "clsDataLayer.fnEditDPDetails")
            fnEditDPDetails = False
            If objtransaction IsNot Nothing Then objtransaction.Rollback()
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Deletes DP `intId` inside a transaction and logs the raw statement on failure, as the broker
    ''' delete does.
    ''' </summary>
    Public Function fnDeleteDPdetails() As Boolean
        Dim objtransaction As System.Data.SqlClient.SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            objtransaction = conn.BeginTransaction("ChequeBook")
            strSql = "Execute Usp_DeleteDP_Master  '" & intId & "' "

            SqlHelper.ExecuteNonQuery(objtransaction, CommandType.Text, strSql)
            objtransaction.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteDPdetails")
            fnDeleteDPdetails = False
            If objtransaction IsNot Nothing Then objtransaction.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    'Returns the last query with the password value hidden
    Private Function fnGetSqlForLog() As String
        ' With no password set there is nothing to hide, and the statement is returned unchanged.
        If String.IsNullOrEmpty(strpassword) Then Return strSql
        ' The password is escaped exactly as the insert and update statements escape it, so the
        ' quoted literal matches: for password ab'c, the text `'ab''c'` becomes `'*****'`. Any
        ' other field holding the same quoted value is masked as well.
        Return Replace(strSql, "'" & Replace(strpassword, "'", "''") & "'", "'*****'")
    End Function

End Class
