' Handles the script master records: a bulk import, edits and deletes, lookup and duplicate
' checks, and a grid edit of script codes. Each method runs a stored procedure, mostly as SQL text
' built from class-level fields such as strName, intId, strBSEcode and strUserID, so callers must
' set those fields before the call. Each method opens the shared conn only if it is closed,
' attaching the user database first. Most methods close conn in Finally. The write methods run
' inside a transaction that they commit or roll back. Four properties at the end expose period and
' year fields with no checks.
Imports libMessages.clsMessages
Imports System.Data.SqlClient
Imports libDAAB.SqlHelper
Imports SolleTix.clsEnumerators
Imports SolleTix.Galnelin.Utilities
Imports System.Data

Imports System.Math

Partial Public Class clsDataLayer


    ''' <summary>
    ''' Inserts or maps every row in one transaction, so any exception rolls back the whole import.
    ''' The same table is always returned; after a rollback every row's Error flag is set, as no
    ''' row was saved.
    ''' </summary>
    Public Function fnSaveScriptImport(ByVal dt As DataTable) As DataTable
        ' A null or empty table comes back unchanged before any connection or transaction is
        ' touched.
        If dt Is Nothing Then Return (dt)
        If dt.Rows.Count = 0 Then Return (dt)
        ' Declared outside the Try so the Catch can reach it. If opening fails before
        ' BeginTransaction, trans is still Nothing and no rollback is tried.
        Dim trans As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Every row's command runs on this transaction, so a failure on any later row also
            ' undoes the inserts and mappings of earlier rows.
            trans = conn.BeginTransaction("Script")
            With dt
                Dim x As Integer
                Dim strSecurityTypeCode, strSectorCode, strTempMapScriptName As String
                For x = 0 To .Rows.Count - 1
                    With .Rows(x)
                        ' DBNull cells become empty strings. The values go into class-level fields
                        ' because the insert statement below is built from those fields.
                        strName = IIf(IsDBNull(.Item("Script")), "", .Item("Script"))
                        strSecurityType = IIf(IsDBNull(.Item("SC_Type")), "", .Item("SC_Type"))
                        strSector = IIf(IsDBNull(.Item("Sector")), "", .Item("Sector"))
                        strTempMapScriptName = IIf(IsDBNull(.Item("MapScript")), "", .Item("MapScript"))
                    End With
                    ' An empty or "<None>" MapScript marks a new script. Its name is checked for
                    ' duplicates inside the transaction, so the check can see scripts inserted by
                    ' earlier rows of the same import.
                    If strTempMapScriptName = String.Empty Or strTempMapScriptName = "<None>" Then
                        'if script not exists in database then check duplicate
                        strSql = " exec brarevo.Usp_CheckduplicateScript2  '" & Replace(strName, "'", "''") & "'"
                        ' A count of one or more flags only this row as Error and jumps to Nexti.
                        ' The transaction continues, so the other rows can still be saved.
                        If CInt(ExecuteScalar(trans, CommandType.Text, strSql)) >= 1 Then
                            dt.Rows(x).Item("Error") = True
                            GoTo Nexti
                        End If
                    End If
                    ' Unit and group are reset for every row, in both branches, so values left in
                    ' these shared fields by an earlier row or another method do not reach the
                    ' database.
                    decUnit = 0
                    strGroup = ""
                    ' New scripts get fixed defaults: face value 1, market lot 1, not convertible,
                    ' not locked, quoted, not shown in the ticker, and blank addresses and codes.
                    If strTempMapScriptName = String.Empty Or strTempMapScriptName = "<None>" Then
                        strScriptType = "SCRIPT"
                        decFaceValue = 1
                        intMarLot = 1
                        blnConvertible = False
                        stradd1 = "" : stradd2 = "" : stradd3 = "" : stradd4 = ""
                        strBSEcode = "" : blnExempted = False : strISINNo = ""
                        strNSEcode = ""
                        blnlock = False
                        blnQuoted = True
                        blnShowInTicker = False
                        ' The word NULL is spliced into the statement without quotes, so the
                        ' procedure receives SQL NULL for both codes rather than a string.
                        strSecurityTypeCode = "NULL"
                        strSectorCode = "NULL"
                        ' If direct insert in script master where above script is not present in database then 
                        'change isexempted value to 0
                        strSql = "Execute Usp_InsertScript_Master  '" & _
                            Replace(strName, "'", "''") & "'," & fnSqlNumber(decUnit) & ",'" & Replace(strSecurityType, "'", "''") & "','" & _
                            Replace(strGroup, "'", "''") & "','" & Replace(strSector, "'", "''") & "','" & Replace(strScriptType, "'", "''") & "','" & fnSqlNumber(decFaceValue) & "','" & intMarLot & "'," & _
                            IIf(blnConvertible, 1, 0) & "," & strSecurityTypeCode & "," & _
                            strSectorCode & ",'" & Replace(stradd1, "'", "''") & "','" & Replace(stradd2, "'", "''") & "','" & Replace(stradd3, "'", "''") & "','" & _
                            Replace(stradd4, "'", "''") & "','" & Replace(strBSEcode, "'", "''") & "'," & _
                            IIf(blnExempted, 1, 0) & ",'" & Replace(strISINNo, "'", "''") & "','" & Replace(strNSEcode, "'", "''") & "'," & _
                            IIf(blnlock, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'," & _
                            IIf(blnQuoted, 1, 0) & "," & IIf(blnShowInTicker, 1, 0)
                        ExecuteNonQuery(trans, CommandType.Text, strSql)
                    Else
                        ' A row with a MapScript maps the imported name onto that existing script.
                        ' No duplicate check is done on this branch.
                        strSql = "Execute usp_UpdateScriptMapping '" & Replace(strTempMapScriptName, "'", "''") & "','" & Replace(strName, "'", "''") & "'"
                        ExecuteNonQuery(trans, CommandType.Text, strSql)
                    End If
' The label sits on Next, so GoTo Nexti moves straight on to the next row.
Nexti:          Next
            End With
            ' The commit happens only after the loop. Rows skipped as duplicates keep their Error
            ' flag, while all other rows are committed together.
            trans.Commit()
        Catch ex As Exception
            ' The logged SQL is the last statement built, which is the one for the failing row.
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveScriptImport")
            If trans IsNot Nothing Then trans.Rollback()
            For Each drFailed As DataRow In dt.Rows
                drFailed.Item("Error") = True
            Next
        Finally
            ' This close also runs after a successful commit. The early returns above never reach
            ' it because they come before the Try.
            conn.Close()
        End Try
        Return dt
    End Function





    ''' <summary>
    ''' Reads the lock status for the script in intId, which is sent as a quoted string. It returns
    ''' the first result table, or Nothing on any error, and the error is not logged.
    ''' </summary>
    Public Function fncheckLockstatusForScript() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckLockInScript  '" & intId & "' "
            Return ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Checks strName for a duplicate while editing, passing intId as well. It returns Nothing on
    ''' any error.
    ''' </summary>
    Public Function fnCheckduplicateScriptInEdit() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckDuplicateScriptInEdit  '" & Replace(strName, "'", "''") & "', '" & intId & "'"
            Return ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the script intId from every class-level field in one transaction. It returns True
    ''' only after the commit; otherwise it logs the error, rolls back and returns False.
    ''' </summary>
    Public Function fnEditScript() As Boolean
        Dim trans As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trans = conn.BeginTransaction("Narr")
            Dim strDateRedemption, strDateClosure As String
            ' A date equal to nulldate is sent as an unquoted NULL. Any other date is formatted as
            ' eight digits, year then month then day, and appended without quotes.
            If Date.Compare(dateRedem, nulldate) = 0 Then
                strDateRedemption = "NULL"
            Else
                strDateRedemption = Format(dateRedem, "yyyyMMdd")
            End If
            If Date.Compare(dateClo, nulldate) = 0 Then
                strDateClosure = "NULL"
            Else
                strDateClosure = Format(dateClo, "yyyyMMdd")
            End If
            strSql = "Execute Usp_UpdateScript_Master   '" & intId & "','" & _
                Replace(strName, "'", "''") & "'," & fnSqlNumber(decUnit) & ",'" & Replace(strSecurityType, "'", "''") & "','" & _
                Replace(strGroup, "'", "''") & "','" & Replace(strSector, "'", "''") & "','" & Replace(strScriptType, "'", "''") & "','" & fnSqlNumber(decFaceValue) & "','" & intMarLot & "'," & _
                IIf(blnConvertible, 1, 0) & "," & strDateRedemption & "," & _
                strDateClosure & ",'" & Replace(stradd1, "'", "''") & "','" & Replace(stradd2, "'", "''") & "','" & Replace(stradd3, "'", "''") & "','" & _
                Replace(stradd4, "'", "''") & "','" & Replace(strBSEcode, "'", "''") & "'," & _
                IIf(blnExempted, 1, 0) & ",'" & Replace(strISINNo, "'", "''") & "','" & Replace(strNSEcode, "'", "''") & "'," & _
                IIf(blnlock, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "', " & _
                IIf(blnQuoted, 1, 0) & "," & IIf(blnShowInTicker, 1, 0) & ","

            ' The statement above ends with a comma, so this debt flag, sent as 1 or 0, becomes
            ' the last argument.
            strSql = strSql & IIf(rbtDebt, 1, 0) & ""

            ExecuteNonQuery(trans, CommandType.Text, strSql)
            trans.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnEditScript")
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Deletes the script intId inside a transaction. It returns False after logging and rolling
    ''' back if anything throws.
    ''' </summary>
    Public Function fnDeleteScript() As Boolean
        Dim trans As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trans = conn.BeginTransaction("Narr")
            strSql = "Execute Usp_DeleteScript_Master '" & _
                        intId & "' "

            ExecuteNonQuery(trans, CommandType.Text, strSql)
            trans.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteScript")
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the whole DataSet rather than its first table, so the caller can inspect every
    ''' result set the procedure returns for strName.
    ''' </summary>
    Public Function fncheckScriptUsed() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckScriptUsed   '" & Replace(strName, "'", "''") & "' "
            Return ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up strName and returns the first result table, or Nothing on any error.
    ''' </summary>
    Public Function fncheckScriptIsPresent() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_IsCriptPresent  '" & Replace(strName, "'", "''") & "' "
            Return ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checks strBSEcode for a duplicate, also passing intId. It returns Nothing on any error.
    ''' </summary>
    Public Function fnCheckDuplicateBSECode() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckDuplicateBSECodeInInsert '" & Replace(strBSEcode, "'", "''") & "','" & intId & "' "
            Return ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs on the plain connection without a transaction. Unlike the lookup methods, it rethrows
    ''' errors to the caller.
    ''' </summary>
    Public Sub prcAddNAInSector()
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_Add_NA_InSector '" & Replace(strUserID, "'", "''") & "'"
            ExecuteNonQuery(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw ex

        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' On failure, callers receive a new plain Exception that carries only the original message.
    ''' </summary>
    Public Function fngetScript() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetScriptNames "
            Return ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as fngetScript, but it lists the names offered for mapping.
    ''' </summary>
    Public Function fngetMappingScript() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetMappingScriptNames "
            Return ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the rows for the script details edit grid, or returns Nothing on any error.
    ''' </summary>
    Public Function fnFillDgvForScriptSchemeMasterDtlsEdit() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetDetailsOfScriptSchemeMasterDtlsEdit"
            Return ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' The connection is opened and the transaction begun before the Try, so a failure there
    ''' reaches the caller directly. Each row of dtEntryDetails is then saved with typed parameters
    ''' instead of spliced text.
    ''' </summary>
    Public Function fnSaveDetailsForScriptSchemeMasterDtlsEdit() As Boolean
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If
        Dim trans As SqlTransaction = conn.BeginTransaction("MastersChanges")
        Try
            '================= Loop Processing ======================
            Dim intCtr As Integer
            With dtEntryDetails
                For intCtr = 0 To .Rows.Count - 1
                    With .Rows(intCtr)
                        ' DBNull codes become empty strings, and a DBNull face value or market lot
                        ' becomes 0. Name has no such guard, so CStr on a DBNull name throws,
                        ' which rolls back every row.
                        strSql = "Execute Usp_EditDetailsOfScriptSchemeMasterDtlsEdit @Name, @BSECode, @NSECode, @ISINNo, @FaceValue, @MarketLot"
                        ExecuteNonQuery(trans, CommandType.Text, strSql, _
                            New SqlParameter("@Name", CStr(.Item("Name"))), _
                            New SqlParameter("@BSECode", CStr(IIf(IsDBNull(.Item("BSE Code")), "", .Item("BSE Code")))), _
                            New SqlParameter("@NSECode", CStr(IIf(IsDBNull(.Item("NSE Code")), "", .Item("NSE Code")))), _
                            New SqlParameter("@ISINNo", CStr(IIf(IsDBNull(.Item("ISIN No")), "", .Item("ISIN No")))), _
                            New SqlParameter("@FaceValue", IIf(IsDBNull(.Item("Script Face Value")), 0, .Item("Script Face Value"))), _
                            New SqlParameter("@MarketLot", IIf(IsDBNull(.Item("Script Market Lot")), 0, .Item("Script Market Lot"))))
                    End With
                Next
            End With
            ' The result is set before the commit. If the commit itself throws, the Catch
            ' overwrites it with False.
            fnSaveDetailsForScriptSchemeMasterDtlsEdit = True
            trans.Commit()
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveDetailsForScriptSchemeMasterDtlsEdit")
            fnSaveDetailsForScriptSchemeMasterDtlsEdit = False
            trans.Rollback()
        End Try
    End Function
    ''' <summary>
    ''' Stores the period start date exactly as given, with no check against the end date.
    ''' </summary>
    Public Property PeriodStartDate() As Date
        Get
            Return dtPeriodStartDate
        End Get
        Set(ByVal value As Date)
            dtPeriodStartDate = value
        End Set
    End Property
    Public Property PeriodEndDate() As Date
        Get
            Return dtPeriodEndDate
        End Get
        Set(ByVal value As Date)
            dtPeriodEndDate = value
        End Set
    End Property
    Public Property AsseementYear() As String
        Get
            Return strAsseementYear
        End Get
        Set(ByVal value As String)
            strAsseementYear = value
        End Set
    End Property

    Public Property FinancialYear() As String
        Get
            Return strFinancialYear
        End Get
        Set(ByVal value As String)
            strFinancialYear = value
        End Set
    End Property

End Class
