' Wraps stored procedures for three investment transaction types (RA, decreases and combined
' increase/decrease entries), plus account and group lookups. Every call reads its inputs from
' class fields such as intCompanyId, Doc_ID, strShh_TRHTransNo and strCriteria, so callers must
' set these before calling. Results come back through return values, ByRef arguments or StrMsg.
' Each method opens the shared conn if it is closed and closes it again in Finally, whatever its
' state on entry; only fnSaveMapingData closes it only if it opened it. The delete methods run
' their checks and cascaded deletes inside one SqlTransaction, so a failure part way through
' leaves nothing deleted.
Option Strict Off
Option Explicit On

Imports libDAAB
Imports System.Data.SqlClient
Imports System.Data
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Security.Cryptography

Partial Public Class clsDataLayer

#Region "Class Member"

#End Region

#Region "RA"


    ''' <summary>
    ''' Asks Usp_canDelete_SHRA whether the current RA entry can be edited. The first column of row
    ''' 0 is a blocking message and the second column fills blnIsIncrease. Any exception, including
    ''' an empty result, returns False and leaves blnIsIncrease unchanged.
    ''' </summary>
    Public Function fncanEditRA(ByRef blnIsIncrease As Boolean) As Boolean


        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_canDelete_SHRA '" & _
                                            Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId & "," & Doc_ID)

            ' StrMsg is assigned only when the message is non-empty. A value left in StrMsg by an
            ' earlier call therefore also makes this return False.
            If ds.Tables(0).Rows(0).Item(0) <> "" Then
                StrMsg = ds.Tables(0).Rows(0).Item(0)
            End If

            ' Option Strict Off lets the column value convert to Boolean at run time. A value that
            ' can't convert throws and is caught below as False.
            blnIsIncrease = ds.Tables(0).Rows(0).Item(1)


            If StrMsg = "" Then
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

    ''' <summary>
    ''' Works like fncanEditRA, but calls Usp_canDelete_SHRA_Op with the same three arguments and
    ''' reads the same two columns.
    ''' </summary>
    Public Function fncanEditRAForOp(ByRef blnIsIncrease As Boolean) As Boolean


        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_canDelete_SHRA_Op '" & _
                                            Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId & "," & Doc_ID)

            If ds.Tables(0).Rows(0).Item(0) <> "" Then
                StrMsg = ds.Tables(0).Rows(0).Item(0)
            End If

            blnIsIncrease = ds.Tables(0).Rows(0).Item(1)


            If StrMsg = "" Then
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

    ''' <summary>
    ''' Returns every table Usp_getInvestmentRAByEntryNo produces for the current entry number, in
    ''' procedure order. On failure it throws a plain Exception that carries only the original
    ''' message, so the original exception type and stack are lost.
    ''' </summary>
    Public Function fnGetRA() As DataSet
        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getInvestmentRAByEntryNo   " & intCompanyId & ",'" & Replace(strShh_TRHTransNo, "'", "''") & "'"

            fnGetRA = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lists lots for the current script up to the given date. The date goes in as yyyyMMdd digits
    ''' with no quotes, and strEscTransID is passed as text. Nothing is returned both when there is
    ''' no result table and when the table is empty, so callers test for Nothing instead of counting
    ''' rows.
    ''' </summary>
    Public Function fnGetLotsForRA(ByVal TransactionDate As DateTime, ByVal strEscTransID As String) As DataTable
        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute  Usp_getLotforRA  " & intCompanyId & ",'" & Replace(Shh_ScriptName, "'", "''") & "'," & TransactionDate.ToString("yyyyMMdd") & ",'" & Replace(strEscTransID, "'", "''") & "'"
            Dim ds As DataSet
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            If ds.Tables.Count > 0 Then
                fnGetLotsForRA = ds.Tables(0)
                If fnGetLotsForRA.Rows.Count = 0 Then
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the lots linked to the transaction number in Shh_TRHTransNo, or Nothing when there
    ''' are none. Errors are rethrown as plain Exceptions, as in fnGetRA.
    ''' </summary>
    Public Function fnGetLotsForRAByTransaction() As DataTable
        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute  Usp_getLotforRAByTransactionID  " & intCompanyId & ",'" & Replace(Shh_TRHTransNo, "'", "''") & "'"
            Dim ds As DataSet
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            If ds.Tables.Count > 0 Then
                fnGetLotsForRAByTransaction = ds.Tables(0)
                If fnGetLotsForRAByTransaction.Rows.Count = 0 Then
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the accounts for the current transaction through usp_getAccountForAllotment and
    ''' returns Nothing when the procedure gives no table or no rows.
    ''' </summary>
    Public Function fnGetAccountsForRA() As DataTable
        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute  usp_getAccountForAllotment  " & intCompanyId & ",'" & Replace(Shh_TRHTransNo, "'", "''") & "'"
            Dim ds As DataSet
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            If ds.Tables.Count > 0 Then
                fnGetAccountsForRA = ds.Tables(0)
                If fnGetAccountsForRA.Rows.Count = 0 Then
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

