' Data-access routines for item groups, narrations and scripts, all driven by fields of the
' partial class that the caller fills before each call instead of by parameters. Each routine
' opens the shared connection if it is closed and builds an Execute statement for a stored
' procedure by concatenating those fields, with apostrophes doubled. It then closes the connection
' in its Finally block, so every call leaves conn closed. Write routines wrap their one statement
' in a named transaction and return a Boolean, logging and rolling back on error. Read routines
' return the first result table, or Nothing on any error, and the properties expose the script
' fields that fnSaveScript later reads.
Imports System.Data.SqlClient
Imports libDAAB

Partial Public Class clsDataLayer

    '''''''''''''''''''''''''''''''''''' for making item group master''''''''''''''''''''''''''

    '''''''''''''''''''''''''' Item Group Master ''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnSaveItemGroupMaster() As Boolean
        ' Stays Nothing until BeginTransaction succeeds, which is what the rollback guard in the
        ' Catch block tests, so a failure while attaching or opening the connection skips the
        ' rollback.
        Dim trn As SqlTransaction
        Try
            ' Reopens only when closed; since every routine here closes conn in Finally, each call
            ' in practice attaches and opens afresh.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The transaction name is only a label; the single statement below runs inside it.
            trn = conn.BeginTransaction("Group")

            ' Apostrophes are doubled so text stays inside its quoted literal, e.g. Men's Wear
            ' becomes 'Men''s Wear'; blnlock goes in unquoted as 1 or 0 through IIf.
            strSql = "Execute Usp_InsertItemGroup_Master '" & Replace(strName, "'", "''") & "','" & Replace(strShortName, "'", "''") & "','" & Replace(strremark, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "','" & Replace(strName, "'", "''") & "'"

            'Create the Group in the Database Table
            SqlHelper.ExecuteNonQuery(trn, CommandType.Text, strSql)

            ' Committing only after ExecuteNonQuery returns means a failing procedure leaves
            ' nothing written.
            trn.Commit()
            fnSaveItemGroupMaster = True
        Catch ex As Exception
            ' strSql is passed so the log records the exact statement that failed; the error is
            ' not rethrown and the caller only sees False.
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnSaveItemGroupMaster")
            fnSaveItemGroupMaster = False
            If trn IsNot Nothing Then trn.Rollback()
        Finally
            ' Runs on success and failure alike, after the commit or rollback, so the connection
            ' is never left open by this routine.
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Set strOrg_Name before calling; it is the only value sent to the lock-status procedure.
    ''' </summary>
    Public Function fncheckLockstatusForGroupMaster() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckLockStatusForGroupMaster '" & Replace(strOrg_Name, "'", "''") & "' "

            ' Only the first table of the returned DataSet is kept; any further result sets are
            ' discarded.
            fncheckLockstatusForGroupMaster = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            ' Errors are swallowed without logging, so callers get Nothing rather than an
            ' exception and must tell it apart from an empty table.
            fncheckLockstatusForGroupMaster = Nothing

        Finally
            conn.Close()
        End Try

    End Function
    Public Function fncheckLockstatusForNarr() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' intId is placed inside quotes, so the procedure receives a string literal that SQL
            ' Server converts to its parameter type.
            strSql = "Execute Usp_CheckLockStatusForNarr '" & intId & "' "

            fncheckLockstatusForNarr = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fncheckLockstatusForNarr = Nothing

        Finally
            conn.Close()
        End Try

    End Function

    Public Function fnCheckduplicateNarrInEdit() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Sends strName, intId and strShortName in that order; values are positional, so the
            ' order must match the procedure's parameter list.
            strSql = "Execute Usp_CheckduplicateNarrInEdit '" & Replace(strName, "'", "''") & "', '" & intId & "','" & Replace(strShortName, "'", "''") & "'"

            fnCheckduplicateNarrInEdit = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnCheckduplicateNarrInEdit = Nothing

        Finally
            conn.Close()
        End Try

    End Function
    Public Function fnCheckduplicateGroupInEdit() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The group variant identifies the record by strOrg_Name instead of intId, alongside
            ' the new name and short name.
            strSql = "Execute Usp_CheckduplicateGroupInEdit '" & Replace(strName, "'", "''") & "','" & Replace(strShortName, "'", "''") & "','" & Replace(strOrg_Name, "'", "''") & "'"

            fnCheckduplicateGroupInEdit = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnCheckduplicateGroupInEdit = Nothing

        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Uses the same transaction, commit and rollback pattern as fnSaveItemGroupMaster.
    ''' </summary>
    Public Function fnEditGroupMaster() As Boolean
        Dim trn As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trn = conn.BeginTransaction("GroupMaster")

            ' strOrg_Name locates the existing group and strduration is appended as the last
            ' argument, so both must be set along with the edited fields.
            strSql = "Execute Usp_UpdateItemGroup_Master  '" & Replace(strName, "'", "''") & "','" & Replace(strShortName, "'", "''") & "','" & Replace(strremark, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "','" & Replace(strOrg_Name, "'", "''") & "','" & Replace(strduration, "'", "''") & "'"

            'edit the Group in the Database Table
            SqlHelper.ExecuteNonQuery(trn, CommandType.Text, strSql)

            trn.Commit()
            fnEditGroupMaster = True
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnEditGroupMaster")
            fnEditGroupMaster = False
            If trn IsNot Nothing Then trn.Rollback()
        Finally
            conn.Close()
        End Try

    End Function
    Public Function fnEditNarr() As Boolean
        Dim trn As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trn = conn.BeginTransaction("Narr")

            ' intId identifies the narration and comes first, followed by the edited name, short
            ' name, remark, lock flag and user.
            strSql = "Execute Usp_UpdateNarr_Master  '" & intId & "','" & Replace(strName, "'", "''") & "','" & Replace(strShortName, "'", "''") & "','" & Replace(strremark, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'"

            'edit the Narration in the Database Table
            SqlHelper.ExecuteNonQuery(trn, CommandType.Text, strSql)

            trn.Commit()
            fnEditNarr = True
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnEditNarr")
            fnEditNarr = False
            If trn IsNot Nothing Then trn.Rollback()
        Finally
            conn.Close()
        End Try

    End Function
    Public Function fnDeleteNarr() As Boolean
        Dim trn As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trn = conn.BeginTransaction("Narr")

            ' Only intId is needed; every other field is ignored by this call.
            strSql = "Execute Usp_DeleteNarr_Master  '" & intId & "' "

            'delete the Narration in the Database Table
            SqlHelper.ExecuteNonQuery(trn, CommandType.Text, strSql)

            trn.Commit()
            fnDeleteNarr = True
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteNarr")
            fnDeleteNarr = False
            If trn IsNot Nothing Then trn.Rollback()
        Finally
            conn.Close()
        End Try

    End Function
    Public Function fnDeleteGpMaster() As Boolean
        Dim trn As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trn = conn.BeginTransaction("GroupMaster")

            strSql = "Execute Usp_DeleteItemGroup_Master  '" & Replace(strOrg_Name, "'", "''") & "','" & Replace(strName, "'", "''") & "'"

            'delete the Group in the Database Table
            Dim dsT As DataSet = SqlHelper.ExecuteDataset(trn, CommandType.Text, strSql)

            ' The commit happens before the result is inspected, so a False return below does not
            ' undo what the procedure itself did.
            trn.Commit()
            fnDeleteGpMaster = True
            ' A non-empty first cell in the first row yields False and an empty string yields
            ' True, so the True set just above is replaced either way.
            If dsT.Tables(0).Rows(0).Item(0) <> "" Then
                fnDeleteGpMaster = False
            Else
                fnDeleteGpMaster = True

            End If
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteGpMaster")
            fnDeleteGpMaster = False
            If trn IsNot Nothing Then trn.Rollback()
        Finally
            conn.Close()
        End Try

    End Function
    Public Function fncheckNarrationIsPresent() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Checks by strName alone; the caller reads the returned rows to see whether the
            ' narration exists.
            strSql = "Execute Usp_CheckNarrationIsPresent   '" & Replace(strName, "'", "''") & "' "

            'check Narrrname is present
            fncheckNarrationIsPresent = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fncheckNarrationIsPresent = Nothing

        Finally
            conn.Close()
        End Try

    End Function
    Public Function fncheckGroupIsPresent() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Same check as for narrations but against groups, again keyed only by strName.
            strSql = "Execute Usp_CheckGroupIsPresent   '" & Replace(strName, "'", "''") & "' "

            'check group name is present
            fncheckGroupIsPresent = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fncheckGroupIsPresent = Nothing

        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Typed Double even though the backing field is named decUnit; fnSaveScript passes it through
    ''' fnSqlNumber when building the insert.
    ''' </summary>
    Public Property Unit() As Double
        Get
            Unit = decUnit
        End Get
        Set(value As Double)
            decUnit = value
        End Set
    End Property

    Public Property FaceValue() As Double
        Get
            FaceValue = decFaceValue
        End Get
        Set(value As Double)
            decFaceValue = value
        End Set
    End Property

    Public Property MarLot() As Integer
        Get
            MarLot = intMarLot
        End Get
        Set(value As Integer)
            intMarLot = value
        End Set
    End Property

    Public Property SecurityType() As String
        Get
            SecurityType = strSecurityType
        End Get
        Set(value As String)
            strSecurityType = value
        End Set
    End Property

    Public Property ScriptType() As String
        Get
            ScriptType = strScriptType
        End Get
        Set(value As String)
            strScriptType = value
        End Set
    End Property

    Public Property Group() As String
        Get
            Group = strGroup
        End Get
        Set(value As String)
            strGroup = value
        End Set
    End Property

    Public Property Sector() As String
        Get
            Sector = strSector
        End Get
        Set(value As String)
            strSector = value
        End Set
    End Property

    ''' <summary>
    ''' Leaving this at nulldate makes fnSaveScript send the NULL keyword instead of a formatted
    ''' date.
    ''' </summary>
    Public Property RedemDate() As Date
        Get
            RedemDate = dateRedem
        End Get
        Set(value As Date)
            dateRedem = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same nulldate rule as RedemDate when the script is saved.
    ''' </summary>
    Public Property ClosingDate() As Date
        Get
            ClosingDate = dateClo
        End Get
        Set(value As Date)
            dateClo = value
        End Set
    End Property

    Public Property BSECode() As String
        Get
            BSECode = strBSEcode
        End Get
        Set(value As String)
            strBSEcode = value
        End Set
    End Property

    Public Property NSECode() As String
        Get
            NSECode = strNSEcode
        End Get
        Set(value As String)
            strNSEcode = value
        End Set
    End Property

    Public Property ISINNO() As String
        Get
            ISINNO = strISINNo
        End Get
        Set(value As String)
            strISINNo = value
        End Set
    End Property

    ''' <summary>
    ''' fnSaveScript sends this and the other Boolean script flags as unquoted 1 or 0.
    ''' </summary>
    Public Property Convertible() As Boolean
        Get
            Convertible = blnConvertible
        End Get
        Set(value As Boolean)
            blnConvertible = value
        End Set
    End Property

    Public Property Exempted() As Boolean
        Get
            Exempted = blnExempted
        End Get
        Set(value As Boolean)
            blnExempted = value
        End Set
    End Property

    Public Property QuotedinSE() As Boolean
        Get
            QuotedinSE = blnQuoted
        End Get
        Set(value As Boolean)
            blnQuoted = value
        End Set
    End Property

    Public Property ShowInTicker() As Boolean
        Get
            ShowInTicker = blnShowInTicker
        End Get
        Set(value As Boolean)
            blnShowInTicker = value
        End Set
    End Property
    ''' <summary>
    ''' Sent by fnSaveScript as the final 1 or 0 argument of the insert.
    ''' </summary>
    Public Property Debt() As Boolean
        Get
            Debt = rbtDebt
        End Get
        Set(value As Boolean)
            rbtDebt = value
        End Set
    End Property
    Public Property Equity() As Boolean
        Get
            Equity = rbtEquity
        End Get
        Set(value As Boolean)
            rbtEquity = value
        End Set
    End Property
    Public Function fnGetIdOfScriptName() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Looks up the script by strName; the caller reads the id from the returned table.
            strSql = "Execute Usp_GetIdOfScriptName '" & Replace(strName, "'", "''") & "'"

            fnGetIdOfScriptName = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnGetIdOfScriptName = Nothing

        Finally
            conn.Close()
        End Try

    End Function
    Public Function fnFillDgvForScript() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Takes no fields, so it can be called without setting anything first.
            strSql = "Execute Usp_GetDetailsOfScript"

            fnFillDgvForScript = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnFillDgvForScript = Nothing

        Finally
            conn.Close()
        End Try

    End Function
    Public Function fnGetScriptOnEdit() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' intId selects the script whose details are loaded for editing.
            strSql = "Execute Usp_GetDetailsOfScriptinEdit  '" & intId & "'"

            fnGetScriptOnEdit = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnGetScriptOnEdit = Nothing

        Finally
            conn.Close()
        End Try

    End Function
    Public Function fnGetSecurityType() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Takes no fields and returns the list read by the procedure as is.
            strSql = "Execute Usp_GetSecurityType "

            fnGetSecurityType = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnGetSecurityType = Nothing

        Finally
            conn.Close()
        End Try

    End Function
    Public Function fnGetSector() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Takes no fields, like fnGetSecurityType.
            strSql = "Execute Usp_GetSectorName"

            fnGetSector = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnGetSector = Nothing

        Finally
            conn.Close()
        End Try

    End Function
    Public Function fnCheckduplicateScript() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Only strName is checked, so scripts whose other fields differ still count as
            ' duplicates.
            strSql = "Execute Usp_CheckDuplicateScript  '" & Replace(strName, "'", "''") & "'"

            fnCheckduplicateScript = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnCheckduplicateScript = Nothing

        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' redem and close hold SQL text for the two dates, either a formatted value or the NULL
    ''' keyword.
    ''' </summary>
    Public Function fnSaveScript() As Boolean
        Dim trn As SqlTransaction
        Dim redem As String
        Dim close As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trn = conn.BeginTransaction("Script")

            ' nulldate is the no-date marker; any other value is formatted as yyyyMMdd, four-digit
            ' year then two-digit month and day, which does not depend on the machine's date
            ' settings.
            If dateRedem = nulldate Then
                redem = "NULL"
            Else
                redem = Format(dateRedem, "yyyyMMdd")
            End If

            If dateClo = nulldate Then
                close = "NULL"
            Else
                close = Format(dateClo, "yyyyMMdd")
            End If


            ' Values are positional and must follow the procedure's order: strName, decUnit,
            ' strSecurityType, strGroup, strSector, strScriptType, decFaceValue, intMarLot, the
            ' convertible flag, the two dates, stradd1 to stradd4, strBSEcode, the exempted flag,
            ' strISINNo, strNSEcode, the lock flag, strUserID, the quoted flag and the ticker
            ' flag. The dates are spliced without quotes so that NULL stays a keyword.
            strSql = "Execute Usp_InsertScript_Master  '" & Replace(strName, "'", "''") & "'," & fnSqlNumber(decUnit) & ",'" & Replace(strSecurityType, "'", "''") & "','" & Replace(strGroup, "'", "''") & "','" & Replace(strSector, "'", "''") & "','" & Replace(strScriptType, "'", "''") & "','" & fnSqlNumber(decFaceValue) & "','" & intMarLot & "'," & IIf(blnConvertible = True, 1, 0) & "," & redem & "," & close & ",'" & Replace(stradd1, "'", "''") & "','" & Replace(stradd2, "'", "''") & "','" & Replace(stradd3, "'", "''") & "','" & Replace(stradd4, "'", "''") & "','" & Replace(strBSEcode, "'", "''") & "'," & IIf(blnExempted = True, 1, 0) & ",'" & Replace(strISINNo, "'", "''") & "','" & Replace(strNSEcode, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'," & IIf(blnQuoted = True, 1, 0) & "," & IIf(blnShowInTicker = True, 1, 0) & ","
            ' Completes the trailing comma above with rbtDebt as the last argument, 1 or 0.
            strSql = strSql & IIf(rbtDebt = True, 1, 0) & ""

            'Create the Script in the Database Table
            SqlHelper.ExecuteNonQuery(trn, CommandType.Text, strSql)

            ' Commits only once the insert has run without error, so a failed insert writes
            ' nothing.
            trn.Commit()
            fnSaveScript = True
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnSaveScript")
            fnSaveScript = False
            ' Undoes the open transaction after logging; if BeginTransaction was never reached,
            ' trn is Nothing and the rollback is skipped.
            If trn IsNot Nothing Then trn.Rollback()
        Finally
            conn.Close()
        End Try

    End Function

End Class
