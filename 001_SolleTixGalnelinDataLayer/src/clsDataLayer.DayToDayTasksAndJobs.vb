' Reads and writes day-to-day task entries, job masters with their stage details and mappings, and
' report sources, by building EXEC text for stored procedures and running it through
' libDAAB.SqlHelper. Each method reads inputs from fields of this partial class, which callers set
' first, often through the properties here. It opens the shared conn if it is closed, runs one
' procedure or a batch inside a transaction, and closes conn in Finally. Text values have each
' single quote doubled inside quotes, and dates go as unquoted yyyyMMdd numbers. Reads return
' Nothing on failure and writes return False, while the delete and duplicate checks return True.
#Region "Imports"

Imports System.Data.SqlClient
Imports SolleTix.Galnelin.CommonFunction
Imports SolleTix.Galnelin.Encryption
Imports SolleTix.Galnelin.Messages
Imports ZXing
Imports System.Drawing
Imports System.Drawing.Imaging

#End Region

Partial Public Class clsDataLayer

#Region "Pre - Defined Variables"

#Region "Database Variables"
#End Region

#Region "Common Variables"

#End Region

#Region "Job Maser Variables"

#End Region

#Region "Project Management"

#End Region

#Region "JobSheet Report Variables"
#End Region

#End Region

#Region "Property Procedures"
#Region "Common Property Procedures"
    ''' <summary>
    ''' The backing field strJobCode is read by fnSaveDayToDayTask and fnGetJobSrNosForDayToDayTask,
    ''' so set it before either call.
    ''' </summary>
    Public Property JobCode() As String
        Get
            JobCode = strJobCode
        End Get
        Set(ByVal Value As String)
            strJobCode = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds the item serial number sent by fnSaveDayToDayTask and checked by
    ''' fnValidateDeleteJobItem together with strJobNo.
    ''' </summary>
    Public Property JobSrNo() As String
        Get
            JobSrNo = strJobSrNo
        End Get
        Set(ByVal Value As String)
            strJobSrNo = Value
        End Set
    End Property
    ''' <summary>
    ''' Sent by fnSaveDayToDayTask through fnSqlNumber as an unquoted number.
    ''' </summary>
    Public Property JobHours() As Double
        Get
            JobHours = dblJobHours
        End Get
        Set(ByVal Value As Double)
            dblJobHours = Value
        End Set
    End Property
#End Region

#End Region

    ''' <summary>
    ''' Returns every result set of Usp_GetDataSourceForDayToDayTask for the logged-in company, or
    ''' Nothing if opening or executing fails.
    ''' </summary>
    Public Function fnGetDataSourceForDayToDayTask() As DataSet

        Try
            ' Only a closed connection is attached and opened, and an open one is reused. The
            ' Finally block still closes it in every case, so conn never stays open between calls.
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' strSql is not declared in this method, so this writes the shared class field. The
            ' company id goes unquoted, as a number.
            strSql = "Usp_GetDataSourceForDayToDayTask " & intLoggedInCompanyId
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Saves one task entry inside a transaction and returns True only once the commit is reached.
    ''' On failure it logs the SQL, rolls back and returns False. The procedure receives intJobID,
    ''' strJobUserName, dtpJobDate, strJobCode, strJobSrNo, strJobType, dblJobHours, strremark,
    ''' intLoggedInCompanyId and strACName, in that order.
    ''' </summary>
    Public Function fnSaveDayToDayTask() As Boolean
        Dim tran As SqlTransaction
        Dim cmd As New SqlCommand
        ' This local hides the class field, so fnLogDlError gets the text built in this method.
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The transaction is begun before the command because SqlHelper is given tran and runs
            ' on its connection.
            tran = conn.BeginTransaction("Day To Day Task")

            ' The date is sent unquoted as an eight-digit yyyyMMdd number. Each text value has
            ' every single quote doubled, so ab'c goes in as 'ab''c'.
            strSql = "Usp_SaveDayToDayTask " & intJobID & ",'" & Replace(strJobUserName, "'", "''") & "'," & Format(dtpJobDate, "yyyyMMdd") & ",'"
            strSql = strSql & Replace(strJobCode, "'", "''") & "','" & Replace(strJobSrNo, "'", "''") & "','"
            strSql = strSql & Replace(strJobType, "'", "''") & "'," & fnSqlNumber(dblJobHours) & ",'"
            strSql = strSql & Replace(strremark, "'", "''") & "'," & intLoggedInCompanyId
            strSql = strSql & ",'" & Replace(strACName, "'", "''") & "'"

            libDAAB.SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)

            ' blnResult is set before Commit, and if Commit throws, the Catch resets it to False.
            blnResult = True
            tran.Commit()
        Catch ex As Exception
            fnLogDlError(ex, strSql, "clsDataLayer.fnSaveDayToDayTask")
            ' tran is Nothing when attaching, opening or BeginTransaction failed, and then there
            ' is nothing to roll back.
            If Not tran Is Nothing Then tran.Rollback()
            blnResult = False
        Finally
            conn.Close()
        End Try
        ' The transaction is disposed only after Finally has already closed the connection.
        If Not tran Is Nothing Then tran.Dispose()
        Return blnResult
    End Function
    ''' <summary>
    ''' Deletes the task identified by intJobID for the logged-in company without a transaction.
    ''' True means no exception was raised, and any exception gives False.
    ''' </summary>
    Public Function fnDeleteDayToDayTask() As Boolean
        ' VB names are case-insensitive, so this local is the strSql used below, not the class
        ' field.
        Dim strSQL As String
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = ""
            strSql = "Execute Usp_DeleteDayToDayTask " & intJobID & "," & intLoggedInCompanyId

            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first table of user names, or Nothing on any failure, including a result with no
    ''' tables. Unlike the other lookups, no company id is passed.
    ''' </summary>
    Public Function fnGetUserNamesForDayToDayTask() As DataTable
        Dim dsData As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "USP_GetUserNamesForDayToDayTask "
            dsData = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return dsData.Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Returns the jobs for task entry for the logged-in company as the first result table, or
    ''' Nothing on failure.
    ''' </summary>
    Public Function fnGetJobNamesForDayToDayTask() As DataTable
        Dim dsData As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "USP_GetJobNamesForDayToDayTask " & intLoggedInCompanyId
            dsData = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return dsData.Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Follows the same steps as fnGetJobNamesForDayToDayTask but calls the procedure for the
    ''' report list of all jobs.
    ''' </summary>
    Public Function fnGetAllJobNamesForReport() As DataTable
        Dim dsData As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "USP_GetAllJobNamesForReport " & intLoggedInCompanyId
            dsData = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return dsData.Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Builds the project management report from dtpSdate to dtpEDate plus the free text in
    ''' strCriteria. Both dates go unquoted as yyyyMMdd numbers, and only the first result table is
    ''' returned.
    ''' </summary>
    Public Function fnGetReportSourceForProjectManagement() As DataTable
        Dim dsData As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "USP_GetReportSourceForProjectManagement " & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & ",'" & Replace(strCriteria, "'", "''") & "'," & intLoggedInCompanyId
            dsData = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return dsData.Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the job numbers for the job sheet of the logged-in company, or Nothing on failure.
    ''' </summary>
    Public Function fnGetJobNoForJobSheet() As DataTable
        Dim dsData As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "USP_GetJobNoForJobSheet " & intLoggedInCompanyId
            dsData = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return dsData.Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the whole DataSet rather than one table. strJobNo selects the job, and PrevDBName1
    ''' and PrevDBName2 are sent as the last two parameters, so set them before calling.
    ''' </summary>
    Public Function fnGetReportSourceForJobSheet() As DataSet
        Dim dsData As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "USP_GetReportSourceForJobSheet " & intLoggedInCompanyId & "," & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & ",'" & Replace(strJobNo, "'", "''") & "'"
            strSql = strSql & ",'" & Replace(strPrevDBName1, "'", "''") & "','" & Replace(strPrevDBName2, "'", "''") & "'"
            dsData = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return dsData

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function


    ''' <summary>
    ''' Takes the same inputs as fnGetReportSourceForJobSheet except the job number, which is not
    ''' sent to USP_GetReportSourceForJobOneinAll.
    ''' </summary>
    Public Function fnGetReportSourceForJobSheetSummary() As DataSet
        Dim dsData As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "USP_GetReportSourceForJobOneinAll " & intLoggedInCompanyId & "," & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd")
            strSql = strSql & ",'" & Replace(strPrevDBName1, "'", "''") & "','" & Replace(strPrevDBName2, "'", "''") & "'"
            dsData = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return dsData

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

#Region "Property Procedure"
    ''' <summary>
    ''' The only input of fnGetLastTwoYearDBName.
    ''' </summary>
    Public Property CurrentDBName() As String
        Get
            Return strCurrentDBName
        End Get
        Set(ByVal value As String)
            strCurrentDBName = value
        End Set
    End Property
    ''' <summary>
    ''' Sent together with PrevDBName2 to both job sheet report procedures, with quotes doubled.
    ''' </summary>
    Public Property PrevDBName1() As String
        Get
            Return strPrevDBName1
        End Get
        Set(ByVal value As String)
            strPrevDBName1 = value
        End Set
    End Property

    Public Property PrevDBName2() As String
        Get
            Return strPrevDBName2
        End Get
        Set(ByVal value As String)
            strPrevDBName2 = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Looks up earlier database names for strCurrentDBName. It attaches a Master connection, while
    ''' every other method here attaches a User one. If conn is already open, no attach happens and
    ''' the query runs on whatever conn is connected to.
    ''' </summary>
    Public Function fnGetLastTwoYearDBName() As DataTable
        Dim dsData As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If

            strSql = "USP_GetLastTwoYearDBName '" & Replace(strCurrentDBName, "'", "''") & "'"
            dsData = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return dsData.Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Lists the serial numbers under the job in strJobCode for the logged-in company.
    ''' </summary>
    Public Function fnGetJobSrNosForDayToDayTask() As DataTable
        Dim dsData As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "USP_GetJobSrNosForDayToDayTask '" & Replace(strJobCode, "'", "''") & "'," & intLoggedInCompanyId
            dsData = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return dsData.Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns True when USP_ValidateDeleteJobItem yields at least one row for strJobNo and
    ''' strJobSrNo. An exception also returns True, the same answer as finding rows.
    ''' </summary>
    Public Function fnValidateDeleteJobItem() As Boolean
        Dim strSQL As String
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = ""
            strSql = "Execute USP_ValidateDeleteJobItem '" & Replace(strJobNo, "'", "''") & "','" & Replace(strJobSrNo, "'", "''") & "'," & intLoggedInCompanyId

            ' Only the row count of the first table decides the result, and no column value is
            ' read.
            If libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0).Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return True
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads all result sets of Usp_GetDataSourceForJobMaster for the logged-in company, or Nothing
    ''' on failure.
    ''' </summary>
    Public Function fnGetDataSourceForJobMaster() As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Usp_GetDataSourceForJobMaster " & intLoggedInCompanyId
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns every result set that USP_GetJobDetailsForJobNo gives for strJobNo, or Nothing on
    ''' failure.
    ''' </summary>
    Public Function fnGetJobDetailsForJobNo() As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "USP_GetJobDetailsForJobNo '" & Replace(strJobNo, "'", "''") & "'," & intLoggedInCompanyId
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the user mapping stored for strJobNo. fnSaveJobMaster deletes and rewrites these
    ''' rows from dtJobUserMapping.
    ''' </summary>
    Public Function fnGetJobUserMapping() As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Usp_GetJobUserMappingDetails '" & Replace(strJobNo, "'", "''") & "'," & intLoggedInCompanyId
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the services mapping stored for strJobNo. fnSaveJobMaster deletes and rewrites these
    ''' rows from dtJobServicesMapping.
    ''' </summary>
    Public Function fnGetJobServicesMapping() As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Usp_GetJobServicesMappingDetails '" & Replace(strJobNo, "'", "''") & "'," & intLoggedInCompanyId
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns True if any row comes back for strJobNo and the company. An exception also returns
    ''' True, the same answer as a duplicate.
    ''' </summary>
    Public Function fnIsDuplicateJobNo() As Boolean
        Dim strSQL As String
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = ""
            strSql = "Execute USP_IsDuplicateJobNo '" & Replace(strJobNo, "'", "''") & "'," & intLoggedInCompanyId

            If libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0).Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return True
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Saves a job header and replaces its stage details, user mapping and services mapping in one
    ''' transaction, so a rollback undoes all of them together. Each child set is first deleted for
    ''' strJobNo and then re-inserted from its DataTable. A table that is Nothing leaves that set
    ''' empty after the delete.
    ''' </summary>
    Public Function fnSaveJobMaster() As Boolean
        Dim tran As SqlTransaction
        Dim cmd As New SqlCommand
        Dim strSql As String
        Dim intCount As Integer
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Every command below runs on tran, so a failure on any detail row also undoes the
            ' header save.
            tran = conn.BeginTransaction("Job Transaction")

            strSql = "Usp_CallSaveJobMaster '" & Replace(strJobNo, "'", "''") & "'," & intLoggedInCompanyId & ",'" & Replace(strACName, "'", "''") & "','" & Replace(strJobName, "'", "''") & "','"
            strSql = strSql & Replace(strWorkOrderNo, "'", "''") & "'," & Format(dtWorkOrderDate, "yyyyMMdd") & ",'"
            strSql = strSql & Replace(strRevisedWorkOrderNo, "'", "''") & "',"
            ' When dtRevisedWorkOrderDate compares equal to "#12:00:00 AM#", the procedure
            ' receives 0 instead of an eight-digit date.
            If dtRevisedWorkOrderDate = "#12:00:00 AM#" Then
                strSql = strSql & "0,'"
            Else
                strSql = strSql & Format(dtRevisedWorkOrderDate, "yyyyMMdd") & ",'"
            End If
            ' strTotalFees goes in unquoted and without fnSqlNumber, so it must already hold
            ' numeric SQL text. strValueOfWork, by contrast, is quoted.
            strSql = strSql & Replace(strValueOfWork, "'", "''") & "'," & strTotalFees & ",'"
            strSql = strSql & Replace(strremark, "'", "''") & "','" & Replace(strUserID, "'", "''") & "','" & Replace(strPeriodOfCompletion, "'", "''") & "'"
            strSql = strSql & ",'" & Replace(strJobStatus, "'", "''") & "'"

            libDAAB.SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)

            ' The existing stage rows are removed first, so any row no longer in dtJobDetails is
            ' gone after the commit.
            strSql = "Usp_DeleteJobDetails '" & Replace(strJobNo, "'", "''") & "'," & intLoggedInCompanyId
            libDAAB.SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)

            If Not dtJobDetails Is Nothing Then
                With dtJobDetails
                    ' Each row makes one Usp_SaveJobMasterDtl call, and an empty table makes none.
                    For intCount = 0 To .Rows.Count - 1
                        With .Rows(intCount)
                            ' SRNo, StagesOfWork and column 0 are concatenated with "" before Replace,
                            ' because the & operator turns DBNull into an empty string and
                            ' Replace would otherwise receive a DBNull. The table must have
                            ' SRNo, StagesOfWork, Percentage and PercentageOf columns.
                            ' Percentage and PercentageOf go in unquoted, as numbers.
                            strSql = "Usp_SaveJobMasterDtl '" & Replace(strJobNo, "'", "''") & "','" & Replace(.Item("SRNo") & "", "'", "''") & "','" & Replace(.Item("StagesOfWork") & "", "'", "''") & "'," & fnSqlNumber(.Item("Percentage"))
                            strSql = strSql & "," & fnSqlNumber(.Item("PercentageOf")) & "," & intLoggedInCompanyId
                            libDAAB.SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
                        End With
                    Next
                End With
            End If

            ' The same delete-then-insert is used for users. Only rows whose Mapped column is True
            ' are inserted, so every other row ends up unmapped.
            strSql = "USP_DeleteJobUserMapping '" & Replace(strJobNo, "'", "''") & "'," & intLoggedInCompanyId
            libDAAB.SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)

            If Not dtJobUserMapping Is Nothing Then
                With dtJobUserMapping
                    For intCount = 0 To .Rows.Count - 1
                        With .Rows(intCount)
                            ' The user key is read from column 0 by position, so the column order
                            ' of dtJobUserMapping matters.
                            If .Item("Mapped") = True Then
                                strSql = "USP_SaveJobUserMapping '" & Replace(strJobNo, "'", "''") & "'," & intLoggedInCompanyId & ",'" & Replace(.Item(0) & "", "'", "''") & "'"
                                libDAAB.SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
                            End If
                        End With
                    Next
                End With
            End If

            ' The services are cleared for strJobNo, then one mapping is inserted per row with
            ' Mapped True, keyed by column 0.
            strSql = "USP_DeleteJobServicesMapping '" & Replace(strJobNo, "'", "''") & "'," & intLoggedInCompanyId
            libDAAB.SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)

            If Not dtJobServicesMapping Is Nothing Then
                With dtJobServicesMapping
                    For intCount = 0 To .Rows.Count - 1
                        With .Rows(intCount)
                            If .Item("Mapped") = True Then
                                strSql = "USP_SaveJobServicesMapping '" & Replace(strJobNo, "'", "''") & "'," & intLoggedInCompanyId & ",'" & Replace(.Item(0) & "", "'", "''") & "'"
                                libDAAB.SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
                            End If
                        End With
                    Next
                End With
            End If

            ' blnResult becomes True before Commit. A Commit failure goes to the Catch, which
            ' rolls back and sets it to False.
            blnResult = True
            tran.Commit()
        Catch ex As Exception
            ' strSql here holds the last command built, so the log shows the statement that was
            ' running when the failure came.
            fnLogDlError(ex, strSql, "clsDataLayer.fnSaveJobMaster")
            If Not tran Is Nothing Then tran.Rollback()
            blnResult = False
        Finally
            conn.Close()
        End Try
        ' Disposed after Finally has closed the connection. tran is Nothing when BeginTransaction
        ' never ran.
        If Not tran Is Nothing Then tran.Dispose()
        Return blnResult
    End Function

    ''' <summary>
    ''' Returns True when USP_ValidateDeleteJobNo yields any row for strJobNo, and also when an
    ''' exception occurs.
    ''' </summary>
    Public Function fnValidateDeleteJobNo() As Boolean
        Dim strSQL As String
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = ""
            strSql = "Execute USP_ValidateDeleteJobNo '" & Replace(strJobNo, "'", "''") & "'," & intLoggedInCompanyId

            If libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0).Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return True
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the job with a single procedure call on the connection, without a transaction here.
    ''' True only means no exception was raised, not that a row existed.
    ''' </summary>
    Public Function fnDeleteJobMaster() As Boolean
        Dim strSQL As String
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = ""
            strSql = "Execute USP_DeleteJobMaster '" & Replace(strJobNo, "'", "''") & "'," & intLoggedInCompanyId

            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the party names for the job master of the logged-in company as the first result
    ''' table, or Nothing on failure.
    ''' </summary>
    Public Function fnGetPartyNameForJobMaster() As DataTable
        Dim dsData As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "USP_GetPartyNameForJobMaster " & intLoggedInCompanyId
            dsData = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return dsData.Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
End Class
