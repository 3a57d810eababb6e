' Inserts one new company record through a single call to the usp_AddNewCompany stored procedure
' and reports whether it succeeded. fnAddNewCompany opens the shared connection if needed and
' starts a transaction. It then joins the company values held in class fields into one positional
' argument list, runs it with ExecuteScalar, stores the result in intId and commits. On any
' exception it logs the statement with the two IT password arguments masked, rolls back and
' returns False. The connection is closed on both paths.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports libDAAB
Imports libMessages
Imports ZXing
Imports ZXing.Common
Imports System.Drawing.Drawing2D

Partial Public Class clsDataLayer
    ''' <summary>
    ''' These four fields are read only by fnAddNewCompany as positional arguments: strName is the
    ''' first argument, strCoDivCode and strCoCommCode sit in the excise block, and strMSMENO
    ''' follows the valid-up-to date. An unset value still reaches the statement as an empty quoted
    ''' string ''.
    ''' </summary>
    Dim strMSMENO As String
    Dim strName As String
    Dim strCoDivCode As String
    Dim strCoCommCode As String

    ''' <summary>
    ''' Returns True only after the commit succeeds; on that path intId holds the scalar value the
    ''' procedure returned.
    ''' </summary>
    Public Function fnAddNewCompany() As Boolean
        Dim tmpTRNS As SqlTransaction, strSQL As String = ""
        Dim bln As Boolean
        Try
            ' The connection is attached to the User database before Open, and only when it is
            ' closed, so a connection that is already open is reused as it is.
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            tmpTRNS = Me.conn.BeginTransaction("Company")
            ' Arguments are positional, so adding, removing or reordering any fragment in this
            ' method must match the procedure's parameter order exactly. Each text value has its
            ' single quotes doubled, so A'B is sent as 'A''B'.
            strSQL = "Execute usp_AddNewCompany '" & Replace(strName, "'", "''") & "', '" & Replace(strShortName, "'", "''") & "', '" & Replace(stradd1, "'", "''") & "', '" & Replace(stradd2, "'", "''") & "', '" & Replace(stradd3, "'", "''") & "', '" & Replace(stradd4, "'", "''") & "', '" & Replace(strCity, "'", "''") & "', '" & Replace(strPinCode, "'", "''") & "', '" & Replace(strState, "'", "''") & "', '" & Replace(strCountry, "'", "''") & "'"
            ' Dates are sent as unseparated yyyyMMdd literals, which SQL Server reads the same
            ' whatever its language setting. When no birth date is flagged, Null is sent in its
            ' place.
            If blnIsBirthDate = True Then
                ' Booleans become 1 or 0 through IIf, and the fragment ends with ", " so the
                ' group-company branch can append its value directly.
                strSQL = strSQL & ",'" & Format(dtpBirtDate, "yyyyMMdd") & "', '" & Replace(strTelephone, "'", "''") & "', '" & Replace(strfax, "'", "''") & "', '" & Replace(stremailid, "'", "''") & "', '" & Replace(strwebsite, "'", "''") & "', '" & Replace(strRemarks, "'", "''") & "', '" & Replace(strPan, "'", "''") & "', '" & Replace(strCircle, "'", "''") & "', " & IIf(blnActive_Status = True, 1, 0) & ", " & IIf(blnLock_Status = True, 1, 0) & ", '" & Format(dtStartDate, "yyyyMMdd") & "', " & IIf(blnGroupCompany = True, 1, 0) & ", "
            Else
                strSQL = strSQL & ",Null,'" & Replace(strTelephone, "'", "''") & "', '" & Replace(strfax, "'", "''") & "', '" & Replace(stremailid, "'", "''") & "', '" & Replace(strwebsite, "'", "''") & "', '" & Replace(strRemarks, "'", "''") & "', '" & Replace(strPan, "'", "''") & "', '" & Replace(strCircle, "'", "''") & "', " & IIf(blnActive_Status = True, 1, 0) & ", " & IIf(blnLock_Status = True, 1, 0) & ", '" & Format(dtStartDate, "yyyyMMdd") & "', " & IIf(blnGroupCompany = True, 1, 0) & ", "
            End If
            ' A group company id of 0 means no group and is sent as Null; otherwise the number is
            ' written inline. Both branches then append the same tail, ending with intImportCoId.
            If intGrpCoId = 0 Then
                strSQL = strSQL & "Null, " & IIf(IsNri = True, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "', '" & Replace(strregaddr, "'", "''") & "','" & Replace(strVATNO, "'", "''") & "','" & Replace(strCSTNO, "'", "''") & "','" & Replace(strauthhead, "'", "''") & "'," & fnSqlNumber(dblauthamt) & ",'" & Replace(strTan, "'", "''") & "','" & Replace(strTDSPerson, "'", "''") & "','" & Replace(strTDSDesig, "'", "''") & "', '" & Replace(strBSRCode, "'", "''") & "'," & intImportCoId.ToString
            Else
                strSQL = strSQL & intGrpCoId & ", " & IIf(IsNri = True, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "', '" & Replace(strregaddr, "'", "''") & "','" & Replace(strVATNO, "'", "''") & "','" & Replace(strCSTNO, "'", "''") & "','" & Replace(strauthhead, "'", "''") & "'," & fnSqlNumber(dblauthamt) & ",'" & Replace(strTan, "'", "''") & "','" & Replace(strTDSPerson, "'", "''") & "','" & Replace(strTDSDesig, "'", "''") & "', '" & Replace(strBSRCode, "'", "''") & "'," & intImportCoId.ToString
            End If
            ' Numeric amounts pass through fnSqlNumber before they are concatenated. The trailing
            ' comma is required because the next line starts with the opening quote of strMfgrsOf.
            strSQL = strSQL & "," & IIf(blnIsExcise = True, 1, 0) & ",'" & Replace(strServiceTaxNo, "'", "''") & "','" & Replace(strCoDivCode, "'", "''") & "','" & Replace(strCoRangeCode, "'", "''") & "','" & Replace(strCoCommCode, "'", "''") & "','" & Replace(strCoAcCode, "'", "''") & "','" & Replace(strCoECessCode, "'", "''") & "','" & Replace(strCoHCessCode, "'", "''") & "','" & Replace(strCoCatgCode, "'", "''") & "'   ,'" & Replace(strEccCodeNo, "'", "''") & "'   ,'" & Replace(strRegn, "'", "''") & "'   ,'" & Replace(strCommissionrate, "'", "''") & "'   ,'" & Replace(strDivisions, "'", "''") & "'   ,'" & Replace(strRangeNo, "'", "''") & "'   ,'" & Replace(strPLACurrent, "'", "''") & "'," & fnSqlNumber(dblRG23II) & ", " & fnSqlNumber(dblRG23IIAddlEx) & ", " & fnSqlNumber(dblRG23IICess) & ", " & fnSqlNumber(dblRG23IIHSECess) & ", " & fnSqlNumber(dblPLAOpBal) & ","
            ' This line ends with an opening quote that is closed after strLogoImg on the next
            ' line, so the two lines must stay together.
            strSQL = strSQL & "'" & Replace(strMfgrsOf, "'", "''") & "','" & Replace(strCo_Place, "'", "''") & "','" & Replace(strSTExempt, "'", "''") & "','" & Replace(strTerms1, "'", "''") & "','" & Replace(strTerms2, "'", "''") & "','" & Replace(strTinNo, "'", "''") & "','"
            strSQL = strSQL & Replace(strLogoImg, "'", "''") & "','" & Replace(strLetterHeadimg, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strServiceAcCode, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strGSTINNo, "'", "''") & "'," & fnSqlNumber(dblGSTPer)
            strSQL = strSQL & ",'" & Replace(strStateCode, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strBankCo1, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strBankCo2, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strBankCo3, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strBankCo4, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strBankCo5, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strLUTNO, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strGstRange, "'", "''") & "'"
            ' The valid-up-to date is sent only when flagged and is otherwise Null.
            If blnIsValidUpTo = True Then
                strSQL = strSQL & ",'" & Format(dtpValidUpTo, "yyyyMMdd") & "'"
            Else
                strSQL = strSQL & ",Null"
            End If
            strSQL = strSQL & ",'" & Replace(strMSMENO, "'", "''") & "'"
            ' When no date of commencement is flagged, the literal 0 is sent rather than Null.
            If blnIsDateOfCommencement = True Then
                strSQL = strSQL & ",'" & Format(dtpDateOfCommencement, "yyyyMMdd") & "'"
            Else
                strSQL = strSQL & ",0"
            End If
            strSQL = strSQL & ",'" & Replace(strGender, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strAadharNo, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strMobileITR, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strFatherName, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strWard, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strResStatus, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strAgeCategoryITR, "'", "''") & "'"
            ' The two IT passwords must stay adjacent and in this exact form, because the catch
            ' block masks them by matching the text ",'login','ais'".
            strSQL = strSQL & ",'" & Replace(strITLoginPW, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strITAISPW, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCO_First_Name, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCO_Middle_Name, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCO_Last_Name, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCO_Employer_Category, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCO_Return_Filed_Us, "'", "''") & "'"
            strSQL = strSQL & "," & IIf(blnCO_Is_Revised_Return = True, 1, 0)
            ' The original return date is sent only when the return is revised and the date is not
            ' the 1/1/1900 placeholder. For example, a revised return whose date was left at
            ' 1/1/1900 sends NULL.
            If blnCO_Is_Revised_Return AndAlso dtCO_Original_Return_Date <> CDate("1/1/1900") Then
                strSQL = strSQL & ",'" & Format(dtCO_Original_Return_Date, "yyyyMMdd") & "'"
            Else
                strSQL = strSQL & ",NULL"
            End If
            strSQL = strSQL & ",'" & Replace(strCO_Original_Ack_No, "'", "''") & "'"
            strSQL = strSQL & "," & IIf(blnCO_Is_Audit_Applicable = True, 1, 0)
            ' The same placeholder rule applies to the audit date, which depends on the
            ' audit-applicable flag.
            If blnCO_Is_Audit_Applicable AndAlso dtCO_Audit_Date <> CDate("1/1/1900") Then
                strSQL = strSQL & ",'" & Format(dtCO_Audit_Date, "yyyyMMdd") & "'"
            Else
                strSQL = strSQL & ",NULL"
            End If
            strSQL = strSQL & ",'" & Replace(strCO_Auditor_Name, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCO_Auditor_PAN, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCO_Auditor_Membership_No, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCO_Representative_Capacity, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCO_Representative_Name, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCO_Representative_PAN, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCO_CA_FirmStatus, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCO_CA_FRN, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCO_CA_SignName, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCO_CA_SignDesig, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCO_CA_UDIN, "'", "''") & "'"
            ' ExecuteScalar runs inside the transaction and returns the first column of the first
            ' row. With Option Strict Off, that value is converted to intId implicitly.
            intId = SqlHelper.ExecuteScalar(tmpTRNS, CommandType.Text, strSQL)
            tmpTRNS.Commit()
            bln = True
        Catch ex As Exception
            ' This rebuilds the password fragment exactly as it was appended and swaps it for
            ' asterisks before logging. If the failure happened before the passwords were
            ' appended, the text is not found and the SQL is logged unchanged.
            Dim strLogSQL As String = Replace(strSQL, ",'" & Replace(strITLoginPW, "'", "''") & "','" & Replace(strITAISPW, "'", "''") & "'", ",'****','****'")
            FnLogDlError(ex, strLogSQL, "clsDataLayer.fnAddNewCompany")
            ' tmpTRNS is still Nothing when attaching or opening the connection fails, so rollback
            ' is attempted only once a transaction exists.
            If tmpTRNS IsNot Nothing Then
                tmpTRNS.Rollback()
            End If
            bln = False
        Finally
            ' The connection is closed even if it was already open on entry, so callers cannot
            ' count on it staying open afterwards.
            Me.conn.Close()
        End Try
        Return bln
    End Function
End Class
