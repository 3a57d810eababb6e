' Data-access methods for investment lots, applications, purchases and RA entries, all built on
' the shared connection conn. Each method opens conn through fnAttachConnection when it is closed,
' builds an EXECUTE text by joining values with single quotes doubled, runs it with
' SqlHelper.ExecuteDataset and closes conn in its Finally block. Most inputs are class fields, not
' parameters, such as strShh_TRHTransNo, intCompanyId, Doc_ID and the filter strings, so the
' caller must set them first. StrMsg is shared by the check and delete methods: fncanEdit... and
' fnHasDecreseEntry write a message into it, and each fnDelete... deletes only when StrMsg is
' empty on entry.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports libDAAB

Partial Public Class clsDataLayer

#Region "Form Mempers/Properites"


#End Region

#Region "Investments Entry"


    ''' <summary>
    ''' Returns the first table from Usp_GetDPMaster, or Nothing when that table has no rows, so
    ''' callers test for Nothing rather than for an empty table. Any failure is rethrown as a plain
    ''' Exception that carries only the original message.
    ''' </summary>
    Public Function fngetDP() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetDPMaster"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            Dim dd As DataTable = ds.Tables(0)

            If ds.Tables(0).Rows.Count = 0 Then
                Return Nothing
            Else
                Return dd
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same shape as fngetDP, reading Usp_GetBrokerMaster. An empty result comes back as Nothing.
    ''' </summary>
    Public Function fngetBroker() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetBrokerMaster"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            Dim dd As DataTable = ds.Tables(0)

            If ds.Tables(0).Rows.Count = 0 Then
                Return Nothing
            Else
                Return dd
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' intCompanyId is appended unquoted, so it reaches the procedure as a number. A result with no
    ''' rows comes back as Nothing.
    ''' </summary>
    Public Function fngetASccountsBelogsTOCB() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetAccountsBelongsToCB " & intCompanyId
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            Dim dd As DataTable = ds.Tables(0)

            If ds.Tables(0).Rows.Count = 0 Then
                Return Nothing
            Else
                Return dd
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' The procedure takes its arguments by position: start date, end date, intLoggedInCompanyId,
    ''' then script, escId, DP name and IB, each text quoted. That order must match the procedure.
    ''' An empty filter string is sent as an empty literal. A quote inside a value, as in A'B, is
    ''' sent as 'A''B'. Note that this uses intLoggedInCompanyId, not the intCompanyId used by the
    ''' application and purchase methods.
    ''' </summary>
    Public Function fngetLot(startdate As Date, Enddate As Date, strScript As String, escId As String, strDPName As String, strIB As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The dates are sent as quoted "dd MMM yyyy" text, and the month abbreviation
            ' comes from the invariant culture, so the names are the same whatever the
            ' client culture. Doubling single quotes keeps each value inside its
            ' literal.
            strSql = "Execute Usp_getLotForInvestment  '" & startdate.ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Enddate.ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "' ," & intLoggedInCompanyId & ",'" & Replace(strScript, "'", "''") & "','" & Replace(escId, "'", "''") & "','" & Replace(strDPName, "'", "''") & "','" & Replace(strIB, "'", "''") & "'"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            Dim dd As DataTable = ds.Tables(0)

            If ds.Tables(0).Rows.Count = 0 Then
                Return Nothing
            Else
                Return dd
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Identical argument list and date formatting to fngetLot, sent to
    ''' Usp_getLotForInvestmentIncrease. A result with no rows comes back as Nothing.
    ''' </summary>
    Public Function fngetLotIncrease(startdate As Date, Enddate As Date, strScript As String, escId As String, strDpName As String, strIB As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getLotForInvestmentIncrease  '" & startdate.ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Enddate.ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "' ," & intLoggedInCompanyId & ",'" & Replace(strScript, "'", "''") & "','" & Replace(escId, "'", "''") & "','" & Replace(strDpName, "'", "''") & "','" & Replace(strIB, "'", "''") & "'"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            Dim dd As DataTable = ds.Tables(0)

            If ds.Tables(0).Rows.Count = 0 Then
                Return Nothing
            Else
                Return dd
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' The transaction number comes from the field strTransNo, not from a parameter. Column 0 of
    ''' the first row becomes the Boolean result and column 1 is written to strType by reference.
    ''' Any exception returns False, including an empty result where Rows(0) fails. When the failure
    ''' happens before column 1 is read, strType keeps the value the caller passed in.
    ''' </summary>
    Public Function fnIsSysEntryForInv(ByRef strType As String) As Boolean
        Try
            fnAttachConnection(DataBaseType.User, False)
            Dim dr As DataRow
            strSql = "Execute Usp_getIsSysEntryForInv '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ""
            dr = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0).Rows(0)
            fnIsSysEntryForInv = dr(0)
            strType = dr(1)
            dr = Nothing
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Like fngetLot but with one argument fewer: there is no IB value after the DP name, so the
    ''' procedure receives six positional arguments.
    ''' </summary>
    Public Function fngetincreaseDecreaseLot(startdate As Date, Enddate As Date, strScript As String, escId As String, strDPName As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getLotForIncreaseDecrease  '" & startdate.ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Enddate.ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "' ," & intLoggedInCompanyId & ",'" & Replace(strScript, "'", "''") & "','" & Replace(escId, "'", "''") & "','" & Replace(strDPName, "'", "''") & "'"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            Dim dd As DataTable = ds.Tables(0)

            If ds.Tables(0).Rows.Count = 0 Then
                Return Nothing
            Else
                Return dd
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' The local strSql hides the class field, so this call leaves the shared strSql untouched. The
    ''' text has no Execute keyword, which SQL Server accepts when a procedure name is the first
    ''' statement of the batch. Both results come back through ByRef parameters: column 0 of the
    ''' first row goes to AcExists and column 1 to correctType. An empty result raises an exception,
    ''' which is rethrown to the caller.
    ''' </summary>
    Public Sub prcValidateDIVIDENDAccount(ByRef AcExists As Boolean, ByRef correctType As Boolean)
        Dim ds As DataSet
        Dim strSql As String = ""
        Try
            fnAttachConnection(DataBaseType.User, False)
            strSql = "usp_checkDividendAccount " & intLoggedCompanyID
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            AcExists = ds.Tables(0).Rows(0).Item(0)
            correctType = ds.Tables(0).Rows(0).Item(1)
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
        End Try
    End Sub
