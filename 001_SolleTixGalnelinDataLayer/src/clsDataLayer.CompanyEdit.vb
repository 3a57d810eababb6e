' Saves a company record and reads its IT bank accounts through stored procedures on the user
' database. The edit builds one long positional EXEC string from the class's fields, runs it
' inside a transaction, and on failure logs the SQL with the two IT password values masked. Both
' methods open the shared conn only when it is closed, and both close it in Finally.
Imports System.Data.SqlClient
Imports SolleTix.Messages.modErrorHandler
Imports libDAAB
Imports SolleTix.DataLayer.Messages.modDlErrorLog

Partial Public Class clsDataLayer

#Region "Company"

    ''' <summary>
    ''' Returns True only after the procedure runs and the transaction commits. Any exception is
    ''' logged, rolled back and reported as False rather than thrown.
    ''' </summary>
    Public Function fnEditCompany() As Boolean
        ' Starts as Nothing so the Catch block can tell whether a transaction was ever begun
        ' before rolling back.
        Dim trn As SqlTransaction = Nothing
        Dim strSql As String = ""
        ' -1 means the password section has not been reached yet. The Catch block reads these two
        ' offsets to mask that section in the logged SQL.
        Dim intPwStart As Integer = -1
        Dim intPwEnd As Integer = -1
        Try
            ' The connection is opened only when closed, yet Finally always closes it, so a
            ' connection the caller left open is closed here too.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trn = conn.BeginTransaction("Company")


            ' Arguments are positional, so every append below must keep the exact order of the
            ' procedure's parameters. Each text value has its single quotes doubled so it stays
            ' one quoted literal. For example, O'Neil is sent as 'O''Neil'.
            strSql = "Execute usp_EditCompany " & intId & ", '" & Replace(strName, "'", "''") & "', '" & _
                    Replace(strShortName, "'", "''") & "', '" & _
                        Replace(stradd1, "'", "''") & "', '" & _
                        Replace(stradd2, "'", "''") & "', '" & _
                        Replace(stradd3, "'", "''") & "', '" & _
                        Replace(stradd4, "'", "''") & "', '" & _
                        Replace(strCity, "'", "''") & "', '" & _
                        Replace(strPinCode, "'", "''") & "', '" & _
                        Replace(strState, "'", "''") & "', '" & _
                        Replace(strCountry, "'", "''") & "'"
            ' Both branches append the same fields. The only difference is the first one: the
            ' formatted birth date when the flag is set, or Null when it is not.
            If blnIsBirthDate Then
                strSql &= ",'" & Format(dtpBirtDate, "yyyyMMdd") & "', '" & Replace(strTelephone, "'", "''") & "', '" & Replace(strfax, "'", "''") & "', '" & Replace(stremailid, "'", "''") & "', '" & _
                            Replace(strwebsite, "'", "''") & "', '" & Replace(strRemarks, "'", "''") & "', '" & Replace(strPan, "'", "''") & "', '" & Replace(strCircle, "'", "''") & "', " & _
                            IIf(blnActive_Status, 1, 0) & ", " & IIf(blnLock_Status, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "', '" & Format(dtStartDate, "yyyyMMdd") & "', " & IIf(blnGroupCompany, 1, 0) & ", " & intGrpCoId & ", " & _
                            IIf(IsNri, 1, 0) & ", '" & Replace(strregaddr, "'", "''") & _
                            "','" & Replace(strVATNO, "'", "''") & "','" & Replace(strCSTNO, "'", "''") & "','" & Replace(strauthhead, "'", "''") & "'," & fnSqlNumber(dblauthamt) & ",'" & Replace(strTan, "'", "''") & "','" & Replace(strTDSPerson, "'", "''") & "','" & Replace(strTDSDesig, "'", "''") & "', '" & Replace(strBSRCode, "'", "''") & "'"
            Else
                strSql &= ",Null,'" & Replace(strTelephone, "'", "''") & "', '" & Replace(strfax, "'", "''") & "', '" & Replace(stremailid, "'", "''") & "', '" & _
                           Replace(strwebsite, "'", "''") & "', '" & Replace(strRemarks, "'", "''") & "', '" & Replace(strPan, "'", "''") & "', '" & Replace(strCircle, "'", "''") & "', " & _
                           IIf(blnActive_Status, 1, 0) & ", " & IIf(blnLock_Status, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "', '" & Format(dtStartDate, "yyyyMMdd") & "', " & IIf(blnGroupCompany, 1, 0) & ", " & intGrpCoId & ", " & _
                           IIf(IsNri, 1, 0) & ", '" & Replace(strregaddr, "'", "''") & _
                           "','" & Replace(strVATNO, "'", "''") & "','" & Replace(strCSTNO, "'", "''") & "','" & Replace(strauthhead, "'", "''") & "'," & fnSqlNumber(dblauthamt) & ",'" & Replace(strTan, "'", "''") & "','" & Replace(strTDSPerson, "'", "''") & "','" & Replace(strTDSDesig, "'", "''") & "', '" & Replace(strBSRCode, "'", "''") & "'"
            End If
            ' The excise flag is wrapped in quotes and sent as '1' or '0'. The other boolean flags
            ' are sent as bare 1 or 0.
            strSql &= ",'" & IIf(blnIsExcise, 1, 0) & "','" & Replace(strServiceTaxNo, "'", "''") & "','" & Replace(strCoDivCode, "'", "''") & "','" & Replace(strCoRangeCode, "'", "''") & _
                    "','" & Replace(strCoCommCode, "'", "''") & "','" & Replace(strCoAcCode, "'", "''") & "','" & Replace(strCoECessCode, "'", "''") & "','" & Replace(strCoHCessCode, "'", "''") & "','" & Replace(strCoCatgCode, "'", "''") & "','" & Replace(strEccCodeNo, "'", "''") & "'   ,'" & _
                    Replace(strRegn, "'", "''") & "'   ,'" & Replace(strCommissionrate, "'", "''") & "'   ,'" & Replace(strDivisions, "'", "''") & "'   ,'" & Replace(strRangeNo, "'", "''") & "'   ,'" & _
                    Replace(strPLACurrent, "'", "''") & "'," & fnSqlNumber(dblRG23II) & ", " & fnSqlNumber(dblRG23IIAddlEx) & ", " & fnSqlNumber(dblRG23IICess) & ", " & fnSqlNumber(dblRG23IIHSECess) & ", " & fnSqlNumber(dblPLAOpBal) & ","
            strSql &= "'" & Replace(strMfgrsOf, "'", "''") & "','" & Replace(strCo_Place, "'", "''") & "','" & Replace(strSTExempt, "'", "''") & "','" & Replace(strTerms1, "'", "''") & "','" & Replace(strTerms2, "'", "''") & "','" & Replace(strTinNo, "'", "''") & "','"
            strSql &= Replace(strLogoImg, "'", "''") & "','" & Replace(strLetterHeadimg, "'", "''") & "'"
            strSql &= ",'" & Replace(strServiceAcCode, "'", "''") & "'"
            strSql &= ",'" & Replace(strGSTINNo, "'", "''") & "'," & fnSqlNumber(dblGSTPer)
            strSql &= ",'" & Replace(strStateCode, "'", "''") & "'"
            strSql &= ",'" & Replace(strBankCo1, "'", "''") & "'"
            strSql &= ",'" & Replace(strBankCo2, "'", "''") & "'"
            strSql &= ",'" & Replace(strBankCo3, "'", "''") & "'"
            strSql &= ",'" & Replace(strBankCo4, "'", "''") & "'"
            strSql &= ",'" & Replace(strBankCo5, "'", "''") & "'"
            strSql &= ",'" & Replace(strLUTNO, "'", "''") & "'"
            strSql &= ",'" & Replace(strGstRange, "'", "''") & "'"
            ' When there is no valid-up-to date, Null is sent so the parameter still keeps its
            ' position.
            If blnIsValidUpTo Then strSql &= ",'" & Format(dtpValidUpTo, "yyyyMMdd") & "'" Else strSql &= ",Null"
            strSql &= ",'" & Replace(strMSMENO, "'", "''") & "'"
            ' An unset commencement date sends 0 here, not Null.
            If blnIsDateOfCommencement Then strSql &= ",'" & Format(dtpDateOfCommencement, "yyyyMMdd") & "'" Else strSql &= ",0"
            strSql &= ",'" & Replace(strGender, "'", "''") & "'"
            strSql &= ",'" & Replace(strAadharNo, "'", "''") & "'"
            strSql &= ",'" & Replace(strMobileITR, "'", "''") & "'"
            strSql &= ",'" & Replace(strFatherName, "'", "''") & "'"
            strSql &= ",'" & Replace(strWard, "'", "''") & "'"
            strSql &= ",'" & Replace(strResStatus, "'", "''") & "'"
            strSql &= ",'" & Replace(strAgeCategoryITR, "'", "''") & "'"
            ' The length is recorded just before the two password arguments. If the string is 500
            ' characters here and the passwords add 20, then intPwEnd becomes 520.
            intPwStart = strSql.Length
            strSql &= ",'" & Replace(strITLoginPW, "'", "''") & "'"
            strSql &= ",'" & Replace(strITAISPW, "'", "''") & "'"
            intPwEnd = strSql.Length
            strSql &= ",'" & Replace(strCO_First_Name, "'", "''") & "'"
            strSql &= ",'" & Replace(strCO_Middle_Name, "'", "''") & "'"
            strSql &= ",'" & Replace(strCO_Last_Name, "'", "''") & "'"
            strSql &= ",'" & Replace(strCO_Employer_Category, "'", "''") & "'"
            strSql &= ",'" & Replace(strCO_Return_Filed_Us, "'", "''") & "'"
            strSql &= "," & IIf(blnCO_Is_Revised_Return, 1, 0)
            ' A date equal to 1/1/1900 counts as unset. NULL is sent when that happens or when the
            ' return is not revised.
            If blnCO_Is_Revised_Return AndAlso dtCO_Original_Return_Date <> CDate("1/1/1900") Then
                strSql &= ",'" & Format(dtCO_Original_Return_Date, "yyyyMMdd") & "'"
            Else
                strSql &= ",NULL"
            End If
            strSql &= ",'" & Replace(strCO_Original_Ack_No, "'", "''") & "'"
            strSql &= "," & IIf(blnCO_Is_Audit_Applicable, 1, 0)
            ' Uses the same 1/1/1900 rule as the original return date, tied to the
            ' audit-applicable flag.
            If blnCO_Is_Audit_Applicable AndAlso dtCO_Audit_Date <> CDate("1/1/1900") Then
                strSql &= ",'" & Format(dtCO_Audit_Date, "yyyyMMdd") & "'"
            Else
                strSql &= ",NULL"
            End If
            strSql &= ",'" & Replace(strCO_Auditor_Name, "'", "''") & "'"
            strSql &= ",'" & Replace(strCO_Auditor_PAN, "'", "''") & "'"
            strSql &= ",'" & Replace(strCO_Auditor_Membership_No, "'", "''") & "'"
            strSql &= ",'" & Replace(strCO_Representative_Capacity, "'", "''") & "'"
            strSql &= ",'" & Replace(strCO_Representative_Name, "'", "''") & "'"
            strSql &= ",'" & Replace(strCO_Representative_PAN, "'", "''") & "'"
            strSql &= ",'" & Replace(strCO_CA_FirmStatus, "'", "''") & "'"
            strSql &= ",'" & Replace(strCO_CA_FRN, "'", "''") & "'"
            strSql &= ",'" & Replace(strCO_CA_SignName, "'", "''") & "'"
            strSql &= ",'" & Replace(strCO_CA_SignDesig, "'", "''") & "'"
            strSql &= ",'" & Replace(strCO_CA_UDIN, "'", "''") & "'"

            ' The command runs on the transaction's connection. Commit follows only if it
            ' succeeds.
            SqlHelper.ExecuteNonQuery(trn, CommandType.Text, strSql)
            trn.Commit()
            Return True
        Catch ex As Exception
            ' By default the full SQL is logged. This is correct when the failure happened before
            ' the password section was appended, because then intPwStart is still -1 and the
            ' string holds no passwords.
            Dim strLogSql As String = strSql
            If intPwStart >= 0 AndAlso intPwStart <= strSql.Length Then
                If intPwEnd >= intPwStart AndAlso intPwEnd <= strSql.Length Then
                    ' With both offsets valid, the text between them is replaced. Using the
                    ' example above, the log gets characters 0–499, then ",'***','***'", then
                    ' everything from 520 onward.
                    strLogSql = strSql.Substring(0, intPwStart) & ",'***','***'" & strSql.Substring(intPwEnd)
                Else
                    ' If the failure came after intPwStart was set but before intPwEnd was, the
                    ' string is cut at the start of the password section, so no partial password
                    ' is logged.
                    strLogSql = strSql.Substring(0, intPwStart)
                End If
            End If
            FnLogDlError(ex, strLogSql, "clsDataLayer.fnEditCompany")
            ' The rollback runs only if BeginTransaction succeeded. It happens before Finally
            ' closes the connection.
            If trn IsNot Nothing Then trn.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the IT bank accounts procedure for the current company intId. It returns the first
    ''' result table, or an empty DataTable on error or when no table comes back, so callers never
    ''' receive Nothing.
    ''' </summary>
    Public Function fnGetITBankAccounts() As DataTable
        Dim strsql As String = ""
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' intId is concatenated directly as a number, and the procedure is called with its
            ' schema prefix.
            strsql = "EXEC brarevo.Usp_GetITBankAccounts " & intId
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strsql)
        Catch ex As Exception
            ' The exception is logged, and callers still see a failure the same way as a company
            ' with no accounts.
            FnLogDlError(ex, strsql, "clsDataLayer.fnGetITBankAccounts")
            ' Clearing ds sends the flow to the empty-table branch below.
            ds = Nothing
        Finally
            conn.Close()
        End Try
        ' This check also covers a successful call that returns no result sets.
        If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
            Return ds.Tables(0)
        Else : Return New DataTable
        End If
    End Function

#End Region


End Class