#End Region

#Region "SHDecrease"

    ''' <summary>
    ''' Searches decrease entries for a script, a date range, strCriteria and Shh_AccountHead. Both
    ''' dates are sent as unquoted yyyyMMdd numbers. Nothing means no match.
    ''' </summary>
    Public Function fnGetDecrease(ByVal dtstart As DateTime, ByVal dtEnd As DateTime) As DataTable
        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getInvestmentDecrease   " & intCompanyId & ", '" & Replace(strShh_ScriptName, "'", "''") & "'," & Format(dtstart, "yyyyMMdd") & "," & Format(dtEnd, "yyyyMMdd") & ",'" & Replace(strCriteria, "'", "''") & "','" & Replace(Shh_AccountHead, "'", "''") & "'"

            Dim ds As DataSet

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            If ds.Tables.Count > 0 Then
                fnGetDecrease = ds.Tables(0)
                If fnGetDecrease.Rows.Count = 0 Then
                    Return Nothing
                End If

            Else
                Return Nothing

            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a decrease entry and its linked daybook transactions as one unit.
    ''' Usp_Delete_SHDecrease returns a message in table 0 and the linked DBH_transNo values in
    ''' table 1. Those values are removed one by one only when the message is empty.
    ''' </summary>
    Public Function fnDeleteDecrease() As Boolean
        Dim trans As SqlTransaction

        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Every statement below runs on this transaction, so a later failure can still undo
            ' earlier deletes.
            trans = conn.BeginTransaction

            Dim ds As DataSet = SqlHelper.ExecuteDataset(trans, CommandType.Text, "Usp_Delete_SHDecrease '" & _
                                                         Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId & "," & Doc_ID)

            StrMsg = ds.Tables(0).Rows(0).Item(0).ToString
            Dim dt As DataTable = ds.Tables(1)
            If StrMsg = "" Then
                ' Stops at the first Usp_DeleteTrans that reports an ErrMsg. Rows after it are not
                ' attempted, and the non-empty StrMsg causes a rollback below.
                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim dr As DataRow
                    dr = dt.Rows(i)
                    ' Appending "" turns a DBNull transaction number into an empty string before
                    ' quotes are doubled.
                    ds = SqlHelper.ExecuteDataset(trans, CommandType.Text, _
                                                    "Usp_DeleteTrans '" & Replace(dr("DBH_transNo") & "", "'", "''") & "'," & intCompanyId)
                    StrMsg = ds.Tables(0).Rows(0).Item("ErrMsg").ToString
                    If StrMsg <> "" Then Exit For
                    dr = Nothing
                Next

            End If


            ' Commits only if neither the check nor any cascaded delete produced a message. With
            ' three linked rows where the second fails, the first delete is rolled back and the
            ' third never runs.
            If StrMsg = "" Then
                fnDeleteDecrease = True
                trans.Commit()
            Else
                fnDeleteDecrease = False
                trans.Rollback()
            End If

        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteDecrease")
            fnDeleteDecrease = False
            ' trans is Nothing when opening the connection or beginning the transaction failed, so
            ' no rollback is attempted then.
            If trans IsNot Nothing Then trans.Rollback()
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Runs the edit check for decrease entries, reading only the message column. The function is
    ''' declared As String, so under Option Strict Off the Boolean results reach the caller as
    ''' "True" or "False" text.
    ''' </summary>
    Public Function fncanEditDecrease() As String


        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_canDelete_SHDecrease '" & _
                                            Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId & "," & Doc_ID)

            If ds.Tables(0).Rows(0).Item(0) <> "" Then
                StrMsg = ds.Tables(0).Rows(0).Item(0)
            End If


            If StrMsg = "" Then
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

    ''' <summary>
    ''' Returns every table from Usp_getInvestmentDecreaseByEntryNo for the current entry number.
    ''' </summary>
    Public Function fnGetDecrease() As DataSet
        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getInvestmentDecreaseByEntryNo   " & intCompanyId & ",'" & Replace(strShh_TRHTransNo, "'", "''") & "'"

            fnGetDecrease = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the same procedure with the same arguments as fnGetLotsForRA, so both return identical
    ''' lots for the same inputs.
    ''' </summary>
    Public Function fnGetLotsForDecrease(ByVal TransactionDate As DateTime, ByVal strEscTransID As String) As DataTable
        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute  Usp_getLotforRA  " & intCompanyId & ",'" & Replace(Shh_ScriptName, "'", "''") & "'," & TransactionDate.ToString("yyyyMMdd") & ",'" & Replace(strEscTransID, "'", "''") & "'"
            Dim ds As DataSet
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            If ds.Tables.Count > 0 Then
                fnGetLotsForDecrease = ds.Tables(0)
                If fnGetLotsForDecrease.Rows.Count = 0 Then
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Calls the same procedure as fnGetLotsForRAByTransaction, keyed on Shh_TRHTransNo.
    ''' </summary>
    Public Function fnGetLotsForDecreaseByTransaction() As DataTable
        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute  Usp_getLotforRAByTransactionID  " & intCompanyId & ",'" & Replace(Shh_TRHTransNo, "'", "''") & "'"
            Dim ds As DataSet
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            If ds.Tables.Count > 0 Then
                fnGetLotsForDecreaseByTransaction = ds.Tables(0)
                If fnGetLotsForDecreaseByTransaction.Rows.Count = 0 Then
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

