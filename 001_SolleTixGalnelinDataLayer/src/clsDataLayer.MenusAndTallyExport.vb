' Runs stored procedures that update imported account types and menu definitions, delete imported
' daybook and opening share entries over a date range, read data for a Tally export and for
' return-on-investment reports, and load and save broker tax mappings. Each method uses the same
' pattern: if the shared connection conn is closed, attach it through fnAttachConnection for the
' user database and open it, run its statements through SqlHelper, then close conn in a Finally
' block. Most inputs come from class-level fields such as intCompanyId, dtEntryDetails,
' dtMenulist, dtTempMenulist, dtTaxMapping, strCriteria, strBroker and the date fields, so callers
' must set those first, often through the properties here. Write methods run all their statements
' in one transaction that is committed after the loop. Read methods either rethrow errors or
' return Nothing.
Imports System.Data.SqlClient
Imports libDAAB

Partial Public Class clsDataLayer

    ''' <summary>
    ''' Calls Usp_UpdateAccountType once for each row of dtEntryDetails and writes the outcome back
    ''' into that row. The caller reads the Error and Errormsg columns afterwards to see which
    ''' accounts were rejected.
    ''' </summary>
    Public Sub fnUpdateAccountType()

        Dim objTrans As SqlTransaction

        Dim strAC_Name, strAC_Type, strResult As String
        Dim i As Integer

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' One transaction covers every row, so the updates are kept or undone together; a row
            ' that only returns a message does not undo the others.
            objTrans = conn.BeginTransaction

            ' For example, with three rows where the procedure returns a message only for the
            ' second, rows one and three get Error False and an empty Errormsg, row two gets Error
            ' True with that message, and all three updates are committed.
            For i = 0 To dtEntryDetails.Rows.Count - 1
                With dtEntryDetails.Rows(i)
                    strAC_Name = .Item("name")
                    strAC_Type = .Item("type")
                    strSql = "Execute   Usp_UpdateAccountType @AC_Name,@AC_Type," & intCompanyId
                    strResult = SqlHelper.ExecuteScalar(objTrans, CommandType.Text, strSql, New SqlParameter("@AC_Name", strAC_Name), New SqlParameter("@AC_Type", strAC_Type))

                    ' A non-empty scalar result from the procedure is treated as an error message
                    ' for that account; an empty result means the update succeeded.
                    If strResult <> String.Empty Then
                        .Item("Error") = True
                        .Item("Errormsg") = strResult
                    Else
                        .Item("Error") = False
                        .Item("Errormsg") = ""
                    End If
                End With
            Next


            objTrans.Commit()


        Catch ex As Exception
            ' Any exception undoes every row's update, and the caller receives a new exception
            ' that carries only the original message text.
            If objTrans IsNot Nothing Then objTrans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            ' conn is closed here even if it was already open before the call, so a caller that
            ' relies on it staying open must reopen it.
            conn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes imported daybook entries for intCompanyId. blnDeleteAll is sent as 1 or 0, and both
    ''' dates are appended unquoted as eight-digit yyyyMMdd values. The method returns True only
    ''' when no exception occurs; failures are rethrown with only the message text.
    ''' </summary>
    Public Function fnDeleteImportEntry(ByVal blnDeleteAll As Boolean, ByVal stratDate As Date, ByVal endDate As Date) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute  usp_DeleteFromDaybook  " & intCompanyId & "," & IIf(blnDeleteAll, 1, 0) & "," & stratDate.ToString("yyyyMMdd") & "," & endDate.ToString("yyyyMMdd")

            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Does the same as fnDeleteImportEntry, against opening share header entries instead of
    ''' daybook entries, with the same flag, date format and error handling.
    ''' </summary>
    Public Function fnDeleteOpShareEntry(ByVal blnDeleteAll As Boolean, ByVal stratDate As Date, ByVal endDate As Date) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute  usp_DeleteFromOpShHdr  " & intCompanyId & "," & IIf(blnDeleteAll, 1, 0) & "," & stratDate.ToString("yyyyMMdd") & "," & endDate.ToString("yyyyMMdd")

            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reads tax accounts for the account named in strACName, sending an empty string when it is
    ''' Nothing. It uses intLoggedCompanyID rather than intCompanyId. Any error returns Nothing
    ''' instead of throwing, so callers must check for Nothing before using the table.
    ''' </summary>
    Public Function fnFillTaxAcforSaPurExp() As DataTable
        Dim dsTaxAcId As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The procedure name has no Execute keyword; SQL Server accepts this because it is the
            ' first statement in the batch.
            Dim strQuery As String = "USP_GetTaxAcforSalePurExp @AC_Name," & intLoggedCompanyID & " "
            dsTaxAcId = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery, New SqlParameter("@AC_Name", If(strACName, "")))
            Return dsTaxAcId.Tables(0)

        Catch ex As Exception
            Return Nothing

        Finally
            conn.Close()
        End Try


    End Function

    ''' <summary>
    ''' Menu rows that fnUpdateMenulist sends to Usp_UpdateMenuList.
    ''' </summary>
    Public Property Menulist() As DataTable
        Get
            Return dtMenulist
        End Get
        Set(ByVal value As DataTable)
            dtMenulist = value
        End Set
    End Property
    Public Property MenuId() As Integer
        Get
            Return intmid
        End Get

        Set(ByVal value As Integer)
            intmid = value
        End Set
    End Property
    ''' <summary>
    ''' Rows whose Menu_key values drive the delete pass in fnUpdateMenulist.
    ''' </summary>
    Public Property TempMenulist() As DataTable
        Get
            Return dtTempMenulist
        End Get
        Set(ByVal value As DataTable)
            dtTempMenulist = value
        End Set
    End Property
    ''' <summary>
    ''' Syncs menus in three steps inside one transaction named Import. First it calls a delete
    ''' procedure once per TempMenulist row with that row's Menu_key, then it calls
    ''' Usp_UpdateMenuList once per Menulist row, and finally it calls Usp_UpdateUserAccess once.
    ''' Usp_UpdateUserAccess therefore runs after both earlier steps, inside the same transaction.
    ''' On failure the whole sync is rolled back and the method returns False instead of throwing.
    ''' </summary>
    Public Function fnUpdateMenulist() As Boolean
        Dim objTrans As SqlTransaction
        Dim strOldMenuId, helppath, menufn, menugrpId As String

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)

                conn.Open()
            End If

            objTrans = conn.BeginTransaction("Import")

            For i = 0 To dtTempMenulist.Rows.Count - 1
                strSql = "Execute Usp_DelMenulist_NotPreinTemp_Menulist  @Menu_Key"
                SqlHelper.ExecuteNonQuery(objTrans, CommandType.Text, strSql, New SqlParameter("@Menu_Key", CStr(dtTempMenulist.Rows(i).Item("Menu_key"))))
            Next

            For j = 0 To dtMenulist.Rows.Count - 1
                strSql = "Select * from menulist where menu_id = "
                ' Optional columns get defaults when they are DBNull: Menu_OldId and Menu_GrpId
                ' become "0", and Menu_function and Menu_helpPath become an empty string.
                If Not IsDBNull(dtMenulist.Rows(j)("Menu_OldId")) Then
                    strOldMenuId = dtMenulist.Rows(j)("Menu_OldId")
                Else
                    strOldMenuId = "0"
                End If
                If Not IsDBNull(dtMenulist.Rows(j)("Menu_helpPath")) Then
                    helppath = dtMenulist.Rows(j)("Menu_helpPath")
                Else
                    helppath = ""
                End If
                If Not IsDBNull(dtMenulist.Rows(j)("Menu_function")) Then
                    menufn = dtMenulist.Rows(j)("Menu_function")
                Else
                    menufn = ""
                End If
                If Not IsDBNull(dtMenulist.Rows(j)("Menu_GrpId")) Then
                    menugrpId = dtMenulist.Rows(j)("Menu_GrpId")
                Else
                    menugrpId = "0"

                End If

                strSql = "Execute Usp_UpdateMenuList  @Menu_Id, @Menu_Name, @Menu_Tag, @Menu_Level, @Menu_GrpId,@Menu_OldId,@Menu_function,@Menu_helpPath ,@Menu_Key "
                ' Menu_Id, Menu_Name, Menu_Tag, Menu_Level and Menu_Key go through CStr without a
                ' null check. A DBNull in any of them throws InvalidCastException, which rolls
                ' back the whole import, including the deletes already done.
                SqlHelper.ExecuteNonQuery(objTrans, CommandType.Text, strSql, New SqlParameter("@Menu_Id", CStr(dtMenulist.Rows(j).Item("Menu_Id"))), New SqlParameter("@Menu_Name", CStr(dtMenulist.Rows(j).Item("Menu_Name"))), New SqlParameter("@Menu_Tag", CStr(dtMenulist.Rows(j).Item("Menu_Tag"))), New SqlParameter("@Menu_Level", CStr(dtMenulist.Rows(j).Item("Menu_Level"))), New SqlParameter("@Menu_GrpId", menugrpId), New SqlParameter("@Menu_OldId", strOldMenuId), New SqlParameter("@Menu_function", menufn), New SqlParameter("@Menu_helpPath", helppath), New SqlParameter("@Menu_Key", CStr(dtMenulist.Rows(j).Item("Menu_Key"))))
            Next
            strSql = "Execute  Usp_UpdateUserAccess "
            SqlHelper.ExecuteNonQuery(objTrans, CommandType.Text, strSql)

            objTrans.Commit()
            Return True
        Catch ex As Exception
            ' strSql holds the last statement text assigned before the failure, so the log records
            ' which step was running.
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnUpdateMenulist")
            If objTrans IsNot Nothing Then objTrans.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns every table that Usp_SelectMenulist produces, or Nothing on any error.
    ''' </summary>
    Public Function fnSelectMenulist() As DataSet
        Dim dsMenu As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strQuery As String = "Execute Usp_SelectMenulist "
            dsMenu = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
            Return dsMenu

        Catch ex As Exception
            Return Nothing

        Finally
            conn.Close()
        End Try


    End Function
    ' for Tally Export
    Public Function fnGetScriptForTallyExport() As DataTable
        Dim ds As DataSet
        Dim dt As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getScriptForExport   " & intCompanyId

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dt = ds.Tables(0)
            ' An empty result set is returned as Nothing rather than as an empty table, so callers
            ' test for Nothing to detect that no export script exists for the company.
            If ds.Tables(0).Rows.Count = 0 Then
                Return Nothing
            End If

        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns the whole DataSet of accounts for intCompanyId; errors propagate to the caller.
    ''' </summary>
    Public Function fnGetAccountsForTallyExport() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute usp_getAccountForExport   " & intCompanyId

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' The range comes from the dtStartDate and dtEndDate fields, formatted as unquoted yyyyMMdd
    ''' numbers.
    ''' </summary>
    Public Function fnGetDaybookForTallyExport() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute usp_geDaybookDtlForExport " & intCompanyId & "," & Format(dtStartDate, "yyyyMMdd") & "," & Format(dtEndDate, "yyyyMMdd")
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' ds.Tables(0) is only reached after a successful query, because any exception is rethrown
    ''' before the Return.
    ''' </summary>
    Public Function fnGetOPShareForTallyExport() As DataTable
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute usp_getOPShareDtlForExport " & intCompanyId
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
        End Try
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the first table produced by the account validation procedure for intCompanyId;
    ''' errors propagate to the caller.
    ''' </summary>
    Public Function fnValidateAccountsForTallyExport() As DataTable
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute usp_ValidateAccountForExport   " & intCompanyId

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
        End Try
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Runs the same procedure with the same argument as fnValidateAccountsForTallyExport and
    ''' returns the same first table.
    ''' </summary>
    Public Function fnExport() As DataTable
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute usp_ValidateAccountForExport   " & intCompanyId

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
        End Try
        Return ds.Tables(0)
    End Function

    'for Return On Inv
    Public Function fnGetpOpHoldingForReturnOnInv() As DataTable
        ' This and the following return-on-investment reads all pass strCriteria as the @Criteria
        ' parameter, sending an empty string when it is Nothing. Any error yields Nothing rather
        ' than an exception.
        Dim dt As DataTable



        Dim strQuery As String = ""


        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strQuery = "Exec Usp_getOpPersonDtlForTotalHold_ReturnOnInv @Criteria"
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery, New SqlParameter("@Criteria", If(strCriteria, ""))).Tables(0)


        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Reads holdings over the dtpSdate to dtpEDate range together with the criteria filter.
    ''' </summary>
    Public Function fnGetpAsOnHoldingForReturnOnInv() As DataTable
        Dim dt As DataTable


        Dim strQuery As String = ""


        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Dates are embedded quoted in dd-MMM-yyyy form. The month abbreviation comes
            ' from the invariant culture, so the server always accepts that month name.
            strQuery = "Exec Usp_getPersonDtlForTotalHold__ReturnOnInv '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',@Criteria"
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery, New SqlParameter("@Criteria", If(strCriteria, ""))).Tables(0)


        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Adds a second filter, strCapCriteriaforDtl, which is sent as an empty string when it is
    ''' Nothing, alongside the date range and strCriteria.
    ''' </summary>
    Public Function fnShowCapGainDetailedReport_ReturnOnInv() As DataTable
        Dim dt As DataTable
        Dim strQuery As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strQuery = "Exec usp_GetReportSourceForCapGainDetailed_ReturnOnInv '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', @Criteria,@CapCriteria"
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery, New SqlParameter("@Criteria", If(strCriteria, "")), New SqlParameter("@CapCriteria", If(strCapCriteriaforDtl, ""))).Tables(0)

        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    Public Function fnGetSpeculation_ReturnOnInv() As DataTable
        Dim dt As DataTable, strQuery As String

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Only the end date is used, quoted in yyyyMMdd form. This differs from the
            ' dd-MMM-yyyy form the neighbouring report queries use.
            strQuery = "Exec Usp_GetSpeculation_ReturnOnInv  @Criteria,'" & Format(dtpEDate, "yyyyMMdd") & "'"
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery, New SqlParameter("@Criteria", If(strCriteria, ""))).Tables(0)

        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try

        Return dt
    End Function
    Public Function fnGetReportSourceforMktValuationPersonwiseTabular_ReturnOnInv() As DataTable
        Dim dt As DataTable

        Dim strQuery As String = ""
        Dim intGroupoption As Integer
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The grouping option is fixed at 0, so this report is always requested with that
            ' option. The query also passes dtpratedate after the criteria.
            intGroupoption = 0
            strQuery = "Exec Usp_getPersonDtlForMarketValuationInPersonwiseTabular_ReturnOnInv '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',@Criteria,'" & dtpratedate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intGroupoption & "" & ""
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery, New SqlParameter("@Criteria", If(strCriteria, ""))).Tables(0)


        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    Public Function fnGetReportSourceForInsDividendAnalysis_ReturnOnInv() As DataTable
        Dim dt As DataTable


        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Unlike its neighbours, this query assigns the shared strSql field, and its dates are
            ' appended unquoted in yyyyMMdd form.
            strSql = "Execute Usp_GetReportsourceForInsDividendAnalysis_ReturnOnInv " & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & ",@Criteria"
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql, New SqlParameter("@Criteria", If(strCriteria, ""))).Tables(0)


        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Rows that fnSaveTaxesForMapping saves. Each row pairs a broker tax name with an account id.
    ''' </summary>
    Public Property TaxMapping() As DataTable
        Get
            Return dtTaxMapping
        End Get
        Set(ByVal value As DataTable)
            dtTaxMapping = value
        End Set
    End Property
    ''' <summary>
    ''' Reads the tax names mapped for strBroker, sending an empty string when strBroker is Nothing.
    ''' </summary>
    Public Function fnGetBrokerTax_Mapping() As DataTable
        Dim dt As DataTable

        Dim strQuery As String = ""


        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strQuery = "Exec Usp_GetBrokerTax_TaxMapping @Broker"
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery, New SqlParameter("@Broker", If(strBroker, ""))).Tables(0)


        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Reads the tax accounts available for intCompanyId that mapping rows can point to.
    ''' </summary>
    Public Function fnGetTaxAcForTaxMappig() As DataTable
        Dim dt As DataTable

        Dim strQuery As String = ""


        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strQuery = "Exec Usp_GetTaxAcForTaxMappig " & intCompanyId & ""
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)


        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Saves one mapping per TaxMapping row for strBroker inside a single transaction. The function
    ''' value is set to True only after the commit. On error the function value is not assigned, so
    ''' the Boolean default False is returned after logging and rollback.
    ''' </summary>
    Public Function fnSaveTaxesForMapping() As Boolean
        Dim objTrans As SqlTransaction
        Dim strTaxName As String
        Dim intACId As Integer

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            objTrans = conn.BeginTransaction("Daybook Transaction")

            For i = 0 To dtTaxMapping.Rows.Count - 1
                With dtTaxMapping.Rows(i)
                    If Not IsDBNull(.Item("Broker_TaxName")) Then
                        strTaxName = .Item("Broker_TaxName")
                    Else
                        strTaxName = ""
                    End If

                    ' AndAlso skips the zero comparison when AC_Id is DBNull. Rows with a null or
                    ' 0 account are not saved; for example, rows with AC_Id 12, 0 and DBNull save
                    ' only the first. A DBNull tax name is saved as an empty string.
                    If Not IsDBNull(.Item("AC_Id")) AndAlso .Item("AC_Id") <> 0 Then
                        intACId = .Item("AC_ID")

                        strSql = "Execute Usp_SaveBrokerTaxMappig " & intACId & ",@Broker,@TaxName"
                        SqlHelper.ExecuteNonQuery(objTrans, CommandType.Text, strSql, New SqlParameter("@Broker", If(strBroker, "")), New SqlParameter("@TaxName", strTaxName))
                    End If
                End With
            Next

            objTrans.Commit()
            fnSaveTaxesForMapping = True


        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnSaveTaxesForMapping")
            ' A transaction that has already been committed or rolled back has no Connection, so
            ' the check avoids a second rollback attempt.
            If objTrans IsNot Nothing AndAlso objTrans.Connection IsNot Nothing Then objTrans.Rollback()
            blnResult = False
        Finally
            conn.Close()
        End Try
        If objTrans IsNot Nothing Then objTrans.Dispose()
    End Function
    ''' <summary>
    ''' Does the same as fnGetBrokerTax_Mapping but takes the company id as an argument instead of
    ''' using a field.
    ''' </summary>
    Public Function fnGetBrokerTax_Mapping_byCompanyId(ByVal CompanyId As Integer) As DataTable
        Dim dt As DataTable

        Dim strQuery As String = ""


        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strQuery = "Exec  Usp_GetBrokerTax_TaxMapping_byCompanyID  @Broker," & CompanyId & ""
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery, New SqlParameter("@Broker", If(strBroker, ""))).Tables(0)


        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    Public Property ImportOpShrHold() As DataTable
        Get
            Return dtimportOpShrHold
        End Get
        Set(ByVal value As DataTable)
            dtimportOpShrHold = value
        End Set
    End Property

End Class