#End Region


#Region "Investments Application Entry"

    ''' <summary>
    ''' Filters come from the fields strShh_ScriptName, strCriteria and strDraccount. The two dates
    ''' are formatted as yyyyMMdd and left unquoted, so each reaches the procedure as an eight-digit
    ''' number.
    ''' </summary>
    Public Function fnGetApplications(dtstart As Date, dtEnd As Date) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getInvestmentApplication   " & intCompanyId & ", '" & Replace(strShh_ScriptName, "'", "''") & "'," & Format(dtstart, "yyyyMMdd") & "," & Format(dtEnd, "yyyyMMdd") & ",'" & Replace(strCriteria, "'", "''") & "','" & Replace(strDraccount, "'", "''") & "'"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            ' Two cases give Nothing: the procedure returns no table at all, or its first table is
            ' empty. Only a non-empty first table is returned.
            If ds.Tables.Count > 0 Then
                Dim dt As DataTable = ds.Tables(0)
                If dt.Rows.Count = 0 Then Return Nothing Else Return dt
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
    ''' Deletes the application and its linked transaction for strShh_TRHTransNo inside one SQL
    ''' transaction, so either both deletions stay or neither does. Returns True only after a
    ''' commit. On a refusal, StrMsg is left holding the procedure's message for the caller to show.
    ''' </summary>
    Public Function fnDeleteApplication() As Boolean

        Dim trn As SqlClient.SqlTransaction
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Both procedure calls below pass trn, so a refusal from Usp_DeleteTrans also undoes
            ' the Usp_Delete_SHApplication work already done.
            trn = conn.BeginTransaction
            Dim ds As DataSet

            ' A message left in StrMsg by an earlier check skips both deletions. The empty
            ' transaction is then rolled back and False is returned.
            If StrMsg = "" Then
                ds = SqlHelper.ExecuteDataset(trn, CommandType.Text, "Usp_Delete_SHApplication '" & Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId & "," & Doc_ID)
                ' Column 0 of the first row is the refusal text. An empty string means the
                ' application row was deleted and the linked transaction can follow.
                StrMsg = ds.Tables(0).Rows(0).Item(0).ToString
                If StrMsg = "" Then
                    ds = SqlHelper.ExecuteDataset(trn, CommandType.Text, "Usp_DeleteTrans '" & Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId)
                    StrMsg = ds.Tables(0).Rows(0).Item("ErrMsg").ToString
                End If
            End If
            If StrMsg = "" Then
                fnDeleteApplication = True
                trn.Commit()
            Else
                fnDeleteApplication = False
                trn.Rollback()
            End If
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteApplication")
            fnDeleteApplication = False
            ' trn is still Nothing when the connection or BeginTransaction failed, so there is
            ' nothing to roll back in that case.
            If trn IsNot Nothing Then trn.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Declared As String but returns the Boolean canDelete, which Visual Basic converts to the
    ''' text "True" or "False". Any non-empty first cell from the procedure replaces StrMsg with a
    ''' fixed message. Because the test reads StrMsg, a message already present before the call also
    ''' yields "False". An exception yields "False" too.
    ''' </summary>
    Public Function fncanEditApplication() As String
        Dim canDelete As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim ds As DataSet
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_canDelete_SHApplication '" & Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId & "," & Doc_ID)
            If ds.Tables(0).Rows(0).Item(0) <> "" Then
                StrMsg = "record can not be deleted as transcation is being used."
            End If

            If StrMsg = "" Then
                canDelete = True
            Else
                canDelete = False
            End If
        Catch ex As Exception
            canDelete = False
        Finally
            conn.Close()
        End Try
        Return canDelete
    End Function
    ''' <summary>
    ''' The closing quote follows a space, so the entry number reaches
    ''' Usp_getInvestmentApplicationByEntryNo with one trailing blank. As in fnGetApplications, no
    ''' table or no rows gives Nothing.
    ''' </summary>
    Public Function fnGetApplication() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getInvestmentApplicationByEntryNo  " & intCompanyId & ", '" & Replace(strShh_TRHTransNo, "'", "''") & " '"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            If ds.Tables.Count > 0 Then
                Dim dt As DataTable = ds.Tables(0)
                If dt.Rows.Count = 0 Then Return Nothing Else Return dt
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

