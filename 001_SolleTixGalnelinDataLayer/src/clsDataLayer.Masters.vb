Imports System.Data.SqlClient
Imports libDAAB

Partial Public Class clsDataLayer

#Region "Item Master"
    ' Units and item groups come from fnGetTypeDtlDLUN and fnGetTypeDtlDLIG (clsDataLayer.MAHDeleteAndTypes.vb).

    ''' <summary>Groups offered on the item master, every result set of the procedure.</summary>
    Public Function fnGetGroups() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetGroupsForItem")
    End Function

    ''' <summary>Persons an item can be kept for (item master and registers).</summary>
    Public Function fnGetItemPerson() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetItemPerson")
    End Function

    ''' <summary>Items of the item type in Type.</summary>
    Public Function fnGetItems() As DataTable
        ' The filter comes from the class field strType, which the caller sets before calling;
        ' fnGetItemsForEdit reads the same field.
        Return fnGetProcedureTable("Execute Usp_GetItems @Type", fnSqlParam("@Type", strType))
    End Function

    ''' <summary>Items of the item type in Type with every field the edit screen shows.</summary>
    Public Function fnGetItemsForEdit() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetItemsForEdit @Type", fnSqlParam("@Type", strType))
    End Function

    ''' <summary>The item fields that add and edit send, in the procedures' order.</summary>
    Private Function fnItemMasterParameters() As SqlParameter()
        ' Every name in strItemMasterArgs needs a parameter here, because the statement text
        ' refers to each one by name and fails on any name that has no value.
        Return New SqlParameter() { _
            fnSqlParam("@Id", intId), fnSqlParam("@Type", strType), fnSqlParam("@Name", strName), _
            fnSqlParam("@ShortName", strShortName), fnSqlParam("@ItemGroupName", strItemGroupName), _
            fnSqlParam("@Group", strGroup), fnSqlParam("@Unit", strUnit), fnSqlParam("@DecimalPoints", intDecimalPoints), _
            fnSqlParam("@Remarks", strRemarks), fnSqlParam("@DiscAppl", blnDiscAppl), fnSqlParam("@Wt", dblWt), _
            fnSqlParam("@DP", dblDP), fnSqlParam("@MRP", dblMRP), fnSqlParam("@TaxAc", strTaxAc), _
            fnSqlParam("@Zip1", strZip1), fnSqlParam("@Zip2", strZip2), fnSqlParam("@Zip3", strZip3), _
            fnSqlParam("@Zip4", strZip4), fnSqlParam("@Zip5", strZip5), fnSqlParam("@UserID", strUserID), _
            fnSqlParam("@Lock", blnLock_Status), fnSqlParam("@InventoryReq", blnInventoryReq), _
            fnSqlParam("@Person", strPerson), fnSqlParam("@MinStock", intMinStock), _
            fnSqlParam("@IsDiscontinued", blnIsDiscontinued), fnSqlParam("@IsCatalog", blnIsCatalog), _
            fnSqlParam("@ChapterHead", strChapterHead), fnSqlParam("@OpBal", dblOpBal), fnSqlParam("@Basic", Basic), _
            fnSqlParam("@GSTPer", dblGSTPer), fnSqlParam("@HSNCode", strHSNCode), _
            fnSqlParam("@MaintInvent", blnMaintInvent), fnSqlParam("@ItemPackingType", strItemPackingType)}
    End Function

    Private Const strItemMasterArgs As String = " @Id, @Type, @Name, @ShortName, @ItemGroupName, @Group, @Unit, @DecimalPoints, @Remarks, @DiscAppl, @Wt, @DP, @MRP, @TaxAc, @Zip1, @Zip2, @Zip3, @Zip4, @Zip5, @UserID, @Lock, @InventoryReq, @Person, @MinStock, @IsDiscontinued, @IsCatalog, @ChapterHead, @OpBal, @Basic, @GSTPer, @HSNCode, @MaintInvent, @ItemPackingType"

    ''' <summary>Sends the item's fields to strProc in a transaction; False when it fails (logged as strCaller).</summary>
    Private Function fnSaveItemMaster(ByVal strProc As String, ByVal strCaller As String) As Boolean
        Dim trn As SqlTransaction = Nothing
        Try
            ' As in every method here, the connection is opened only when closed and the Finally
            ' closes it, so each call leaves conn closed.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The single call runs in a transaction, so a failure inside the procedure rolls back
            ' whatever it had already written.
            trn = conn.BeginTransaction("Item")
            ' The text is kept in the class field strSql so the Catch can log it; the parameter
            ' values are not part of that text.
            strSql = "Execute " & strProc & strItemMasterArgs
            SqlHelper.ExecuteNonQuery(trn, CommandType.Text, strSql, fnItemMasterParameters())
            trn.Commit()
            Return True
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, strCaller)
            ' Rolls back only when BeginTransaction got far enough to create the transaction.
            If trn IsNot Nothing Then trn.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>Saves a new item; False when the procedure fails (logged).</summary>
    Public Function fnAddNewItem() As Boolean
        ' Add sends the same @Id argument as edit, holding whatever value intId has at the time.
        Return fnSaveItemMaster("Usp_InsertItem_Master", "clsDataLayer.fnAddNewItem")
    End Function

    ''' <summary>Updates the item in Id with the same fields as fnAddNewItem.</summary>
    Public Function fnEditItem() As Boolean
        Return fnSaveItemMaster("Usp_UpdateItem_Master", "clsDataLayer.fnEditItem")
    End Function

    ''' <summary>Deletes the item in Id: empty text when done, else the server's message.</summary>
    Public Function fnDeleteItem() As String
        ' Delete has no transaction and writes no log entry; the caller gets empty text on success
        ' and the exception's message otherwise.
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_DeleteItem_Master @Id"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql, fnSqlParam("@Id", intId))
            Return ""
        Catch ex As Exception
            Return ex.Message
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>The procedure's text naming what is taken (empty when nothing is); an error blocks the save.</summary>
    Public Function fnIsDuplicateItem() As String
        ' ExecuteScalar reads the first column of the first row, and Convert.ToString turns no row
        ' (Nothing) or a DBNull cell into empty text, so both of those read as not taken.
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckDuplicateItem @Id, @Name, @ShortName, @RollNo"
            Return Convert.ToString(SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql, _
                fnSqlParam("@Id", intId), fnSqlParam("@Name", strName), fnSqlParam("@ShortName", strShortName), fnSqlParam("@RollNo", strRollNo)))
        Catch ex As Exception
            ' The prefix sets a failure apart from the text the procedure returns when a name is
            ' taken.
            Return "Error:- " & ex.Message
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>The rate-per units an item's rate can be given in.</summary>
    Public Function fnGetRatePerForItem() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetRatePerForItem")
    End Function
