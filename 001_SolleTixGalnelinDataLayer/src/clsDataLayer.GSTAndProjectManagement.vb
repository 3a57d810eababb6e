' Runs stored procedures for GST return reports, GST logins, e-invoice numbers, project management
' masters, cost centers, collection follow-ups and item merges. Nearly every method takes no
' arguments and reads class fields instead, so callers must set the matching fields or properties
' first. Each method attaches the user database and opens the shared conn when it is closed, then
' closes it again before returning. Most build an EXEC text with single quotes doubled and run it
' through SqlHelper. Errors are caught rather than thrown: getters return Nothing, saves return
' False, fnIsDuplicateMasterName returns True, fnMergeItem returns a message, and only
' fnUpdateEInvoice spans several statements in one transaction.
Imports System.Data.SqlClient
Imports libDAAB.SqlHelper
Imports System.Math
Imports libDAAB
Imports System.Web.Mail
Imports TransactionType
Imports SolleTix.Galnelin.Common
Imports libMessages
Imports System.Drawing
Imports System.Drawing.Imaging
Imports ZXing
Imports ZXing.Common
Imports ZXing.QrCode
Imports System.Web.Script.Serialization
Imports SolleTix.Galnelin.Report
Imports System.Security.Cryptography
Imports System.Text.Encoding
Imports System.Net.http
Partial Public Class clsDataLayer

#Region "Private variables"