#Region "Investments-Purchase"

    ''' <summary>
    ''' Same filters, date encoding and Nothing-on-empty rule as fnGetApplications, sent to
    ''' Usp_getInvestmentPurchase.
    ''' </summary>
    Public Function fnGetPurchase(dtstart As Date, dtEnd As Date) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getInvestmentPurchase   " & intCompanyId & ", '" & Replace(strShh_ScriptName, "'", "''") & "'," & Format(dtstart, "yyyyMMdd") & "," & Format(dtEnd, "yyyyMMdd") & ",'" & Replace(strCriteria, "'", "''") & "','" & Replace(strDraccount, "'", "''") & "'"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            If ds.Tables.Count > 0 Then
                Dim dt As DataTable = ds.Tables(0)
                If dt.Rows.Count = 0 Then Return Nothing Else Return dt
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
    ''' The extra trailing argument 1 is passed to Usp_Delete_SHPurchase. Its result must hold two
    ''' tables: table 0 carries the refusal message and table 1 lists the linked DBH_transNo values
    ''' to delete. Table 1 is read even when a message came back, so a result without a second table
    ''' ends in the Catch path and returns False.
    ''' </summary>
    Public Function fnDeletePurchase() As Boolean
        Dim trn As SqlClient.SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trn = conn.BeginTransaction
            Dim ds As DataSet

            If StrMsg = "" Then
                ds = SqlHelper.ExecuteDataset(trn, CommandType.Text, "Usp_Delete_SHPurchase '" & Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId & "," & Doc_ID & ",1")
                StrMsg = ds.Tables(0).Rows(0).Item(0).ToString
                Dim dt As DataTable
                ' Example: with three rows in table 1, if the second Usp_DeleteTrans returns an
                ' ErrMsg, the third is never run. The purchase delete and the first transaction
                ' delete are then rolled back together. With no rows, only the purchase delete is
                ' committed.
                dt = ds.Tables(1)
                Dim R As DataRow
                If StrMsg = "" Then
                    For Each R In dt.Rows
                        ' The first linked transaction that returns an ErrMsg ends the loop, and
                        ' that message decides for rollback.
                        ds = SqlHelper.ExecuteDataset(trn, CommandType.Text, "Usp_DeleteTrans '" & R("DBH_transNo") & "'," & intCompanyId)
                        StrMsg = ds.Tables(0).Rows(0).Item("ErrMsg").ToString
                        If StrMsg <> "" Then Exit For
                    Next
                End If
            End If
            If StrMsg = "" Then
                fnDeletePurchase = True
                trn.Commit()
            Else
                fnDeletePurchase = False
                trn.Rollback()
            End If
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnDeletePurchase")
            fnDeletePurchase = False
            If trn IsNot Nothing Then trn.Rollback()
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' intDecreaseID is a String despite its name. It is set from column 1 only when column 0
    ''' carries a message, and otherwise keeps the caller's value. StrMsg takes the procedure's own
    ''' text, not a fixed one. The result is True only when StrMsg is empty, whether it was emptied
    ''' here or was already empty on entry.
    ''' </summary>
    Public Function fncanEditPurchase(ByRef intDecreaseID As String) As Boolean
        Dim canDelete As Boolean
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_canDelete_SHPurchase '" & Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId & "," & Doc_ID)
            If ds.Tables(0).Rows(0).Item(0) <> "" Then
                StrMsg = ds.Tables(0).Rows(0).Item(0)
                intDecreaseID = ds.Tables(0).Rows(0).Item(1)
            End If

            If StrMsg = "" Then
                canDelete = True
            Else
                canDelete = False
            End If
        Catch ex As Exception
            canDelete = False
        Finally
            conn.Close()
        End Try
        Return canDelete
    End Function
    ''' <summary>
    ''' Same check as fncanEditPurchase against Usp_canDelete_SHPurchase_Op, but no second column is
    ''' read. Failures return False.
    ''' </summary>
    Public Function fncanEditPurchaseforIncrease() As Boolean
        Dim canDelete As Boolean
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_canDelete_SHPurchase_Op '" & Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId & "," & Doc_ID)
            If ds.Tables(0).Rows(0).Item(0) <> "" Then
                StrMsg = ds.Tables(0).Rows(0).Item(0)
            End If

            If StrMsg = "" Then
                canDelete = True
            Else
                canDelete = False
            End If
        Catch ex As Exception
            canDelete = False
        Finally
            conn.Close()
        End Try
        Return canDelete
    End Function

    ''' <summary>
    ''' The sense is reversed compared with the fncanEdit methods: a message in StrMsg means True,
    ''' meaning a decrease entry exists. The date comes from the field Shh_Trans as a yyyyMMdd
    ''' number. An exception returns False, which looks the same as finding no decrease entry.
    ''' </summary>
    Public Function fnHasDecreseEntry() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim ds As DataSet
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, "usp_hasDecreseEntry  " & Shh_Trans.ToString("yyyyMMdd") & ",'" & Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId)
            If ds.Tables(0).Rows(0).Item(0) <> "" Then
                StrMsg = ds.Tables(0).Rows(0).Item(0)
            End If

            If StrMsg = "" Then
                fnHasDecreseEntry = False
            Else
                fnHasDecreseEntry = True
            End If
        Catch ex As Exception
            fnHasDecreseEntry = False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' This overload returns the whole DataSet unchecked, with no Nothing for an empty result, so
    ''' callers must look at the table and row counts themselves.
    ''' </summary>
    Public Function fnGetPurchase() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getInvestmentPurchaseByEntryNo   " & intCompanyId & ",'" & Replace(strShh_TRHTransNo, "'", "''") & "'"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return ds

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the field Shh_ScriptName, not the strShh_ScriptName read by the listing methods. The
    ''' transaction date is sent as an unquoted yyyyMMdd number, and the full DataSet is returned as
    ''' is.
    ''' </summary>
    Public Function fnGetLots(TransActiondate As Date) As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getLotForScript " & intCompanyId & ",'" & Replace(Shh_ScriptName, "'", "''") & "'," & Format(TransActiondate, "yyyyMMdd")
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return ds

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function



#End Region

    ''' <summary>
    ''' Same pattern as fnGetPurchase, except the last filter is Shh_AccountHead instead of
    ''' strDraccount. No table or no rows gives Nothing.
    ''' </summary>
    Public Function fnGetRA(dtstart As Date, dtEnd As Date) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getInvestmentRA   " & intCompanyId & ", '" & Replace(strShh_ScriptName, "'", "''") & "'," & Format(dtstart, "yyyyMMdd") & "," & Format(dtEnd, "yyyyMMdd") & ",'" & Replace(strCriteria, "'", "''") & "','" & Replace(Shh_AccountHead, "'", "''") & "'"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            If ds.Tables.Count > 0 Then
                Dim dt As DataTable = ds.Tables(0)
                If dt.Rows.Count = 0 Then Return Nothing Else Return dt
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
    ''' Same transaction flow as fnDeletePurchase, minus its trailing argument. Table 0 of
    ''' Usp_Delete_SHRA carries the message, and each DBH_transNo in table 1 is passed to
    ''' Usp_DeleteTrans until one returns an ErrMsg. Any message rolls everything back and returns
    ''' False.
    ''' </summary>
    Public Function fnDeleteRA() As Boolean
        Dim trn As SqlClient.SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trn = conn.BeginTransaction
            Dim ds As DataSet

            If StrMsg = "" Then
                ds = SqlHelper.ExecuteDataset(trn, CommandType.Text, "Usp_Delete_SHRA '" & Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId & "," & Doc_ID)
                StrMsg = ds.Tables(0).Rows(0).Item(0).ToString
                Dim dt As DataTable
                dt = ds.Tables(1)
                Dim R As DataRow
                If StrMsg = "" Then
                    For Each R In dt.Rows
                        ds = SqlHelper.ExecuteDataset(trn, CommandType.Text, "Usp_DeleteTrans '" & R("DBH_transNo") & "'," & intCompanyId)
                        StrMsg = ds.Tables(0).Rows(0).Item("ErrMsg").ToString
                        If StrMsg <> "" Then Exit For
                    Next
                End If
            End If
            If StrMsg = "" Then
                fnDeleteRA = True
                trn.Commit()
            Else
                fnDeleteRA = False
                trn.Rollback()
            End If
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteRA")
            fnDeleteRA = False
            If trn IsNot Nothing Then trn.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

End Class