#End Region

#Region "SHIncreaseDecrease"

    ''' <summary>
    ''' Loads a single combined increase/decrease entry by entry number and returns every result
    ''' table.
    ''' </summary>
    Public Function fnGetIncreaseDecrease() As DataSet
        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getIncreaseDecreaseByEntryNo " & intCompanyId & ",'" & Replace(strShh_TRHTransNo, "'", "''") & "'"

            fnGetIncreaseDecrease = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Searches combined entries with the same filters and date format as the decrease search
    ''' overload. Nothing means no rows.
    ''' </summary>
    Public Function fnGetIncreaseDecrease(ByVal dtstart As DateTime, ByVal dtEnd As DateTime) As DataTable
        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getIncreraseDecrease   " & intCompanyId & ", '" & Replace(strShh_ScriptName, "'", "''") & "'," & Format(dtstart, "yyyyMMdd") & "," & Format(dtEnd, "yyyyMMdd") & ",'" & Replace(strCriteria, "'", "''") & "','" & Replace(Shh_AccountHead, "'", "''") & "'"

            Dim ds As DataSet

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            If ds.Tables.Count > 0 Then
                fnGetIncreaseDecrease = ds.Tables(0)
                If fnGetIncreaseDecrease.Rows.Count = 0 Then
                    Return Nothing
                End If

            Else
                Return Nothing

            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Saves the rows of dtMapping through usp_Save_Daybook_ShHdr_Mapping. When trans is Nothing it
    ''' starts, commits or rolls back its own transaction. Otherwise the caller's transaction is
    ''' used and the caller decides whether to commit. Returns True on success and False after
    ''' logging any error.
    ''' </summary>
    Public Function fnSaveMapingData(ByVal trans As SqlTransaction) As Boolean
        Dim ltrans As SqlTransaction
        Dim strSql As String
        ' Records whether this call opened conn, so Finally does not close a connection a caller
        ' left open for its own transaction.
        Dim blnOpened As Boolean = False
        Try

            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
                blnOpened = True
            End If
            If trans Is Nothing Then
                ltrans = conn.BeginTransaction("ShHdrMapping")
            Else
                ltrans = trans
            End If
            ' With no mapping table there is nothing to save. The transaction just opened is
            ' committed so it doesn't stay pending.
            If dtMapping Is Nothing Then
                If trans Is Nothing Then ltrans.Commit()
                Return True
            End If

            strSql = ""
            Dim strGrTransNo, strTransNo, strLotNo As String

            ' Builds one batch with an exec line for each row, joined by CR LF, and sends it in a
            ' single round trip. Two rows give two exec lines that run in order inside ltrans. A
            ' DBNull in GrTransNo, TransNo or LotNo can't convert to String, so it throws and the
            ' save fails.
            For i As Integer = 0 To dtMapping.Rows.Count - 1
                Dim dr As DataRow = dtMapping.Rows(i)
                strGrTransNo = dr.Item("GrTransNo")
                strTransNo = dr.Item("TransNo")
                strLotNo = dr.Item("LotNo")

                ' This uses intLoggedCompanyID rather than intCompanyId, unlike the other
                ' procedures in this class.
                strSql = strSql & "exec usp_Save_Daybook_ShHdr_Mapping '" & Replace(strGrTransNo, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "','" & Replace(strLotNo, "'", "''") & "'," & intLoggedCompanyID & vbCrLf

            Next

            SqlHelper.ExecuteNonQuery(ltrans, CommandType.Text, strSql)
            If trans Is Nothing Then ltrans.Commit()
            Return True
        Catch ex As Exception
            ' The local strSql shadows the class field, so the log receives the batch that was
            ' built here.
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveMapingData")
            If trans Is Nothing AndAlso ltrans IsNot Nothing Then ltrans.Rollback()
            Return False
        Finally
            If blnOpened Then conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' An entry can be edited only when Usp_canDelete_ShIncreaseDecrease returns no rows. Any rows
    ''' that block it are handed back in DtData. On an exception the result is False and DtData is
    ''' left unchanged.
    ''' </summary>
    Public Function fncanEditIncreaseDecrease(ByRef DtData As DataTable) As Boolean


        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, "exec Usp_canDelete_ShIncreaseDecrease '" & _
                                            Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId & "," & Doc_ID)

            If ds.Tables(0).Rows.Count = 0 Then
                fncanEditIncreaseDecrease = True
            Else
                fncanEditIncreaseDecrease = False
            End If
            DtData = ds.Tables(0)
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a combined entry and its linked daybook transactions in one transaction. Table 0
    ''' lists any rows that block the delete and is returned through dtDeleted even when it is
    ''' empty. Table 1 lists the DBH_transNo values that are removed in turn.
    ''' </summary>
    Public Function fnDeleteIncreaseDecrease(ByRef dtDeleted As DataTable) As Boolean
        Dim trans As SqlTransaction

        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trans = conn.BeginTransaction

            Dim ds As DataSet = SqlHelper.ExecuteDataset(trans, CommandType.Text, "Usp_Delete_ShIncreaseDecrease '" & _
                                                         Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId & "," & Doc_ID)
            ' Zero blocking rows is the only condition under which the cascaded deletes are
            ' attempted.
            Dim blnCanDelete As Boolean = (ds.Tables(0).Rows.Count = 0)
            dtDeleted = ds.Tables(0)

            Dim dt As DataTable = ds.Tables(1)
            If blnCanDelete = True Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim dr As DataRow
                    dr = dt.Rows(i)
                    ds = SqlHelper.ExecuteDataset(trans, CommandType.Text, "Usp_DeleteTrans '" & Replace(dr("DBH_transNo") & "", "'", "''") & "'," & intCompanyId)
                    StrMsg = ds.Tables(0).Rows(0).Item("ErrMsg").ToString
                    If StrMsg <> "" Then
                        blnCanDelete = False
                        Exit For
                    End If
                    dr = Nothing
                Next
            Else
                ' When blocking rows exist, StrMsg gets this fixed text in place of a procedure
                ' message.
                StrMsg = "correspondng entries."
            End If
            ' The outcome depends only on blnCanDelete. A non-empty ErrMsg from Usp_DeleteTrans is
            ' stored in StrMsg and clears blnCanDelete, so the transaction is rolled back.
            If blnCanDelete = True Then
                fnDeleteIncreaseDecrease = True
                trans.Commit()
            Else
                fnDeleteIncreaseDecrease = False
                trans.Rollback()
            End If

        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteIncreaseDecrease")
            fnDeleteIncreaseDecrease = False
            If trans IsNot Nothing Then trans.Rollback()
        Finally
            conn.Close()
        End Try

    End Function

#End Region

#Region "AccountLink"

    ''' <summary>
    ''' Holds the group name used by fnValidateGroup and fnGetGroupDetails, both of which read
    ''' strGrpName.
    ''' </summary>
    Public Property GrpName() As String
        Get
            Return strGrpName
        End Get
        Set(ByVal value As String)
            strGrpName = value
        End Set
    End Property

    Public Property AccountDetails() As DataTable
        Get
            Return dtAccountDetails
        End Get
        Set(ByVal value As DataTable)
            dtAccountDetails = value
        End Set
    End Property

    Public Property GroupDetails() As DataTable
        Get
            Return dtGroupDetails
        End Get
        Set(ByVal value As DataTable)
            dtGroupDetails = value
        End Set
    End Property

    Public Property GrpCoId() As Integer
        Get
            Return intGrpCoId
        End Get
        Set(ByVal value As Integer)
            intGrpCoId = value
        End Set
    End Property

    Public Property SGrpCoId() As Integer
        Get
            Return intSGrpCoId
        End Get
        Set(ByVal value As Integer)
            intSGrpCoId = value
        End Set
    End Property

    Public Property SCoId() As Integer
        Get
            Return intSCoId
        End Get
        Set(ByVal value As Integer)
            intSCoId = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the result of Usp_GetCompanyName. Unlike the fetch methods above, failures return
    ''' Nothing instead of throwing, so callers must check for Nothing.
    ''' </summary>
    Public Function fnFillPerson() As DataSet
        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetCompanyName "

            fnFillPerson = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            fnFillPerson = Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns table 0 of Usp_GetAccountDetails for the company, which is sent as a quoted literal.
    ''' Any error, including a result with no tables, gives Nothing.
    ''' </summary>
    Public Function fnFillAccountName() As DataTable
        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetAccountDetails '" & intCompanyId & "'"

            fnFillAccountName = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnFillAccountName = Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Looks up accounts that already use the name in strACName for this company. The caller
    ''' decides from the returned rows whether the name is a duplicate. Nothing means the lookup
    ''' failed.
    ''' </summary>
    Public Function fnValidateAccount() As DataTable
        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckDupAccountDetails '" & intCompanyId & "', '" & Replace(strACName, "'", "''") & "'"

            fnValidateAccount = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnValidateAccount = Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Checks strGrpName against existing groups through Usp_CheckDupGroup, and returns table 0 or
    ''' Nothing on any error.
    ''' </summary>
    Public Function fnValidateGroup() As DataTable
        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckDupGroup '" & intCompanyId & "','" & Replace(strGrpName, "'", "''") & "' "

            fnValidateGroup = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnValidateGroup = Nothing
        Finally
            conn.Close()
        End Try

    End Function


    ''' <summary>
    ''' Returns the details for the group named in strGrpName. GrpName must be set first, and
    ''' Nothing means the query failed.
    ''' </summary>
    Public Function fnGetGroupDetails() As DataTable
        Try
            If conn.State = 0 Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetGroupDetails '" & intCompanyId & "', '" & Replace(strGrpName, "'", "''") & "'"

            fnGetGroupDetails = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnGetGroupDetails = Nothing
        Finally
            conn.Close()
        End Try
    End Function


#End Region

End Class