#End Region


    ''' <summary>
    ''' Returns every table the procedure yields for the logged company, with intLoggedCompanyID
    ''' appended unquoted as a number. Any exception gives Nothing, and the Finally closes the
    ''' connection on both the success and the error path.
    ''' </summary>
    Public Function fnGetGroupAndAccountTypeFromMaster() As DataSet
        Dim dsLedger As DataSet

        Try
            ' The database is attached and opened only when the connection is closed, so a
            ' caller's open connection is reused. The Finally still closes it, so it does not stay
            ' open across this call.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String
            strQuery = "Usp_GetGroupAndAccountTypeFromMaster " & intLoggedCompanyID
            dsLedger = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
            Return dsLedger
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads strACName and returns only the first table. A result with no tables makes Tables(0)
    ''' throw, which the Catch turns into Nothing.
    ''' </summary>
    Public Function fnGetGroupAndAccountTypeFromAccountMaster() As DataTable
        Dim dtLedger As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String
            ' Replace doubles every single quote so the name stays inside its SQL literal; for
            ' example A'B is sent as 'A''B'.
            strQuery = "USP_GetGroupAndAccountTypeFromAccountMaster '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID

            dtLedger = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)
            Return dtLedger
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    'GSTR1
    Public Function GetreportsourceforGSTR1() As DataSet
        Dim dsGSTR1Data As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String


            ' Company kinds PROF and JOB use the _Prof procedure, and every other value, including
            ' an unset one, uses the standard procedure. This method reads intLoggedInCompanyId, a
            ' different field from the intLoggedCompanyID used by the two methods above.
            If pbstrCompany = "PROF" Or pbstrCompany = "JOB" Then
                ' Dates are sent as dd-MMM-yyyy with a month abbreviation so SQL Server does not
                ' read day and month in the wrong order. The abbreviation comes from the invariant
                ' culture.
                strQuery = "usp_GetreportsourceforGSTR1_Prof " & intLoggedInCompanyId & ",'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Else
                strQuery = "usp_GetreportsourceforGSTR1 " & intLoggedInCompanyId & ",'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If

            dsGSTR1Data = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
            Return dsGSTR1Data
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Unlike GetreportsourceforGSTR1, this method calls one procedure for all companies and passes
    ''' the company kind as a fourth, quoted argument.
    ''' </summary>
    Public Function GetreportsourceforGSTR1_CSV() As DataSet
        Dim dsGSTR1Data As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String
            Dim strIX As String

            ' JOB is folded into PROF, so the procedure only ever receives PROF or STD.
            If pbstrCompany = "PROF" Or pbstrCompany = "JOB" Then
                strIX = "PROF"
            Else
                strIX = "STD"
            End If

            strQuery = "usp_GetreportsourceforGSTR1_CSV " & intLoggedInCompanyId & ",'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & strIX & "'"


            dsGSTR1Data = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
            Return dsGSTR1Data
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the procedure returns at least one row for the code and state pair, and
    ''' False for zero rows or any error. Because the Catch does not return, the Close after the Try
    ''' runs on every path.
    ''' </summary>
    Public Function fnValidateStateAndStateCode() As Boolean
        Dim strQuery As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            ' The arguments are positional, with the state code first and the state name second.
            strQuery = "Execute Usp_ValidateState "
            strQuery = strQuery & "'" & Replace(strConsigneeStateCode, "'", "''") & "',"
            strQuery = strQuery & "'" & Replace(strConsigneeState, "'", "''") & "'"
            If SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0).Rows.Count > 0 Then
                fnValidateStateAndStateCode = True
            Else
                fnValidateStateAndStateCode = False
            End If

        Catch ex As Exception
            fnValidateStateAndStateCode = False
        End Try
        conn.Close()
    End Function
    Public Property GSTUserName() As String
        Get
            Return strGSTUserName
        End Get
        Set(ByVal Value As String)
            strGSTUserName = Value
        End Set
    End Property
    Public Property GSTPassword() As String
        Get
            Return strGSTPassword
        End Get
        Set(ByVal Value As String)
            strGSTPassword = Value
        End Set
    End Property
    ''' <summary>
    ''' Runs a single procedure for every company kind with the same date format, without the PROF
    ''' or JOB split that GSTR1 uses.
    ''' </summary>
    Public Function GetreportsourceforGSTR2() As DataSet
        Dim dsGSTR2Data As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String
            strQuery = "usp_GetreportsourceforGSTR2 " & intLoggedInCompanyId & ",'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            dsGSTR2Data = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
            Return dsGSTR2Data
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The statement goes into the shared strSql field rather than a local, so it remains there
    ''' after the call. The method reads intLoggedCompanyID and strUserID.
    ''' </summary>
    Public Function fnGetDataSource_GST() As DataTable
        Dim dtGSTData As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetDataSource_GST " & intLoggedCompanyID & ",'" & Replace(strUserID, "'", "''") & "'"
            dtGSTData = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
            Return dtGSTData
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads strACName, the same field that fnGetGroupAndAccountTypeFromAccountMaster uses, so that
    ''' field must be set before calling.
    ''' </summary>
    Public Function fnGetWebLogin_GST() As DataTable
        Dim dtWebLogin As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetLogin_GST " & intLoggedCompanyID & ",'" & Replace(strACName, "'", "''") & "'"
            dtWebLogin = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
            Return dtWebLogin
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Save and delete both take the pair strMasterName and strMasterType. True means only that no
    ''' exception was raised, because the procedure's own result is not read.
    ''' </summary>
    Public Function fnSaveProjectManagementMaster() As Boolean
        Dim strQuery As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            strQuery = "Execute USP_SaveProjectManagementMaster '" & Replace(strMasterName, "'", "''") & "',"
            strQuery = strQuery & "'" & Replace(strMasterType, "'", "''") & "'"

            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQuery)
            fnSaveProjectManagementMaster = True
        Catch ex As Exception
            fnSaveProjectManagementMaster = False
        End Try
        conn.Close()
    End Function
    ''' <summary>
    ''' Sends the same argument pair as the save method, so the row is identified by both the name
    ''' and the type.
    ''' </summary>
    Public Function fnDeleteProjectManagementMaster() As Boolean
        Dim strQuery As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            strQuery = "Execute USP_DeleteProjectManagementMaster '" & Replace(strMasterName, "'", "''") & "',"
            strQuery = strQuery & "'" & Replace(strMasterType, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQuery)
            fnDeleteProjectManagementMaster = True
        Catch ex As Exception
            fnDeleteProjectManagementMaster = False
        End Try
        conn.Close()
    End Function
    ''' <summary>
    ''' The attach and open steps sit outside the Try, so a failure there reaches the caller instead
    ''' of producing Nothing.
    ''' </summary>
    Public Function fnGetAllProjectManagementMaster() As DataTable
        Dim ds As New DataSet
        Dim strQuery As String = ""


        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(clsDataLayer.DataBaseType.User, False)
            conn.Open()
        End If
        Try

            strQuery = "Execute USP_GetAllProjectManagementMaster "
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
        Catch ex As Exception
            ds = Nothing
        End Try
        conn.Close()

        ' This guard keeps the failed-query case from reaching Tables(0). A query that succeeds
        ' but returns no tables still throws on the next line.
        If ds Is Nothing Then Return Nothing
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Holds the rows that fnSaveCostCenterForJob writes, and it must be assigned before that
    ''' method is called.
    ''' </summary>
    Public Property CostCenterJob() As DataTable
        Get
            Return dtCostCenterJob
        End Get
        Set(ByVal Value As DataTable)
            dtCostCenterJob = Value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same pattern as fnGetAllProjectManagementMaster: the connection is opened
    ''' outside the Try, the result is Nothing on a query error, and the first table is returned.
    ''' </summary>
    Public Function fnGetDataSourceForCostCenterJob() As DataTable
        Dim ds As New DataSet
        Dim strQuery As String = ""


        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(clsDataLayer.DataBaseType.User, False)
            conn.Open()
        End If
        Try
            strQuery = "Execute GetDataSourceForCostCenter "
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
        Catch ex As Exception
            ds = Nothing
        End Try
        conn.Close()

        If ds Is Nothing Then Return Nothing
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Runs one EXEC per row without a transaction. If a row fails partway through, the rows before
    ''' it stay saved and the method returns False. A Nothing table writes nothing and returns True.
    ''' </summary>
    Public Function fnSaveCostCenterForJob() As Boolean
        Dim strQuery As String = ""

        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(clsDataLayer.DataBaseType.User, False)
            conn.Open()
        End If
        Try

            If Not dtCostCenterJob Is Nothing Then
                For intCnt As Int32 = 0 To dtCostCenterJob.Rows.Count - 1
                    ' Each row must have the columns DB_TransNo, Client, Cost Center and Db_CoId,
                    ' and a missing column throws. A DBNull cost center is sent as '' and Db_CoId
                    ' is appended unquoted.
                    strQuery = "Execute USP_SaveCostCenterForJob '" & Replace(dtCostCenterJob.Rows(intCnt).Item("DB_TransNo").ToString, "'", "''") & "','" & Replace(dtCostCenterJob.Rows(intCnt).Item("Client").ToString, "'", "''") & "','" & Replace(IIf(IsDBNull(dtCostCenterJob.Rows(intCnt).Item("Cost Center")) = True, "", dtCostCenterJob.Rows(intCnt).Item("Cost Center")).ToString, "'", "''") & "'," & dtCostCenterJob.Rows(intCnt).Item("Db_CoId")

                    SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQuery)
                Next
            End If

            fnSaveCostCenterForJob = True
        Catch ex As Exception
            fnSaveCostCenterForJob = False
        End Try
        conn.Close()
    End Function
    ''' <summary>
    ''' CBool turns a nonzero scalar into True and a zero scalar into False, and a Nothing result
    ''' also converts to False. Any exception, including a DBNull that cannot be converted, returns
    ''' True, so a failed check reads as a duplicate.
    ''' </summary>
    Public Function fnIsDuplicateMasterName() As Boolean
        Dim strQuery As String = ""

        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(clsDataLayer.DataBaseType.User, False)
            conn.Open()
        End If
        Try
            strQuery = "Execute Usp_CheckDuplicateProjectManagementMasterName '" & Replace(strMasterName, "'", "''") & "'"
            fnIsDuplicateMasterName = CBool(SqlHelper.ExecuteScalar(conn, CommandType.Text, strQuery))
        Catch ex As Exception
            fnIsDuplicateMasterName = True
        End Try
        conn.Close()
    End Function
    ''' <summary>
    ''' fnSaveCollectionFollowup sends intRM_UID, the field behind this property, as an unquoted
    ''' numeric argument.
    ''' </summary>
    Public Property RM_UID() As Int32
        Get
            Return intRM_UID
        End Get
        Set(ByVal Value As Int32)
            intRM_UID = Value
        End Set
    End Property

    Public Property RM_FromId() As String
        Get
            Return strRM_FromId
        End Get
        Set(ByVal Value As String)
            strRM_FromId = Value
        End Set
    End Property

    Public Property RM_Subject() As String
        Get
            Return strRM_Subject
        End Get
        Set(ByVal Value As String)
            strRM_Subject = Value
        End Set
    End Property

    Public Property RM_Body() As String
        Get
            Return strRM_Body
        End Get
        Set(ByVal Value As String)
            strRM_Body = Value
        End Set
    End Property

    Public Property RM_DateTime() As DateTime
        Get
            Return dtRM_DateTime
        End Get
        Set(ByVal Value As DateTime)
            dtRM_DateTime = Value
        End Set
    End Property

    ''' <summary>
    ''' MobNo, TalkedTo, TalkedBy, IsAttachment and FollowUpDate all back fields that
    ''' fnSaveCollectionFollowup sends in this order after the email id.
    ''' </summary>
    Public Property MobNo() As String
        Get
            Return strMobNo
        End Get
        Set(ByVal Value As String)
            strMobNo = Value
        End Set
    End Property

    Public Property TalkedTo() As String
        Get
            Return strTalkedTo
        End Get
        Set(ByVal Value As String)
            strTalkedTo = Value
        End Set
    End Property

    Public Property TalkedBy() As String
        Get
            Return strTalkedBy
        End Get
        Set(ByVal Value As String)
            strTalkedBy = Value
        End Set
    End Property

    ''' <summary>
    ''' The save step tests the backing field against True, sending 1 when it matches and 0
    ''' otherwise.
    ''' </summary>
    Public Property IsAttachment() As String
        Get
            Return blnIsAttachment
        End Get
        Set(ByVal Value As String)
            blnIsAttachment = Value
        End Set
    End Property

    Public Property FollowUpDate() As DateTime
        Get
            Return dtFollowUpDate
        End Get
        Set(ByVal Value As DateTime)
            dtFollowUpDate = Value
        End Set
    End Property



    Public Property IsJson() As Boolean
        Get
            Return blnIsJson
        End Get
        Set(ByVal Value As Boolean)
            blnIsJson = Value
        End Set
    End Property


    ''' <summary>
    ''' Looks up a structure by report name through the shared strQry field and returns only its
    ''' first table. Any error returns Nothing.
    ''' </summary>
    Public Function fnRetrieveJSonStruct(ByVal strReportName As String) As DataTable
        Dim dtReportStruct As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            strQry = "Usp_LoadJsonStruct '" & Replace(strReportName, "'", "''") & "' "

            dtReportStruct = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry).Tables(0)
            Return dtReportStruct
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Any error gives Nothing. The Close sits after the Try rather than in a Finally, and it runs
    ''' on every path because the Catch does not return.
    ''' </summary>
    Public Function fnGetLastSyncDate() As DataTable
        Dim strQuery As String = ""
        Dim dtLastSyncDate As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            strQuery = "Execute Usp_GetLastSyncDate "
            dtLastSyncDate = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)
            fnGetLastSyncDate = dtLastSyncDate
        Catch ex As Exception
            fnGetLastSyncDate = Nothing
        End Try
        conn.Close()
    End Function
    ''' <summary>
    ''' Reads stremailid, the same field that fnSaveCollectionFollowup sends as its email argument.
    ''' </summary>
    Public Function fnGetPartyWithSpecificEmailId() As DataTable
        Dim strQuery As String = ""
        Dim dtPartyWithSpecificEmailId As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            strQuery = "Execute Usp_GetPartyWithSpecificEmailId '" & Replace(stremailid, "'", "''") & "'"
            dtPartyWithSpecificEmailId = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)
            fnGetPartyWithSpecificEmailId = dtPartyWithSpecificEmailId
        Catch ex As Exception
            fnGetPartyWithSpecificEmailId = Nothing
        End Try
        conn.Close()
    End Function
    ''' <summary>
    ''' Returns the whole DataSet, so callers choose the table they need by index.
    ''' </summary>
    Public Function fnGetCollectionFollowUp() As DataSet
        Dim strQuery As String = ""
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            strQuery = "Execute Usp_GetCollectionFollowup "
            ds = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
            fnGetCollectionFollowUp = ds
        Catch ex As Exception
            fnGetCollectionFollowUp = Nothing
        End Try
        conn.Close()
    End Function
    ''' <summary>
    ''' The procedure takes positional arguments, so their order here must match its parameter list.
    ''' True means no exception was raised, and the procedure's own outcome is left in StrMsg for
    ''' the caller to inspect.
    ''' </summary>
    Public Function fnSaveCollectionFollowup() As Boolean
        Dim strQuery As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            strQuery = "Execute Usp_SaveCollectionFollowup '" & Replace(strTransactionNo, "'", "''") & "','" & Replace(strPartHead, "'", "''") & "'"
            strQuery = strQuery & ",'" & Replace(strType, "'", "''") & "'"
            ' Dates are sent unquoted as a 12-digit number, yyyyMMddHHmm, e.g. 15 March 2024 09:05
            ' becomes 202403150905. "HH" is the .NET 24-hour field.
            strQuery = strQuery & "," & Format(dtTransDate, "yyyyMMddHHmm") & ""
            strQuery = strQuery & ",'" & Replace(strSubject, "'", "''") & "'"
            strQuery = strQuery & ",'" & Replace(strBodySummary, "'", "''") & "'"
            strQuery = strQuery & "," & Replace(intRM_UID, "'", "''") & ""
            strQuery = strQuery & ",'" & Replace(stremailid, "'", "''") & "'"
            strQuery = strQuery & ",'" & Replace(strMobNo, "'", "''") & "'"
            strQuery = strQuery & ",'" & Replace(strTalkedTo, "'", "''") & "'"
            strQuery = strQuery & ",'" & Replace(strTalkedBy, "'", "''") & "'"
            ' IIf evaluates both branches and appends 1 or 0 unquoted.
            strQuery = strQuery & "," & IIf(blnIsAttachment = True, 1, 0) & ""
            If dtFollowUpDate = "#01/01/1900#" Then
                strQuery = strQuery & ",190001011200"
            Else
                strQuery = strQuery & "," & Format(dtFollowUpDate, "yyyyMMddHHmm") & ""
            End If

            ' The user id is the last positional argument.
            strQuery = strQuery & ",'" & Replace(strUserID, "'", "''") & "'"

            ' The reply is expected in the first row of the first table. If there are no rows,
            ' Rows(0) throws and the method returns False.
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
            StrMsg = ds.Tables(0).Rows(0).Item("ErrMsg").ToString
            ' A null Number becomes an empty string. fnDeleteCollectionFollowup deletes by
            ' strTransNo, so calling it right after a save targets the record just saved, unless
            ' another method such as fnUpdateEInvoice overwrites the field in between.
            strTransNo = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("Number")), "", ds.Tables(0).Rows(0).Item("Number"))
            fnSaveCollectionFollowup = True
        Catch ex As Exception
            fnSaveCollectionFollowup = False
        End Try
        conn.Close()
    End Function
    ''' <summary>
    ''' Deletes by strTransNo and returns True whenever the statement raises no exception, even if
    ''' no row matched.
    ''' </summary>
    Public Function fnDeleteCollectionFollowup() As Boolean
        Dim strQuery As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            strQuery = "Execute Usp_DeleteCollectionFollowup '" & Replace(strTransNo, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQuery)

            fnDeleteCollectionFollowup = True
        Catch ex As Exception
            fnDeleteCollectionFollowup = False
        End Try
        conn.Close()
    End Function
    ''' <summary>
    ''' Returns an empty string on success and a fixed message on any error, so callers test whether
    ''' the result is empty.
    ''' </summary>
    Public Function fnMergeItem() As String
        Dim strQuery As String = ""
        Dim StrMessage As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            strQuery = "Execute Usp_MergeItems '" & Replace(strFromItem, "'", "''") & "','" & Replace(strToItem, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQuery)

        Catch ex As Exception
            StrMessage = "Some Problem has occured during merging items"
        End Try
        conn.Close()
        Return StrMessage
    End Function
    ''' <summary>
    ''' Each row runs usp_UpdateEInvoiceNo inside one transaction, takes the returned transaction
    ''' number and passes it with the QR text and the database name to QrCodeGenerator. All database
    ''' updates commit together, or any exception rolls them all back.
    ''' </summary>
    Public Function fnUpdateEInvoice(ByVal dtEWBillNoData As DataTable, ByVal strUpdateField As String) As Boolean

        Dim trn As SqlTransaction

        Try
            If Not dtEWBillNoData Is Nothing Then
                Dim intTotRows As Int32
                ' A table with zero rows gives -1, so the loop never runs, yet a transaction is
                ' still begun and then committed with nothing in it.
                intTotRows = dtEWBillNoData.Rows.Count - 1

                strSql = ""
                If conn.State = ConnectionState.Closed Then
                    fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                    conn.Open()
                End If


                Dim strDBName As String
                Dim qr As QrCodeGenerator
                Dim intRows As Int32
                ' The database name is read once, before the loop, and passed to every QR
                ' generation call.
                strDBName = conn.Database

                qr = New QrCodeGenerator()

                ' The transaction is begun only after the connection is open. ExecuteScalar
                ' receives trn, so each statement runs inside it.
                trn = conn.BeginTransaction("ImportEinvoice")

                For intRows = 0 To intTotRows

                    With dtEWBillNoData.Rows(intRows)
                        strSql = " Exec usp_UpdateEInvoiceNo '" & Replace(.Item("IRN").ToString, "'", "''") & "', " & _
                                "'" & Replace(.Item("EWBillNo").ToString, "'", "''") & "', "
                        strSql = strSql & "'" & Replace(.Item("DocNo").ToString, "'", "''") & "', "
                        ' DocDate and AckDate are sent as quoted eight-digit yyyyMMdd text,
                        ' without separators.
                        strSql = strSql & "'" & Format((.Item("DocDate")), "yyyyMMdd") & "', "
                        strSql = strSql & "'" & Replace(.Item("EWQRCode").ToString, "'", "''") & "', "
                        strSql = strSql & "'" & Replace(.Item("AckNo").ToString, "'", "''") & "', "
                        strSql = strSql & "'" & Format((.Item("AckDate")), "yyyyMMdd") & "', "

                        ' intCompanyId, another company field distinct from the two used above, is
                        ' appended unquoted.
                        strSql = strSql & intCompanyId & " " & vbCrLf
                        ' The scalar result is converted implicitly to a String. A DBNull fails
                        ' that conversion, which sends control to the Catch and rolls back every
                        ' row.
                        strTransNo = SqlHelper.ExecuteScalar(trn, CommandType.Text, strSql)
                        qr.GenerateQRCode(.Item("EWQRCode").ToString, strTransNo, strDBName)
                    End With
                Next

            End If
            ' The result is set to True before Commit. If Commit throws, the Catch sets it to
            ' False and attempts a Rollback.
            fnUpdateEInvoice = True
            If Not trn Is Nothing Then trn.Commit()
        Catch ex As Exception
            fnUpdateEInvoice = False
            ' The error message is shown in a dialog before the rollback.
            MsgBox(ex.Message)
            If Not trn Is Nothing Then trn.Rollback()
        Finally
            conn.Close()
        End Try
        ' Runs after the Finally has already closed the connection.
        If Not trn Is Nothing Then trn.Dispose()
    End Function

    ''' <summary>
    ''' Returns True when any DaybookHDr row has DBH_cHEQUENo equal to strBillNo. Unlike
    ''' fnIsDuplicateMasterName, an error here returns False, so a failed check reads as not found.
    ''' </summary>
    Public Function fnCheckForDocNo() As Boolean
        Dim strQuery As String = ""
        strQuery = "Select 1 from DaybookHDr where DBH_cHEQUENo=@BillNo"

        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(clsDataLayer.DataBaseType.User, False)
            conn.Open()
        End If
        Try

            ' strBillNo is passed as a parameter, so its quotes need no doubling. cmd and conndr
            ' are shared fields, and every return path disposes the command and closes the
            ' connection.
            cmd = New SqlCommand(strQuery, conn)
            cmd.Parameters.Add(New SqlParameter("@BillNo", strBillNo))
            conndr = cmd.ExecuteReader
            If conndr.Read Then
                conndr.Close()
                cmd.Dispose()
                conn.Close()
                Return True

            Else
                conndr.Close()
                cmd.Dispose()
                conn.Close()
                Return False
            End If

        Catch ex As Exception
            cmd.Dispose()
            conn.Close()
            Return False
        End Try
    End Function

End Class
