Imports System.Data.SqlClient
Imports libDAAB

Partial Public Class clsDataLayer

#Region "clsBlService_ExciseDtl: service/excise client logins and return tracking"
    ''' <summary>
    ''' Account to website-user mappings of the logged company (LoggedCompanyId).
    ''' </summary>
    Public Function fnGetServiceExcise_AccUserMapping() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetServiceExcise_AccUserMapping @CompanyId", _
            New SqlParameter("@CompanyId", intLoggedCompanyID))
    End Function

    ''' <summary>
    ''' Combo lists (accounts, users) for the mapping form, for the logged company.
    ''' </summary>
    Public Function fnGetCombo_ServiceExcise_AccUserMapping() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetCombo_ServiceExcise_AccUserMapping @CompanyId", _
            New SqlParameter("@CompanyId", intLoggedCompanyID))
    End Function

    ''' <summary>
    ''' Replaces the company's mappings with the rows of ExciseService (columns Ac_Name,
    ''' TrackingUserId, ServiceExcise) in one transaction. False, rolled back, on any error.
    ''' </summary>
    Public Function fnSaveExciseService_Mapping() As Boolean
        Dim tran As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("ExciseServiceMapping")
            strSql = "Execute Usp_DeleteExciseService_Mapping @CompanyId, @UserId"
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql, _
                New SqlParameter("@CompanyId", intLoggedCompanyID), New SqlParameter("@UserId", If(strUserID, "")))
            strSql = "Execute Usp_SaveExciseService_Mapping @CompanyId, @AcName, @TrackingUserId, @ServiceExcise, @UserId"
            For Each dr As DataRow In dtExciseService.Rows
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql, _
                    New SqlParameter("@CompanyId", intLoggedCompanyID), _
                    New SqlParameter("@AcName", dr("Ac_Name")), _
                    New SqlParameter("@TrackingUserId", dr("TrackingUserId")), _
                    New SqlParameter("@ServiceExcise", dr("ServiceExcise")), _
                    New SqlParameter("@UserId", If(strUserID, "")))
            Next
            tran.Commit()
            Return True
        Catch ex As Exception
            StrMsg = ex.Message
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveExciseService_Mapping")
            If tran IsNot Nothing Then tran.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Tracking rows for the company, user, website user, multi-user flag and S/E kind.
    ''' </summary>
    Public Function fnGetDataSource_TrackingServiceExcise() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetDataSource_TrackingServiceExcise @CompanyId, @UserId, @MultiUser, @TrackingUserId, @ServiceExcise", _
            New SqlParameter("@CompanyId", intLoggedCompanyID), _
            New SqlParameter("@UserId", If(strUserID, "")), _
            New SqlParameter("@MultiUser", blnMultiUser), _
            New SqlParameter("@TrackingUserId", If(strTrackingUserId, "")), _
            New SqlParameter("@ServiceExcise", CStr(strServiceExcise)))
    End Function

    ''' <summary>
    ''' Website login of one account (Ac_Name) of the logged company.
    ''' </summary>
    Public Function fnGetWebLogin_ServiceExcise() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetLogin_ServiceExcise @CompanyId, @AcName", _
            New SqlParameter("@CompanyId", intLoggedCompanyID), New SqlParameter("@AcName", If(strACName, "")))
    End Function

    ''' <summary>
    ''' True when the website user is already mapped (the procedure returns a row); an error also
    ''' gives True, so a failed check blocks the mapping.
    ''' </summary>
    Public Function fn_DuplicateServExc_ClientuserMapping() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute Usp_DuplicateServExc_ClientUserMapping @CompanyId, @TrackingUserId, @AcName, @ServiceExcise", _
                New SqlParameter("@CompanyId", intLoggedCompanyID), _
                New SqlParameter("@TrackingUserId", If(strTrackingUserId, "")), _
                New SqlParameter("@AcName", If(strACName, "")), _
                New SqlParameter("@ServiceExcise", CStr(strServiceExcise)))
            Return ds.Tables(0).Rows.Count > 0
        Catch ex As Exception
            Return True
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Records the user's website login for the account on pLoginWebsiteDate, with Remark.
    ''' </summary>
    Public Function fn_SaveLoginToWebsiteDtls() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "Execute Usp_SaveLoginToWebsiteDtls @UserId, @AcName, @ServiceExcise, @CompanyId, @Remark, @LoginDate", _
                New SqlParameter("@UserId", If(strUserID, "")), _
                New SqlParameter("@AcName", If(strACName, "")), _
                New SqlParameter("@ServiceExcise", CStr(strServiceExcise)), _
                New SqlParameter("@CompanyId", intLoggedCompanyID), _
                New SqlParameter("@Remark", If(strremark, "")), _
                New SqlParameter("@LoginDate", dtpLoginWebsiteDate))
            Return True
        Catch ex As Exception
            StrMsg = ex.Message
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Website-login report for StartDate..EndDate of the logged company, narrowed by Criteria1.
    ''' </summary>
    Public Function fnGetReportSource_WebTracking() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetReportSource_WebTracking @CompanyId, @StartDate, @EndDate, @Criteria", _
            New SqlParameter("@CompanyId", intLoggedCompanyID), _
            New SqlParameter("@StartDate", dtStartDate), _
            New SqlParameter("@EndDate", dtEndDate), _
            New SqlParameter("@Criteria", If(strCriteria1, "")))
    End Function

    ''' <summary>
    ''' Combo lists for the return-tracking form, for the logged company.
    ''' </summary>
    Public Function fnGetCombo_dataSourceTrackingReturns() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetCombo_DataSourceTrackingReturns @CompanyId", _
            New SqlParameter("@CompanyId", intLoggedCompanyID))
    End Function

    ''' <summary>
    ''' Tracked returns of the logged company: one return (Trackingid) for editing, or the
    ''' StartDate..EndDate range narrowed by Criteria1 for the report. All are sent; a date the
    ''' caller never set (the edit path sets none) goes as NULL.
    ''' </summary>
    Public Function fnGetReportSourceTrackingReturns() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetReportSourceTrackingReturns @CompanyId, @TrackingId, @StartDate, @EndDate, @Criteria", _
            New SqlParameter("@CompanyId", intLoggedCompanyID), _
            New SqlParameter("@TrackingId", intTrackingid), _
            New SqlParameter("@StartDate", If(dtStartDate = Date.MinValue, CObj(DBNull.Value), dtStartDate)), _
            New SqlParameter("@EndDate", If(dtEndDate = Date.MinValue, CObj(DBNull.Value), dtEndDate)), _
            New SqlParameter("@Criteria", If(strCriteria1, "")))
    End Function

    ''' <summary>
    ''' Adds a tracked return. Returns the procedure's first table, an empty table when it
    ''' returns none, and Nothing on error.
    ''' </summary>
    Public Function fnSave_TrackingReturns() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute Usp_Save_TrackingReturns @UserId, @CompanyId, @TransNo, @TrackingDate, @Party, @Type, @ReturnType, @ExReturnType, @OriginalRevise, @FromDate, @ToDate, @AmtPaid, @FileName, @Remarks",
                fnTrackingReturnParameters())
            Return If(ds.Tables.Count > 0, ds.Tables(0), New DataTable("TrackingReturns"))
        Catch ex As Exception
            StrMsg = ex.Message
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The fields of a tracked return, after the leading parameters given, for its save and edit.
    ''' </summary>
    Private Function fnTrackingReturnParameters(ByVal ParamArray leading As SqlParameter()) As SqlParameter()
        Dim params As New List(Of SqlParameter)(leading)
        params.AddRange(New SqlParameter() { _
                New SqlParameter("@UserId", If(strUserID, "")), _
                New SqlParameter("@CompanyId", intLoggedCompanyID), _
                New SqlParameter("@TransNo", If(strTrackingTransNo, "")), _
                New SqlParameter("@TrackingDate", dtpTrackingDate), _
                New SqlParameter("@Party", If(strTrackingParty, "")), _
                New SqlParameter("@Type", If(strTrackingType, "")), _
                New SqlParameter("@ReturnType", If(strTrackingReturnType, "")), _
                New SqlParameter("@ExReturnType", If(strExReturnType, "")), _
                New SqlParameter("@OriginalRevise", If(strOriginalRevise, "")), _
                New SqlParameter("@FromDate", dtpTrackingFrmDate), _
                New SqlParameter("@ToDate", dtpTrackingTODate), _
                New SqlParameter("@AmtPaid", dblTracking_AmtPaid), _
                New SqlParameter("@FileName", If(strTracking_FileName, "")), _
                New SqlParameter("@Remarks", If(strTracking_Remarks, ""))})
        Return params.ToArray()
    End Function

    ''' <summary>
    ''' Updates the tracked return Trackingid with the same fields as fnSave_TrackingReturns, and
    ''' returns the same way.
    ''' </summary>
    Public Function fnEdit_TrackingReturns() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute Usp_Edit_TrackingReturns @TrackingId, @UserId, @CompanyId, @TransNo, @TrackingDate, @Party, @Type, @ReturnType, @ExReturnType, @OriginalRevise, @FromDate, @ToDate, @AmtPaid, @FileName, @Remarks",
                fnTrackingReturnParameters(New SqlParameter("@TrackingId", intTrackingid)))
            Return If(ds.Tables.Count > 0, ds.Tables(0), New DataTable("TrackingReturns"))
        Catch ex As Exception
            StrMsg = ex.Message
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the tracked return Trackingid.
    ''' </summary>
    Public Function fnDelete_TrackingReturns() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "Execute Usp_Delete_TrackingReturns @TrackingId", _
                New SqlParameter("@TrackingId", intTrackingid))
            Return True
        Catch ex As Exception
            StrMsg = ex.Message
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Earlier return periods of TrackingParty in the logged company.
    ''' </summary>
    Public Function fnGetPrevious_ServExcRange() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetPrevious_ServExcRange @CompanyId, @Party", _
            New SqlParameter("@CompanyId", intLoggedCompanyID), New SqlParameter("@Party", If(strTrackingParty, "")))
    End Function

    ''' <summary>
    ''' Combo lists for the return-tracking report, for the company and TrackingReturnType.
    ''' </summary>
    Public Function fnGetCombo_TrackingReturnRpt() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetCombo_TrackingReturnRpt @CompanyId, @ReturnType", _
            New SqlParameter("@CompanyId", intLoggedCompanyID), New SqlParameter("@ReturnType", If(strTrackingReturnType, "")))
    End Function

    ''' <summary>
    ''' Return-tracking report for party, user, type, return type and report type over
    ''' TrackingFrmDate..TrackingTODate.
    ''' </summary>
    Public Function fnGetReportSource_TrackingReturnRpt() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetReportSource_TrackingReturnRpt @CompanyId, @ReturnType, @Party, @UserId, @Type, @FromDate, @ToDate, @RptType", _
            New SqlParameter("@CompanyId", intLoggedCompanyID), _
            New SqlParameter("@ReturnType", If(strTrackingReturnType, "")), _
            New SqlParameter("@Party", If(strTrackingParty, "")), _
            New SqlParameter("@UserId", If(strUserID, "")), _
            New SqlParameter("@Type", If(strTrackingType, "")), _
            New SqlParameter("@FromDate", dtpTrackingFrmDate), _
            New SqlParameter("@ToDate", dtpTrackingTODate), _
            New SqlParameter("@RptType", If(strTrackingRptType, "")))
    End Function