#End Region

#Region "Consignee Master"
    ' State checks use fnValidateStateAndStateCode (clsDataLayer.GSTAndProjectManagement.vb), the state list fnFillComboForState (clsDataLayer.AccountDetailsAndDateRanges.vb).

    ''' <summary>The consignee fields that add and edit send, after the leading arguments given.</summary>
    Private Function fnConsigneeParameters(ByVal ParamArray leading As SqlParameter()) As SqlParameter()
        ' The list starts with the leading arguments, which are empty for add and hold
        ' @ConsigneeId for edit. The command text names each parameter, so the position of a
        ' parameter in the array does not affect binding.
        Dim params As New List(Of SqlParameter)(leading)
        params.AddRange(New SqlParameter() { _
            fnSqlParam("@ConsigneeName", strConsigneeName), fnSqlParam("@Address1", strConsigneeAddress1), _
            fnSqlParam("@Address2", strConsigneeAddress2), fnSqlParam("@City", strConsigneeCity), _
            fnSqlParam("@Pincode", strConsigneePincode), fnSqlParam("@State", strConsigneeState), _
            fnSqlParam("@StateCode", strConsigneeStateCode), fnSqlParam("@GSTINNo", strConsigneeGSTINNo), _
            fnSqlParam("@ContactPerson", strConsigneeContactPerson), fnSqlParam("@TelNos", strConsigneeTelNos), _
            fnSqlParam("@Distance", DBLDistance), fnSqlParam("@UserID", strUserID)})
        Return params.ToArray()
    End Function

    ''' <summary>Saves a new consignee.</summary>
    Public Function fnAddNewConsignee() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' These twelve names match the twelve parameters that fnConsigneeParameters builds
            ' when it is called with no leading arguments.
            strSql = "Execute USP_SaveConsigneeMaster @ConsigneeName, @Address1, @Address2, @City, @Pincode, @State, @StateCode, @GSTINNo, @ContactPerson, @TelNos, @Distance, @UserID"
            ' Runs straight on the connection with no transaction, as do the edit and delete
            ' calls.
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql, fnConsigneeParameters())
            Return True
        Catch ex As Exception
            ' Add logs the failed statement, while edit and delete below return or drop the error
            ' without a log entry.
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnAddNewConsignee")
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>Updates the consignee in ConsigneeId: empty text when done, else the server's message.</summary>
    Public Function fnEditConsigneeMaster() As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_EditConsigneeMaster @ConsigneeId, @ConsigneeName, @Address1, @Address2, @City, @Pincode, @State, @StateCode, @GSTINNo, @ContactPerson, @TelNos, @Distance, @UserID"
            ' Edit passes @ConsigneeId as the leading argument, which gives thirteen parameters
            ' for the thirteen names in the text.
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql, fnConsigneeParameters(fnSqlParam("@ConsigneeId", intConsigneeId)))
            Return ""
        Catch ex As Exception
            ' The error is returned without being logged, so this message is its only record.
            Return ex.Message
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>Deletes the consignee in ConsigneeId.</summary>
    Public Function fnDeleteConsigneeMaster() As Boolean
        ' Nothing here checks whether the consignee is in use; that check is the separate call
        ' fnCheckForUsedofConsigneeMaster.
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_DeleteConsigneeMaster @ConsigneeId"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql, fnSqlParam("@ConsigneeId", intConsigneeId))
            Return True
        Catch ex As Exception
            ' A failure is swallowed without a log entry, so the caller sees only False.
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>True when a transaction uses the consignee in ConsigneeId; an error also gives True, so no delete follows.</summary>
    Public Function fnCheckForUsedofConsigneeMaster() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckForUsedofConsigneeMaster @ConsigneeId"
            ' CBool maps the scalar so that 0 gives False and any other number gives True. A
            ' procedure that returns no row gives Nothing, which CBool reads as False, so the
            ' consignee then counts as unused.
            Return CBool(SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql, fnSqlParam("@ConsigneeId", intConsigneeId)))
        Catch ex As Exception
            Return True
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>Every consignee.</summary>
    Public Function fnGetAllConsigneeMaster() As DataTable
        Return fnGetProcedureTable("Execute USP_GetAllConsigneeMaster")
    End Function

    ''' <summary>True when another consignee has this name and first address line; an error also gives True.</summary>
    Public Function fnIsDuplicateConsignee() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckDuplicateConsigneeMaster @ConsigneeId, @ConsigneeName, @Address1"
            ' Only the id, the name and the first address line are sent, so no other field takes
            ' part in the check; a zero result reads as False through CBool.
            Return CBool(SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql, fnSqlParam("@ConsigneeId", intConsigneeId), _
                fnSqlParam("@ConsigneeName", strConsigneeName), fnSqlParam("@Address1", strConsigneeAddress1)))
        Catch ex As Exception
            ' As with the usage check, a failure reads as a clash, so any save guarded by this
            ' result is stopped.
            Return True
        Finally
            conn.Close()
        End Try
    End Function
#End Region

#Region "Student Details"
    ''' <summary>A date left unset (nulldate) goes as NULL.</summary>
    Private Function fnStudentDateParam(ByVal strParamName As String, ByVal dtValue As Date) As SqlParameter
        ' IIf yields an Object, so the parameter gets either DBNull.Value or the date itself; any
        ' date equal to nulldate arrives at the procedure as NULL.
        Return fnSqlParam(strParamName, IIf(dtValue = nulldate, DBNull.Value, dtValue))
    End Function

    ''' <summary>Saves the student details of the account in Ac_Name for the company.</summary>
    Public Function fnSaveStudentdtls() As Boolean
        ' Saves through one call with no transaction, unlike the delete and the grid edit below,
        ' which each open one.
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The names are positional arguments in the procedure's order, and each one needs a
            ' matching parameter in the call below.
            strSql = "Execute Usp_SaveStudent_Details @Ac_Name, @CompanyId, @FirstName, @MiddleName, @LastName, @SchoolName, @Standard, @University, @SchoolFrom, @SchTimingTo, @WeeklyOff, @ChessSince, " & _
                "@InterNationalPlayed, @InterNationalPoints, @NationalPlayed, @NationalPoints, @StatePlayed, @StatePoints, @DistrictPlayed, @DistrictPoints, @InterSchPlayed, @InterSchPoints, @LocalPlayed, @LocalPoints, @FideRating, @FideId, " & _
                "@IsTuition, @Tuitiondtls, @TuitionSchedule, @TuitionFrm, @TuitionTo, @IsExtraActivity, @Activitydtls, @ActivitySchedule, @ActivityFrm, @ActivityTo, @IsTransportFac, @PickUpAddr, @ConfirmDate, @BirthDate, @ImagePath, @Centre"
            ' The eight date arguments pass through fnStudentDateParam, so the dbl and dtp fields
            ' are converted to Date on the way in and unset ones go as NULL; the company comes
            ' from intLoggedCompanyID.
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql, _
                fnSqlParam("@Ac_Name", strACName), fnSqlParam("@CompanyId", intLoggedCompanyID), fnSqlParam("@FirstName", strFirstName), _
                fnSqlParam("@MiddleName", strMiddleName), fnSqlParam("@LastName", strLastName), fnSqlParam("@SchoolName", strSchoolName), _
                fnSqlParam("@Standard", strClass), fnSqlParam("@University", strUniversity), fnStudentDateParam("@SchoolFrom", dblSchFrom), _
                fnStudentDateParam("@SchTimingTo", dblSchTimingTo), fnSqlParam("@WeeklyOff", strWeeklyOff), fnSqlParam("@ChessSince", intChessSince), _
                fnSqlParam("@InterNationalPlayed", intInterNationalPlayed), fnSqlParam("@InterNationalPoints", intInterNationalPoints), _
                fnSqlParam("@NationalPlayed", intNationalPlayed), fnSqlParam("@NationalPoints", intNationalPoints), _
                fnSqlParam("@StatePlayed", intStatePlayed), fnSqlParam("@StatePoints", intStatePoints), _
                fnSqlParam("@DistrictPlayed", intDistrictPlayed), fnSqlParam("@DistrictPoints", intDistrictPoints), _
                fnSqlParam("@InterSchPlayed", intInterSchPlayed), fnSqlParam("@InterSchPoints", intInterSchPoints), _
                fnSqlParam("@LocalPlayed", intLocalPlayed), fnSqlParam("@LocalPoints", intLocalPoints), _
                fnSqlParam("@FideRating", intFideRating), fnSqlParam("@FideId", strFideId), fnSqlParam("@IsTuition", blnIsTuition), _
                fnSqlParam("@Tuitiondtls", strTuitiondtls), fnSqlParam("@TuitionSchedule", strTuitionSchedule), _
                fnStudentDateParam("@TuitionFrm", dblTuitionFrm), fnStudentDateParam("@TuitionTo", dblTuitionTo), _
                fnSqlParam("@IsExtraActivity", blnIsExtraAct), fnSqlParam("@Activitydtls", strActivitydtls), _
                fnSqlParam("@ActivitySchedule", strActivitySchedule), fnStudentDateParam("@ActivityFrm", dblActivityFrm), _
                fnStudentDateParam("@ActivityTo", dblActivityTo), fnSqlParam("@IsTransportFac", blnIsTransportFac), _
                fnSqlParam("@PickUpAddr", strPickUpAddr), fnStudentDateParam("@ConfirmDate", dtpConfirmDate), _
                fnStudentDateParam("@BirthDate", dtpBirtDate), fnSqlParam("@ImagePath", strImagePath), fnSqlParam("@Centre", strCentre))
            Return True
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnSaveStudentdtls")
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>The student details of the account in Ac_Name for the company.</summary>
    Public Function GetStudentdtls() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetStudent_Details @Ac_Name, @CompanyId", fnSqlParam("@Ac_Name", strACName), fnSqlParam("@CompanyId", intLoggedCompanyID))
    End Function

    ''' <summary>The lists the student screen's combos offer.</summary>
    Public Function GetStudentdtlsCombo() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetStudent_DetailsCombo")
    End Function

    ''' <summary>Student register for the company, narrowed by Criteria and the age range.</summary>
    Public Function GetStudentdtlsRegister() As DataTable
        ' Criteria and the age bounds go as parameter values and are not spliced into the text.
        Return fnGetProcedureTable("Execute Usp_GetStudent_DetailsRegister @Criteria, @AgeFrm, @AgeTo, @CompanyId", fnSqlParam("@Criteria", strCriteria), _
            fnSqlParam("@AgeFrm", intAgeFrm), fnSqlParam("@AgeTo", intAgeTo), fnSqlParam("@CompanyId", intLoggedCompanyID))
    End Function

    ''' <summary>Deletes the student details of the account in Ac_Name for the company.</summary>
    Public Function fnDeleteStudentDetails() As Boolean
        Dim tran As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The transaction wraps one call, so a failure inside the delete procedure rolls back
            ' its partial work.
            tran = conn.BeginTransaction("StudentDetails")
            strSql = "Execute Usp_DeleteStudent_Details @Ac_Name, @CompanyId"
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql, fnSqlParam("@Ac_Name", strACName), fnSqlParam("@CompanyId", intLoggedCompanyID))
            tran.Commit()
            Return True
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteStudentDetails")
            If tran IsNot Nothing Then tran.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>Names of the company's students.</summary>
    Public Function fnGetDataStudentdName() As DataTable
        Return fnGetProcedureTable("Execute Usp_GetStudentNames @CompanyId", fnSqlParam("@CompanyId", intLoggedCompanyID))
    End Function

    ''' <summary>The student in Ac_Name for the company, as the edit grid shows it.</summary>
    Public Function fnGetDataForStudentdtlEdit() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetStudent_DetailsForEdit @Ac_Name, @CompanyId", fnSqlParam("@Ac_Name", strACName), fnSqlParam("@CompanyId", intLoggedCompanyID))
    End Function

    ''' <summary>
    ''' Saves each row of dtTable in one transaction: every column goes as the parameter of its name
    ''' (letters, digits and _ kept), with the company.
    ''' </summary>
    Public Function fnSaveEditStudentdtls() As Boolean
        Dim tran As SqlTransaction = Nothing
        ' The procedure name is set before the Try so the Catch logs it even when opening the
        ' connection fails.
        strSql = "Usp_EditStudent_Details"
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("StudentDetailsEdit")
            ' Each row gets one call, all in the one transaction: an empty table commits nothing
            ' and returns True, and one failing row rolls back every row before it.
            For Each dr As DataRow In dTable.Rows
                Dim params As New List(Of SqlParameter)
                For Each col As DataColumn In dTable.Columns
                    ' Column names become parameter names with every character other than letters,
                    ' digits and _ removed, so "Fide Rating" gives @FideRating and "Birth-Date"
                    ' gives @BirthDate. With CommandType.StoredProcedure the names bind to the
                    ' procedure's own parameters, so each cleaned name must be one of them.
                    params.Add(fnSqlParam("@" & System.Text.RegularExpressions.Regex.Replace(col.ColumnName, "[^A-Za-z0-9_]", ""), dr(col)))
                Next
                ' The company is added after the row's columns, so the table itself need not carry
                ' it.
                params.Add(fnSqlParam("@CompanyId", intLoggedCompanyID))
                SqlHelper.ExecuteNonQuery(tran, CommandType.StoredProcedure, strSql, params.ToArray())
            Next
            ' Commits only after every row's call has succeeded.
            tran.Commit()
            Return True
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnSaveEditStudentdtls")
            If tran IsNot Nothing Then tran.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>Report-card source for the student in Ac_Name, with the photo path in ImagePath.</summary>
    Public Function fngetStudentForReportCard() As DataTable
        ' Unlike the other student reads, this one sends UserID and ImagePath and no company id.
        Return fnGetProcedureTable("Execute Usp_GetStudentForReportCard @Ac_Name, @UserID, @ImagePath", fnSqlParam("@Ac_Name", strACName), _
            fnSqlParam("@UserID", strUserID), fnSqlParam("@ImagePath", strImagePath))
    End Function
#End Region

#Region "Import Account Master"
    ''' <summary>Columns of the import table in TableName, in their order.</summary>
    Public Function fnGetCOls() As DataTable
        ' The table name is a parameter compared with TABLE_NAME, so no quoting is needed, and a
        ' missing table yields an empty result.
        Return fnGetProcedureTable("Select COLUMN_NAME From INFORMATION_SCHEMA.COLUMNS Where TABLE_NAME = @TableName Order By ORDINAL_POSITION", fnSqlParam("@TableName", strTableName))
    End Function

    ''' <summary>Drops the import table in TableName when it exists.</summary>
    Public Function fnDropTable() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' QUOTENAME wraps the name so it is dropped as one identifier, turning Import Acc into
            ' [Import Acc]. OBJECT_ID with N'U' limits this to user tables, and when no such table
            ' exists the DROP is skipped and the call still returns True.
            strSql = "DECLARE @s nvarchar(max) = N'DROP TABLE ' + QUOTENAME(@TableName)" & vbCrLf & "IF OBJECT_ID(@TableName, N'U') IS NOT NULL EXEC(@s)"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql, fnSqlParam("@TableName", strTableName))
            Return True
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnDropTable")
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>First import step: makes the import table in TableName from the column list in ForTempTable.</summary>
    Public Function fnExcelImportNormalContinueStep1() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Both values go as parameters, with the whole column list handed over as one text for
            ' the procedure to read.
            strSql = "Execute Usp_ExcelImportNormalContinueStep1 @TableName, @ForTempTable"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql, fnSqlParam("@TableName", strTableName), fnSqlParam("@ForTempTable", strForTempTable))
            Return True
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnExcelImportNormalContinueStep1")
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>Runs the statement the import built in Qry, as fnReturnOutput does for a read.</summary>
    Public Function fnExecuteQry() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The text in strQry1 runs as given, with no parameters and no transaction, and the
            ' same text is written to the log on failure.
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry1)
            Return True
        Catch ex As Exception
            Call FnLogDlError(ex, strQry1, "clsDataLayer.fnExecuteQry")
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>The account master row of Ac_Name in the company (none when the account is new).</summary>
    Public Function fnValidateAccountInMaster() As DataTable
        ' The import methods use intCompanyId while the student methods above use
        ' intLoggedCompanyID, so the caller must set intCompanyId before the import.
        Return fnGetProcedureTable("Execute Usp_ValidateAccountInMaster @Ac_Name, @CompanyId", fnSqlParam("@Ac_Name", strACName), fnSqlParam("@CompanyId", intCompanyId))
    End Function

    ''' <summary>Copies the import row of Ac_Name into the account details, by the column list in ColValMain.</summary>
    Public Function fnSaveImport_AccountDtl() As Boolean
        ' The detail copy and the master copy below are separate calls, each on its own connection
        ' use, so one can succeed while the other fails.
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The table name and the column list go as values, the procedure does the copy, and
            ' the call has no transaction.
            strSql = "Execute Usp_SaveImport_AccountDtl @TableName, @Ac_Name, @ColValMain, @CompanyId"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql, fnSqlParam("@TableName", strTableName), _
                fnSqlParam("@Ac_Name", strACName), fnSqlParam("@ColValMain", strColValMain), fnSqlParam("@CompanyId", intCompanyId))
            Return True
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnSaveImport_AccountDtl")
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>Copies the import row of Ac_Name into the account master, by the column list in ColValMaster.</summary>
    Public Function fnSaveImport_AccountMaster() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' This follows the same pattern as the detail copy, with the user id added for the
            ' master row.
            strSql = "Execute Usp_SaveImport_AccountMaster @TableName, @Ac_Name, @ColValMaster, @CompanyId, @UserID"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql, fnSqlParam("@TableName", strTableName), _
                fnSqlParam("@Ac_Name", strACName), fnSqlParam("@ColValMaster", strColValMaster), _
                fnSqlParam("@CompanyId", intCompanyId), fnSqlParam("@UserID", strUserID))
            Return True
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnSaveImport_AccountMaster")
            Return False
        Finally
            conn.Close()
        End Try
    End Function
#End Region

End Class
