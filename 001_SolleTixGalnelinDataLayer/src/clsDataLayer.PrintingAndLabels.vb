' Builds EXECUTE statements for stored procedures from values the caller first stores on this
' partial class (criteria, the date range, the logged company, image paths, label layout and
' account names), runs them on the shared connection `conn`, and returns the result as a
' DataTable, a DataSet or a success flag. Each method opens `conn` through fnAttachConnection only
' when it is closed, and closes it in Finally, so every call leaves it closed. The label
' properties only hold the values that fnInsertOrUpdateLabelDetails later saves in one
' transaction. fnCreateAndAddDatabase creates a database, adds two users to it and registers it,
' and calls dropDb to remove the database if a later step fails.
#Region "using"
Imports System.Data.SqlClient
Imports libDAAB
Imports System.Data.OleDb

#End Region

Partial Public Class clsDataLayer

    ''' <summary>
    ''' Reads strCriteria, dtpSdate, dtpEDate and intLoggedCompanyID, so the caller must set them
    ''' first. It returns only the first result table, and returns Nothing on any error, so callers
    ''' must test for Nothing.
    ''' </summary>
    Public Function fnGETREPORTSOURCEFORDetailedPrinting() As DataTable
        Try
            ' An open connection is reused as it is, but Finally closes it whichever way the call
            ' ends, so a caller that opened conn finds it closed afterwards.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Replace doubles each single quote so the criteria stays one literal, e.g. Joe's
            ' becomes 'Joe''s'. Each date is sent as an unquoted eight-digit number: 5 April 2024
            ' gives 20240405.
            Dim strQuery As String = "Execute USP_GETREPORTSOURCEFORDetailedPrinting '" & Replace(strCriteria, "'", "''") & "'," & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & ",'" & intLoggedCompanyID & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)

        Catch ex As Exception

            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as the detailed print, but without the company ID. The image path and logo path
    ''' follow the two dates as quoted arguments, in that order.
    ''' </summary>
    Public Function fnGETREPORTSOURCEFORInvPrintForServiceTax() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String = "Execute USP_GETREPORTSOURCEFORInvPrinForServiceTAX '" & Replace(strCriteria, "'", "''") & "'," & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & ""
            strQuery = strQuery & ",'" & Replace(strImagePath, "'", "''") & "','" & Replace(strLogoPath, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)

        Catch ex As Exception

            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Returns the whole DataSet rather than Tables(0), so callers can reach every result set the
    ''' procedure returns. Only the image path is added after the dates.
    ''' </summary>
    Public Function fnGETREPORTSOURCEFORInvPrintForJOB() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String = "Execute USP_GETREPORTSOURCEFORInvPrinForJOB '" & Replace(strCriteria, "'", "''") & "'," & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & ""
            strQuery = strQuery & ",'" & Replace(strImagePath, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)

        Catch ex As Exception

            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sends three quoted paths after the dates, in this order: image, logo, QR.
    ''' </summary>
    Public Function fnGETREPORTSOURCEFORInvoicePrinting_Ex() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String = "Execute USP_GETREPORTSOURCEFORInvoicePrinting_Ex '" & Replace(strCriteria, "'", "''") & "'," & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & ""
            strQuery = strQuery & ",'" & Replace(strImagePath, "'", "''") & "','" & Replace(strLogoPath, "'", "''") & "','" & Replace(strqrPath, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)

        Catch ex As Exception

            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Takes no criteria. The company ID is the only argument and is sent unquoted.
    ''' </summary>
    Public Function fnGetECessAndHCess() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strQuery As String = "Execute Usp_GetHCessandECess " & intLoggedCompanyID & ""

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)

        Catch ex As Exception

            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads strItemName, the three quantity fields, the three label counts, dtpSdate, strChallanNo
    ''' and strSubItemName. On error it returns Nothing rather than an empty DataSet.
    ''' </summary>
    Public Function fnGetreportSourceforLabel() As DataSet
        Try
            If (conn.State = ConnectionState.Closed) Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' This date is quoted and written as dd-MMM-yyyy, e.g. 05-Apr-2024. MMM takes the
            ' month name from the invariant culture. The three quantities and three label counts are
            ' integers passed without quotes.
            Dim strQuery As String = "Execute Usp_GetReportSourceforItemLabel '" & Replace(strItemName, "'", "''") & "', " & intqty1 & "," & intqty2 & "," & intqty3 & "," & intLbl1 & "," & intLbl2 & "," & intLbl3 & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strChallanNo, "'", "''") & "','" & Replace(strSubItemName, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' These Lb properties and LabelType only store values in backing fields.
    ''' fnInsertOrUpdateLabelDetails reads the fields directly, so set them all before saving.
    ''' </summary>
    Property LbAddress() As String
        Set(ByVal value As String)
            strLbAddress = value
        End Set
        Get
            Return strLbAddress
        End Get
    End Property

    Property LbCompany() As String
        Set(ByVal value As String)
            strLbCompany = value
        End Set
        Get
            Return strLbCompany
        End Get
    End Property
    Property LbCCTel() As String
        Set(ByVal value As String)
            strLbCCTel = value
        End Set
        Get
            Return strLbCCTel
        End Get
    End Property
    Property LbCCEmail() As String
        Set(ByVal value As String)
            strLbCCEmail = value
        End Set
        Get
            Return strLbCCEmail
        End Get
    End Property

    ''' <summary>
    ''' The margins and spacing are Double and go through fnSqlNumber when saved, unlike the text
    ''' properties, which are quoted.
    ''' </summary>
    Property LbTMargin() As Double
        Set(ByVal value As Double)
            dblLbTMargin = value
        End Set
        Get
            Return dblLbTMargin
        End Get
    End Property
    Property LbBMargin() As Double
        Set(ByVal value As Double)
            dblLbBMargin = value
        End Set
        Get
            Return dblLbBMargin
        End Get
    End Property
    Property LbRtMargin() As Double
        Set(ByVal value As Double)
            dblLbRTMargin = value
        End Set
        Get
            Return dblLbRTMargin
        End Get
    End Property
    Property LbLtMargin() As Double
        Set(ByVal value As Double)
            dblLbLtMargin = value
        End Set
        Get
            Return dblLbLtMargin
        End Get
    End Property
    Property LbSpace() As Double
        Set(ByVal value As Double)
            dblLbSpace = value
        End Set
        Get
            Return dblLbSpace
        End Get
    End Property

    Property LbSpaceRows() As Double
        Set(ByVal value As Double)
            dblLbSpaceRows = value
        End Set
        Get
            Return dblLbSpaceRows
        End Get
    End Property
    Property LbImportedOn() As String
        Set(ByVal value As String)
            strLbImportedon = value
        End Set
        Get
            Return strLbImportedon
        End Get
    End Property

    Property LbLine1() As String
        Set(ByVal value As String)
            strLbLine1 = value
        End Set
        Get
            Return strLbLine1
        End Get
    End Property
    Property LbLine2() As String
        Set(ByVal value As String)
            strLbLine2 = value
        End Set
        Get
            Return strLbLine2
        End Get
    End Property
    Property LbLine3() As String
        Set(ByVal value As String)
            strLbLine3 = value
        End Set
        Get
            Return strLbLine3
        End Get
    End Property
    Property LbPkdOn() As String
        Set(ByVal value As String)
            strLbPkdOn = value
        End Set
        Get
            Return strLbPkdOn
        End Get
    End Property

    Property LabelType() As String
        Set(ByVal value As String)
            strLabelType = value
        End Set
        Get
            Return strLabelType
        End Get
    End Property
    ''' <summary>
    ''' Looks up the saved label settings for the account named in strACName. That same field is the
    ''' key that fnInsertOrUpdateLabelDetails saves under.
    ''' </summary>
    Public Function fnGetDataSourceForLabelDtl() As DataSet
        Try
            If (conn.State = ConnectionState.Closed) Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String = "Execute USP_GETDataSourceForLabelDtl '" & Replace(strACName, "'", "''") & "'"

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Saves the label header and its object positions as one unit. The header upsert returns an
    ''' ID, the old positions for that ID are deleted, and each row of dtPosition is inserted again.
    ''' Everything runs in one transaction, so a failure part way leaves the stored positions
    ''' unchanged.
    ''' </summary>
    Public Function fnInsertOrUpdateLabelDetails() As Boolean
        Dim strQuery As String
        Dim memTrans As SqlTransaction
        Try

            If (conn.State = ConnectionState.Closed) Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Every later command passes memTrans, so it runs on conn inside this transaction. A
            ' command sent without it would fail while the transaction is open.
            memTrans = conn.BeginTransaction("Daybook Transaction")

            strQuery = "Execute USP_InsertOrUpdateLabelDetails '" & Replace(strACName, "'", "''") & "', '" & Replace(strLbAddress, "'", "''") & "','" & Replace(strLbCompany, "'", "''") & "','" & Replace(strLbCCTel, "'", "''") & "','" & Replace(strLbCCEmail, "'", "''") & "'," & fnSqlNumber(dblLbTMargin) & "," & fnSqlNumber(dblLbBMargin) & "," & fnSqlNumber(dblLbRTMargin) & "," & fnSqlNumber(dblLbLtMargin) & "," & fnSqlNumber(dblLbSpace) & "," & fnSqlNumber(intChqWidth) & ", " & fnSqlNumber(intChqHeight) & "," & fnSqlNumber(intRulerWidth) & ", " & fnSqlNumber(intRulerHeight) & "," & fnSqlNumber(dblLbSpaceRows) & ",'" & Replace(strLbImportedon, "'", "''") & "','" & Replace(strLbPkdOn, "'", "''") & "','" & Replace(strLbLine1, "'", "''") & "','" & Replace(strLbLine2, "'", "''") & "','" & Replace(strLbLine3, "'", "''") & "','" & Replace(strLabelType, "'", "''") & "'"


            ' The header procedure must return the ID as a single value. If no row comes back,
            ' CInt(Nothing) gives 0. If it returns DBNull, CInt throws and the Catch rolls back.
            Dim intAcID As Integer = CInt(SqlHelper.ExecuteScalar(memTrans, CommandType.Text, strQuery))
            Dim intRes As Integer
            ' The delete comes before the inserts, so a save replaces the positions instead of
            ' adding to them. Without it, saving twice would duplicate every object.
            strQuery = "Execute USP_DeleteLabelPrintDtl " & intAcID
            intRes = SqlHelper.ExecuteNonQuery(memTrans, CommandType.Text, strQuery)

            If Not dtPosition Is Nothing Then
                ' The rows go in index order, 0 to Count - 1. An empty table skips the loop, so
                ' the header is saved with no positions.
                For i As Integer = 0 To dtPosition.Rows.Count - 1
                    With dtPosition.Rows(i)
                        ' Each position row needs Obj_Name, Obj_Top, Obj_Left, Obj_FontName,
                        ' Obj_FontSize and Obj_FontStyle. The numeric ones are joined without
                        ' quotes through fnSqlNumber, so each prints as a plain number, for example 12.5 and not
                        ' 12,5, which would read as two arguments.
                        strQuery = "Execute USP_InsertOrUpdateLabelLocationDetails " & intAcID & ", '" & Replace(.Item("Obj_Name").ToString, "'", "''") & "', " & fnSqlNumber(.Item("Obj_Top")) & ", " & fnSqlNumber(.Item("Obj_Left")) & ", '" & Replace(.Item("Obj_FontName").ToString, "'", "''") & "', " & fnSqlNumber(.Item("Obj_FontSize")) & ",'" & Replace(.Item("Obj_FontStyle").ToString, "'", "''") & "'"
                        intRes = SqlHelper.ExecuteNonQuery(memTrans, CommandType.Text, strQuery)
                    End With
                Next
            End If
            ' The commit depends on the last statement run. With dtPosition Nothing or empty, the
            ' save commits whether or not the delete found old rows.
            If intRes > 0 OrElse dtPosition Is Nothing OrElse dtPosition.Rows.Count = 0 Then
                ' The return value is set through the function name before Commit. Exit Function
                ' still runs Finally, which closes conn. If Commit itself throws, the Catch
                ' returns False.
                fnInsertOrUpdateLabelDetails = True
                memTrans.Commit()
                Exit Function
            End If
            ' Reached when rows were supplied and the last insert reported no rows affected. A
            ' procedure that turns off row counts makes ExecuteNonQuery report -1, which also
            ' lands here.
            memTrans.Rollback()
            fnInsertOrUpdateLabelDetails = False

        Catch ex As Exception
            ' strQuery holds whichever statement was built last, so the log shows the command that
            ' was running when the error occurred. memTrans is still Nothing if the connection
            ' failed before BeginTransaction.
            modDlErrorLog.FnLogDlError(ex, strQuery, "clsDataLayer.fnInsertOrUpdateLabelDetails")
            If memTrans IsNot Nothing Then memTrans.Rollback()
            Return False
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Returns the first table for the given label type. Its Finally disposes conn as well as
    ''' closing it, as do fnGetLabelTemplateNames and fnGetDatasourceforLabelPrinting.
    ''' </summary>
    Public Function fnGetLabelContents(ByVal strtype As String) As DataTable
        Try
            If (conn.State = ConnectionState.Closed) Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String = "Execute USP_GetLabelContents '" & Replace(strtype, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Takes no argument. The procedure name ends in a trailing space and is followed by no
    ''' parameters.
    ''' </summary>
    Public Function fnGetLabelTemplateNames() As DataSet
        Try
            If (conn.State = ConnectionState.Closed) Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String = "Execute USP_GetLabelTemplateNames "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes the statement to the class field strSql rather than a local. It omits Execute, which
    ''' works because T-SQL accepts a bare procedure name as the first statement of a batch.
    ''' </summary>
    Public Function fnGetACForReport(ByVal strtype As String) As DataTable
        Dim dtSet As New DataSet
        Dim dt As New DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Usp_GetLabelTemplate '" & Replace(strtype, "'", "''") & "'"
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
            Return dt
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Unlike most methods here, the company ID comes first and the quoted criteria second.
    ''' </summary>
    Public Function fnGetReportSourceForAddressLabelPrinting() As datatable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strQuery As String = "Execute Usp_GetReportSourceForAddLablePrinting    " & intLoggedCompanyID & ", '" & Replace(strCriteria, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Returns every result set for the given label type, and disposes conn in Finally.
    ''' </summary>
    Public Function fnGetDatasourceforLabelPrinting(ByVal strtype As String) As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String = "Execute Usp_GetAllDataSourceforLabelPrint '" & Replace(strtype, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sends strView as the only, quoted argument. It returns the full DataSet, or Nothing on
    ''' error.
    ''' </summary>
    Public Function fnGetDatasourcesForAddressReg() As DataSet
        Try
            If (conn.State = ConnectionState.Closed) Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String = " Usp_GetDataSourcesForAddressReg'" & Replace(strView, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creates the database on a separate master connection, then adds two users with their schemas
    ''' and roles inside it, then registers it through conn. blnDataBaseCreted turns True only after
    ''' CREATE DATABASE succeeds, so the Catch drops only a database that this call created.
    ''' </summary>
    Public Function fnCreateAndAddDatabase(ByVal strnewdatabase As String, ByVal Fromdt As Date, ByVal ToDate As Date, ByVal strFinancialYear As String, ByVal strAssesmentYear As String, ByVal strpath As String, ByVal intUserID As Integer) As Boolean
        Dim blnDataBaseCreted As Boolean = False
        Dim con As SqlConnection = Nothing
        Try
            con = fnGetmasterDBConnection()
            If (con.State = ConnectionState.Closed) Then
                con.Open()
            End If

            ' The name is bracketed with each ] doubled, so a]b becomes [a]]b] and cannot end the
            ' identifier early.
            strSql = "Create Database [" & Replace(strnewdatabase, "]", "]]") & "]"
            Call SqlHelper.ExecuteNonQuery(con, CommandType.Text, strSql)
            blnDataBaseCreted = True
            If con.State <> ConnectionState.Closed Then
                con.Close()
            End If
            '@@@ CREATING USERS @@@
            con.ConnectionString = Replace(con.ConnectionString, "master", strnewdatabase) & " password=" & strSaPassword
            ' The connection string was rewritten just above to point at the new database, so the
            ' users and schemas below are created there and not in master.
            If (con.State = ConnectionState.Closed) Then
                con.Open()
            End If
            strSql = "CREATE USER [appuser] FOR LOGIN [appuser] With DEFAULT_SCHEMA = [appuser]"
            Call SqlHelper.ExecuteNonQuery(con, CommandType.Text, strSql)
            strSql = "CREATE SCHEMA [appuser] AUTHORIZATION [appuser]"
            Call SqlHelper.ExecuteNonQuery(con, CommandType.Text, strSql)

            ' The four role grants run as one batch separated by newlines. Any grant that fails
            ' raises an error into the Catch, which then drops the database.
            strSql = "exec sp_addrolemember db_datareader, appuser " & vbNewLine
            strSql &= "exec sp_addrolemember db_dataWriter, appuser " & vbNewLine
            strSql &= "exec sp_addrolemember db_ddladmin, appuser " & vbNewLine
            strSql &= "exec sp_addrolemember db_owner, appuser "
            Call SqlHelper.ExecuteNonQuery(con, CommandType.Text, strSql)

            strSql = "CREATE USER [dbMaster] FOR LOGIN [dbMaster] With DEFAULT_SCHEMA = [dbMaster]"
            Call SqlHelper.ExecuteNonQuery(con, CommandType.Text, strSql)
            strSql = "CREATE SCHEMA [dbMaster] AUTHORIZATION [dbMaster]"
            Call SqlHelper.ExecuteNonQuery(con, CommandType.Text, strSql)

            strSql = "exec sp_addrolemember db_datareader, dbMaster " & vbNewLine
            strSql &= "exec sp_addrolemember db_dataWriter, dbMaster " & vbNewLine
            strSql &= "exec sp_addrolemember db_ddladmin, dbMaster " & vbNewLine
            strSql &= "exec sp_addrolemember db_owner, dbMaster "
            Call SqlHelper.ExecuteNonQuery(con, CommandType.Text, strSql)

            If con.State <> ConnectionState.Closed Then
                con.Close()
            End If

            ' Switches to conn for the registration, using DataBaseType.Master rather than User.
            If (conn.State = ConnectionState.Closed) Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If

            ' The from and to dates are sent as unquoted yyyyMMdd numbers, e.g. 1 April 2024 gives
            ' 20240401. The user ID goes last.
            strSql = "exec usp_addDatabaseToDataMaster '" & Replace(strnewdatabase, "'", "''") & "'," & Fromdt.ToString("yyyyMMdd") & "," & ToDate.ToString("yyyyMMdd") & ",'" & Replace(strFinancialYear, "'", "''") & "','" & Replace(strAssesmentYear, "'", "''") & "','C:\'," & intUserID
            Call SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            Return True
        Catch ex As Exception
            ' ClearPool removes pooled sessions that still use this connection string. An open
            ' pooled session on the new database would block the DROP DATABASE in dropDb.
            If con IsNot Nothing Then
                con.Close()
                SqlConnection.ClearPool(con)
            End If
            If blnDataBaseCreted Then
                dropDb(strnewdatabase)
            End If
            Return False
        Finally
            ' conn is closed here even when the failure came before conn was opened.
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Opens its own master connection. An error is shown in a message box and not thrown, so
    ''' fnCreateAndAddDatabase returns False whether or not the drop succeeds.
    ''' </summary>
    Public Sub dropDb(ByVal strDbName As String)
        Dim con As SqlConnection = fnGetmasterDBConnection()
        Try
            If (con.State = ConnectionState.Closed) Then
                con.Open()
            End If
            strSql = "DROP DATABASE [" & Replace(strDbName, "]", "]]") & "]"
            Call SqlHelper.ExecuteNonQuery(con, CommandType.Text, strSql)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            con.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Stores the certificate-received flag in blnCertRecd. None of the methods shown here read it.
    ''' </summary>
    Property Is_TDSCertificateRecd() As Boolean
        Set(ByVal value As Boolean)
            blnCertRecd = value
        End Set
        Get
            Return blnCertRecd
        End Get
    End Property
    ''' <summary>
    ''' Stores a DataTable reference in dtTDSCert. None of the methods shown here read it.
    ''' </summary>
    Property TDSCert() As DataTable
        Set(ByVal value As DataTable)
            dtTDSCert = value
        End Set
        Get
            Return dtTDSCert
        End Get
    End Property

    ''' <summary>
    ''' The statement starts with the procedure name and no Execute, which is valid as the first
    ''' statement of a batch. The company ID is sent unquoted.
    ''' </summary>
    Public Function fnGetAccountsWithTDS() As DataTable
        Dim dt As New DataTable
        Try
            If conn.State = ConnectionState.Closed Then

                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strQuery As String = " USP_GetAccountsWithTDS " & intLoggedCompanyID & ""
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)

            Return dt

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sends the unquoted company ID and strACName, quoted with single quotes doubled. It returns
    ''' the first table, or Nothing on error.
    ''' </summary>
    Public Function fnGetDetailsForTDSCertificateReceipt() As DataTable
        Dim dt As New DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strQuery As String = " USP_GetTDSCertificateReceipt " & intLoggedCompanyID & ",'" & Replace(strACName, "'", "''") & "'"
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)

            Return dt

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function


End Class