#End Region

#Region "ClsBLService_ExciseVisitActivity: client visits and visit schedule"
    ''' <summary>
    ''' All visit activity rows of the logged company (LoggedCompanyId).
    ''' </summary>
    Public Function fnGetServiceExcise_AllData() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetServiceExcise_AllData @CompanyId", _
            New SqlParameter("@CompanyId", intLoggedCompanyID))
    End Function

    ''' <summary>
    ''' Combo lists (accounts, users) for the visit activity form.
    ''' </summary>
    Public Function fnGetCombo_ServiceExcise_VisitActivity() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetCombo_ServiceExcise_VisitActivity @CompanyId", _
            New SqlParameter("@CompanyId", intLoggedCompanyID))
    End Function

    ''' <summary>
    ''' Saves the visit VisitId for LoggedInCompanyId. Returns what the
    ''' procedure gives back, and Nothing on error.
    ''' </summary>
    Public Function fnSaveServiceExcise_VisitActivity() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute Usp_SaveServiceExcise_VisitActivity @VisitId, @VisitDate, @VisitUserId, @AcName, @CompanyId, @IsVisited, @InTime, @OutTime, @Remark, @DocFileName, @UserId, @IsTransChanged, @TransNo", _
                New SqlParameter("@VisitId", intVisitId), _
                New SqlParameter("@VisitDate", dtVisitDate), _
                New SqlParameter("@VisitUserId", If(strVisitUserId, "")), _
                New SqlParameter("@AcName", If(strACName, "")), _
                New SqlParameter("@CompanyId", intLoggedInCompanyId), _
                New SqlParameter("@IsVisited", blnIsVisited), _
                New SqlParameter("@InTime", strVisitInTime), _
                New SqlParameter("@OutTime", strVisitOutTime), _
                New SqlParameter("@Remark", If(strVisitRemark, "")), _
                New SqlParameter("@DocFileName", If(strDocFileName, "")), _
                New SqlParameter("@UserId", If(strUserID, "")), _
                New SqlParameter("@IsTransChanged", blnIsTransChanged), _
                New SqlParameter("@TransNo", If(strTransNo, "")))
        Catch ex As Exception
            StrMsg = ex.Message
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the visit VisitId of LoggedInCompanyId. True when the procedure gives back no
    ''' message; a message, or the error text, is left in ErrorMessage.
    ''' </summary>
    Public Function fnDeleteServiceExcise_DeleteUserActivity() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strErrMsg = Convert.ToString(SqlHelper.ExecuteScalar(conn, CommandType.Text, "Execute Usp_DeleteServiceExcise_UserActivity @VisitId, @CompanyId", _
                New SqlParameter("@VisitId", intVisitId), New SqlParameter("@CompanyId", intLoggedInCompanyId)))
            Return Trim(strErrMsg) = ""
        Catch ex As Exception
            strErrMsg = ex.Message
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Visit report for StartDate..EndDate, visiting user, account and Type of LoggedInCompanyId.
    ''' </summary>
    Public Function fnServiceExcise_GetDataForActivityReport() As DataTable
        Return fnGetProcedureTable("Execute Usp_ServiceExcise_GetDataForActivityReport @CompanyId, @StartDate, @EndDate, @VisitUserId, @AcName, @Type", _
            New SqlParameter("@CompanyId", intLoggedInCompanyId), _
            New SqlParameter("@StartDate", dtStartDate), _
            New SqlParameter("@EndDate", dtEndDate), _
            New SqlParameter("@VisitUserId", If(strVisitUserId, "")), _
            New SqlParameter("@AcName", If(strACName, "")), _
            New SqlParameter("@Type", If(strType, "")))
    End Function

    ''' <summary>
    ''' The visit activity combo lists with a blank first entry.
    ''' </summary>
    Public Function fnGetCombo_ServiceExcise_VisitActivityWithBlank() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetCombo_ServiceExcise_VisitActivityWithBlank @CompanyId", _
            New SqlParameter("@CompanyId", intLoggedCompanyID))
    End Function

    ''' <summary>
    ''' Client visit schedule of the logged company.
    ''' </summary>
    Public Function fnGetDataSource_ClientVisitSch() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetDataSource_ClientVisitSch @CompanyId", _
            New SqlParameter("@CompanyId", intLoggedCompanyID))
    End Function

    ''' <summary>
    ''' Saves one imported schedule row: Sch_VisitId, visit day (StartDate), visiting user,
    ''' account, Remarks and the saving user, for the logged company.
    ''' </summary>
    Public Function fnSaveImport_ClientVisitSchedule() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "Execute Usp_SaveImport_ClientVisitSchedule @SchVisitId, @VisitDate, @VisitUserId, @AcName, @Remarks, @UserId, @CompanyId", _
                New SqlParameter("@SchVisitId", intSch_VisitId), _
                New SqlParameter("@VisitDate", dtStartDate), _
                New SqlParameter("@VisitUserId", If(strVisitUserId, "")), _
                New SqlParameter("@AcName", If(strACName, "")), _
                New SqlParameter("@Remarks", If(strRemarks, "")), _
                New SqlParameter("@UserId", If(strUserID, "")), _
                New SqlParameter("@CompanyId", intLoggedCompanyID))
            Return True
        Catch ex As Exception
            StrMsg = ex.Message
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the schedule row Sch_VisitId.
    ''' </summary>
    Public Function fnDelete_ClientVisitSchedule() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "Execute Usp_Delete_ClientVisitSchedule @SchVisitId", _
                New SqlParameter("@SchVisitId", intSch_VisitId))
            Return True
        Catch ex As Exception
            StrMsg = ex.Message
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Scheduled visits between StartDate and EndDate of the logged company, for the SMS reminders.
    ''' </summary>
    Public Function fnGetDataSource_ClientVisitSchSMS() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetDataSource_ClientVisitSchSMS @CompanyId, @StartDate, @EndDate", _
            New SqlParameter("@CompanyId", intLoggedCompanyID), _
            New SqlParameter("@StartDate", dtStartDate), _
            New SqlParameter("@EndDate", dtEndDate))
    End Function
#End Region

#Region "clsBLSerial and clsBLUpdate: serials and licence in the Master database"
    ''' <summary>
    ''' Stores Serial with its Key and Dsc in the Master database. There is no Catch, so a failure
    ''' reaches the caller.
    ''' </summary>
    Public Sub fnSaveSerial()
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "Execute sbMaster.usp_SaveSerial @Serial, @Key, @Dsc", _
                New SqlParameter("@Serial", If(strSerial, "")), _
                New SqlParameter("@Key", If(strKey, "")), _
                New SqlParameter("@Dsc", If(strdsc, "")))
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Every stored serial (columns Serial, Key, Dsc). Nothing, never an empty table, when the
    ''' read fails, so a failed read cannot pass as "no serials" in fnValidatekeys.
    ''' </summary>
    Public Function FnGetAllSerial() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute sbMaster.usp_GetAllSerial").Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The stored row of one serial; Nothing on failure.
    ''' </summary>
    Public Function FnGetSerial(ByVal serial As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute sbMaster.usp_GetSerial @Serial", _
                New SqlParameter("@Serial", If(serial, ""))).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores the licensee's name, address, phone, e-mail and website with Serial and Key in the
    ''' Master database. A failure reaches the caller.
    ''' </summary>
    Public Sub FnInsertInLicence()
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "Execute sbMaster.usp_InsertInLicence @Name, @Address, @Phone, @Email, @Website, @Serial, @Key", _
                New SqlParameter("@Name", If(Li_Name, "")), _
                New SqlParameter("@Address", If(Li_Address, "")), _
                New SqlParameter("@Phone", If(Li_Phone, "")), _
                New SqlParameter("@Email", If(Li_Email, "")), _
                New SqlParameter("@Website", If(Li_website, "")), _
                New SqlParameter("@Serial", If(strSerial, "")), _
                New SqlParameter("@Key", If(strKey, "")))
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the company database's exe (blnIsExe) or data version, which fnGetVersion reads.
    ''' </summary>
    Public Function fnSetVersion(ByVal blnIsExe As Boolean, ByVal value As String) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "exec Usp_updateVersion @IsExe, @Value", _
                New SqlParameter("@IsExe", If(blnIsExe, 1, 0)), New SqlParameter("@Value", If(value, "")))
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function
#End Region

#Region "clsBLInstall: SQL Server set-up, as sa on master"
    ''' <summary>
    ''' Restores the backup BackupPath\DBName.bak (logical files DBName and DBName_log) as the new
    ''' database DBName, into the instance's default data and log folders. Failures reach the caller.
    ''' </summary>
    Public Sub prcRestoreBackupOnNewDB()
        Dim masterConn As SqlConnection = fnGetmasterDBConnection()
        Try
            Dim config As New Configuration.AppSettingsReader
            Dim strDisk As String = CStr(config.GetValue("BackupPath", GetType(String))).TrimEnd("\"c, "/"c) & "\" & strdbname & ".bak"
            masterConn.Open()
            strSql = "DECLARE @Mdf nvarchar(4000) = CONVERT(nvarchar(4000), SERVERPROPERTY('InstanceDefaultDataPath')) + @DbName + N'.mdf'," & vbCrLf & _
                     " @Ldf nvarchar(4000) = CONVERT(nvarchar(4000), SERVERPROPERTY('InstanceDefaultLogPath')) + @DbName + N'_log.ldf'," & vbCrLf & _
                     " @LogName nvarchar(4000) = @DbName + N'_log'" & vbCrLf & _
                     "RESTORE DATABASE @DbName FROM DISK = @Disk WITH MOVE @DbName TO @Mdf, MOVE @LogName TO @Ldf, REPLACE"
            SqlHelper.ExecuteNonQuery(masterConn, CommandType.Text, strSql, _
                New SqlParameter("@DbName", If(strdbname, "")), New SqlParameter("@Disk", strDisk))
        Finally
            masterConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Attaches DataPath\DBName.mdf and logPath\DBName_log.ldf as database DBName. The names
    ''' go as parameters and are quoted on the server. Failures reach the caller.
    ''' </summary>
    Public Sub prcAttchDatabase()
        Dim masterConn As SqlConnection = fnGetmasterDBConnection()
        Try
            masterConn.Open()
            strSql = "DECLARE @Sql nvarchar(max) = N'CREATE DATABASE ' + QUOTENAME(@DbName) + N' ON (FILENAME = N''' + REPLACE(@Mdf, N'''', N'''''') + N'''), (FILENAME = N''' + REPLACE(@Ldf, N'''', N'''''') + N''') FOR ATTACH'" & vbCrLf & _
                     "EXEC (@Sql)"
            SqlHelper.ExecuteNonQuery(masterConn, CommandType.Text, strSql, _
                New SqlParameter("@DbName", If(strdbname, "")), _
                New SqlParameter("@Mdf", If(strDataPath, "").TrimEnd("\"c) & "\" & strdbname & ".mdf"), _
                New SqlParameter("@Ldf", If(strLogPath, "").TrimEnd("\"c) & "\" & strdbname & "_log.ldf"))
        Finally
            masterConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The master database's primary data file (column Filename), whose folder is the instance's
    ''' data folder. Nothing on failure.
    ''' </summary>
    Public Function PrcGetDataPathForInstall() As DataTable
        Dim masterConn As SqlConnection = fnGetmasterDBConnection()
        Try
            masterConn.Open()
            strSql = "SELECT physical_name AS Filename FROM sys.master_files WHERE database_id = DB_ID(N'master') AND file_id = 1"
            Return SqlHelper.ExecuteDataset(masterConn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            masterConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Makes strPath the instance's default data and log folder. Failures reach the caller.
    ''' </summary>
    Public Sub PrcSetDefaultData_AND_LOG_PATH(ByVal strPath As String)
        Dim masterConn As SqlConnection = fnGetmasterDBConnection()
        Try
            masterConn.Open()
            strSql = "EXEC master.dbo.xp_instance_regwrite N'HKEY_LOCAL_MACHINE', N'Software\Microsoft\MSSQLServer\MSSQLServer', N'DefaultData', REG_SZ, @Path" & vbCrLf & _
                     "EXEC master.dbo.xp_instance_regwrite N'HKEY_LOCAL_MACHINE', N'Software\Microsoft\MSSQLServer\MSSQLServer', N'DefaultLog', REG_SZ, @Path"
            SqlHelper.ExecuteNonQuery(masterConn, CommandType.Text, strSql, New SqlParameter("@Path", If(strPath, "")))
        Finally
            masterConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Stores the configured server (the Server setting) in the database DBName (SelsaraMaster).
    ''' Failures reach the caller.
    ''' </summary>
    Public Sub prcUpdateServerName()
        Try
            fnAttachConnection(strdbname)
            conn.Open()
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "Execute Usp_UpdateServerName @ServerName", _
                New SqlParameter("@ServerName", If(server, "")))
        Finally
            conn.Close()
        End Try
    End Sub
#End Region

#Region "clsBLDeletedEntries: log of deleted entries"
    ''' <summary>
    ''' Deleted entries whose date lies in TStartDate..TEndDate and deletion in StartDate..EndDate,
    ''' narrowed by Criteria.
    ''' </summary>
    Public Function fnGetAllDeletedEntries() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetAllDeletedEntries @StartDate, @EndDate, @TStartDate, @TEndDate, @Criteria", _
            New SqlParameter("@StartDate", dtStartDate), _
            New SqlParameter("@EndDate", dtEndDate), _
            New SqlParameter("@TStartDate", dtTStartDate), _
            New SqlParameter("@TEndDate", dtTEndDate), _
            New SqlParameter("@Criteria", If(strCriteria, "")))
    End Function

    ''' <summary>
    ''' Entry-list report of the logged company and period, by ReportType, the two date ranges
    ''' and Criteria.
    ''' </summary>
    Public Function fnGetReportSourceForEntryList() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForEntryList @CompanyId, @PeriodId, @ReportType, @TStartDate, @TEndDate, @StartDate, @EndDate, @Criteria", _
            New SqlParameter("@CompanyId", intLoggedCompanyID), _
            New SqlParameter("@PeriodId", intLoggedPeriodID), _
            New SqlParameter("@ReportType", If(strReportType, "")), _
            New SqlParameter("@TStartDate", dtTStartDate), _
            New SqlParameter("@TEndDate", dtTEndDate), _
            New SqlParameter("@StartDate", dtStartDate), _
            New SqlParameter("@EndDate", dtEndDate), _
            New SqlParameter("@Criteria", If(strCriteria, "")))
    End Function

    ''' <summary>
    ''' The user names for the deleted-entries filter.
    ''' </summary>
    Public Function fnGetUserNameList() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetUserNameList")
    End Function
#End Region

#Region "clsBLReportSet: report sets (named lists of saved report headers)"
    ''' <summary>
    ''' Detail rows of the saved report Name under MenuTag.
    ''' </summary>
    Public Function fnGetReportSetDtl() As DataTable
        Return fnGetProcedureTable("Exec Usp_getReportSet_Dtl @Name, @MenuTag", _
            New SqlParameter("@Name", If(strName, "")), New SqlParameter("@MenuTag", If(strMenuTag, "")))
    End Function

    ''' <summary>
    ''' Deletes the saved report header Id. A failure reaches the caller.
    ''' </summary>
    Public Sub fnDeleteReportSetHdr()
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "Execute Usp_DeleteReportSet_Hdr @Id", New SqlParameter("@Id", intId))
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' True when no report set uses the header Id (the procedure returns no row). An error gives
    ''' False.
    ''' </summary>
    Public Function fnCanDeleteReportSetHdr() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute Usp_CanDeleteReportSet_Hdr @Id", _
                New SqlParameter("@Id", intId)).Tables(0).Rows.Count = 0
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the report set Id with its mapping.
    ''' </summary>
    Public Function fnDeleteReportSet() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "Execute Usp_DeleteReportSet @Id", New SqlParameter("@Id", intId))
            Return True
        Catch ex As Exception
            StrMsg = ex.Message
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' True when a saved report Name already stands under MenuTag. An error also gives True.
    ''' </summary>
    Public Function fnReportHdrExists() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute Usp_CheckDuplicateReportSet_Hdr @Name, @MenuTag", _
                New SqlParameter("@Name", If(strName, "")), New SqlParameter("@MenuTag", If(strMenuTag, ""))).Tables(0).Rows.Count > 0
        Catch ex As Exception
            Return True
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Every report set.
    ''' </summary>
    Public Function fnGetReportSet() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetReportSet")
    End Function

    ''' <summary>
    ''' The report headers mapped into the report set Id.
    ''' </summary>
    Public Function fnGetReportSetDetails() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetReportSetDetails @Id", New SqlParameter("@Id", intId))
    End Function

    ''' <summary>
    ''' Saves the report set Name (Id 0 adds one and keeps its new id in Id) and maps each Mapping
    ''' row's header (column Id) into it, after clearing the old mapping when blnDeleteDtl. One
    ''' transaction; False, rolled back, on any error.
    ''' </summary>
    Public Function fnSaveReportSet(ByVal blnDeleteDtl As Boolean) As Boolean
        Dim tran As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("ReportSet")
            If intId = 0 Then
                strSql = "Execute Usp_InsertReportSet @Name, @UserId"
                intId = CInt(SqlHelper.ExecuteScalar(tran, CommandType.Text, strSql, _
                    New SqlParameter("@Name", If(strName, "")), New SqlParameter("@UserId", If(strUserID, ""))))
            Else
                strSql = "Execute Usp_UpdateReportSet @Id, @Name, @UserId"
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql, New SqlParameter("@Id", intId), _
                    New SqlParameter("@Name", If(strName, "")), New SqlParameter("@UserId", If(strUserID, "")))
            End If
            If blnDeleteDtl Then
                strSql = "Execute Usp_DeleteReportSet_Mapping @Id"
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql, New SqlParameter("@Id", intId))
            End If
            If dtMapping IsNot Nothing Then
                strSql = "Execute Usp_InsertReportSet_Mapping @Id, @HdrId"
                For Each dr As DataRow In dtMapping.Rows
                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql, New SqlParameter("@Id", intId), New SqlParameter("@HdrId", dr("Id")))
                Next
            End If
            tran.Commit()
            Return True
        Catch ex As Exception
            StrMsg = ex.Message
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveReportSet")
            If tran IsNot Nothing Then tran.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The reports of the report set Id for the given start and end dates (as text).
    ''' </summary>
    Public Function fnGetReportsetForReportSet(ByVal strStartdate As String, ByVal strEndDate As String) As DataSet
        Return fnGetProcedureSet("Execute Usp_GetReportsetForReportSet @Id, @StartDate, @EndDate", _
            New SqlParameter("@Id", intId), New SqlParameter("@StartDate", If(strStartdate, "")), New SqlParameter("@EndDate", If(strEndDate, "")))
    End Function

    ''' <summary>
    ''' True when another report set than Id already has the name. An error also gives True.
    ''' </summary>
    Public Function fnValidateReportSet(ByVal strName As String) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute Usp_ValidateReportSet @Id, @Name", _
                New SqlParameter("@Id", intId), New SqlParameter("@Name", If(strName, ""))).Tables(0).Rows.Count > 0
        Catch ex As Exception
            Return True
        Finally
            conn.Close()
        End Try
    End Function
#End Region

#Region "clsBLAccountMaster, clsBLPeriod: bank templates, capital accounts, default user"
    ''' <summary>
    ''' Names of the bank (cheque) print templates.
    ''' </summary>
    Public Function fnGetBankTemplateNames() As DataSet
        Return fnGetProcedureSet("Execute USP_GetBankTemplateNames")
    End Function

    ''' <summary>
    ''' Accounts of CompanyId with their capital-account flag.
    ''' </summary>
    Public Function fnGetCapitalAc() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetCapitalAc @CompanyId", New SqlParameter("@CompanyId", intCompanyId))
    End Function

    ''' <summary>
    ''' Sets the capital-account flag (CapitalAc) of account Id in CompanyId.
    ''' </summary>
    Public Function fnSaveCapitalAc() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "Execute Usp_SaveCapitalAc @Id, @CapitalAc, @CompanyId", _
                New SqlParameter("@Id", intId), New SqlParameter("@CapitalAc", blnCapitalAc), New SqlParameter("@CompanyId", intCompanyId))
            Return True
        Catch ex As Exception
            StrMsg = ex.Message
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The default user, from the Master database.
    ''' </summary>
    Public Function fngetDefaultUser() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute Usp_GetDefaultUser")
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
#End Region

#Region "clsblSmsEmail, clsBLAutoMail, clsBlAddressLabelBook: SMS and e-mail lists"
    ''' <summary>
    ''' The e-mail signature texts of UserId.
    ''' </summary>
    Public Function fnGetSignatureDetails() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetSignatureText @UserId", New SqlParameter("@UserId", If(strUserID, "")))
    End Function

    ''' <summary>
    ''' The users with their e-mail and mobile details, for the user list report.
    ''' </summary>
    Public Function fnGetReportSourceForuserMaster() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetReportSourceForUserMaster")
    End Function

    ''' <summary>
    ''' The e-mail addresses of the account Ac_Name.
    ''' </summary>
    Public Function fnGetEmailId() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetEmailId @AcName", New SqlParameter("@AcName", If(strACName, "")))
    End Function

    ''' <summary>
    ''' Contacts for e-mail/SMS of the logged company and period, by OnlyEmail and Criteria, as
    ''' fnGetReportSourceForAddLable selects them.
    ''' </summary>
    Public Function fnGetReportForEmailSmSICS() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetReportForEmailSmSICS @CompanyId, @PeriodId, @OnlyEmail, @Criteria", _
            New SqlParameter("@CompanyId", intLoggedCompanyID), _
            New SqlParameter("@PeriodId", intLoggedPeriodID), _
            New SqlParameter("@OnlyEmail", intOnlyEmail), _
            New SqlParameter("@Criteria", If(strCriteria, "")))
    End Function
#End Region

#Region "clsBLTicker: ticker scripts"
    ''' <summary>
    ''' The scripts shown in the ticker.
    ''' </summary>
    Public Function fnGetTickerScript() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetTickerScript")
    End Function

    ''' <summary>
    ''' Replaces the ticker scripts with the rows of dt (columns Name, ScriptId) in one
    ''' transaction. A failure is rolled back and reaches the caller.
    ''' </summary>
    Public Sub prcSaveTickerScript(ByVal dt As DataTable)
        Dim tran As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("TickerScript")
            strSql = "Execute Usp_DeleteTickerScript"
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
            strSql = "Execute Usp_SaveTickerScript @Name, @ScriptId"
            For Each dr As DataRow In dt.Rows
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql, New SqlParameter("@Name", dr("Name")), New SqlParameter("@ScriptId", dr("ScriptId")))
            Next
            tran.Commit()
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.prcSaveTickerScript")
            If tran IsNot Nothing Then tran.Rollback()
            Throw
        Finally
            conn.Close()
        End Try
    End Sub
#End Region

End Class
