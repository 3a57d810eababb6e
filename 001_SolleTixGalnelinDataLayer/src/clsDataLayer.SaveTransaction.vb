' Posts a daybook voucher and everything attached to it inside one SQL transaction. The records
' are the header from Usp_CallSaveDayBookHdr, its detail lines, an optional system journal for TDS
' lines, policy, dividend and travel-expense rows, outstanding and aging records, and the extra
' journals listed in dtJvDetails. fnSaveTrans reads its input from class fields set by the caller,
' such as intDocID, strTransNo, dtEntryDetails, dtAging and dtJvDetails. It also writes several
' back, including strTransNo, strTransNoJv, intTrhID, StrMsg, strPaidTo and dblAmount. The header
' is saved first because the number it returns keys all later rows; every later statement is a
' text command with string values embedded with their single quotes doubled and numbers formatted
' by fnSqlNumber. The transaction commits only when StrMsg from the most recent header call is
' empty, otherwise it rolls back, and the Finally block closes the connection on every exit from
' the Try.
Imports System.Data.SqlClient
Imports System.Globalization
Imports libDAAB
Imports libMessages.clsMessages
Partial Public Class clsDataLayer
   ' Posting From Daybook 
    Public Function fnSaveTrans() As Boolean
        ' Transaction stays Nothing until BeginTransaction succeeds, and both the Catch block and
        ' the Dispose after the Try test for Nothing. An error while attaching or opening the
        ' connection happens before any transaction exists.
        Dim Transaction As SqlTransaction
        ' intentry is shared in turn by the detail, journal, policy, dividend, travel and aging
        ' loops; z indexes the scan that picks the TDS journal inputs.
        Dim z As Integer
        Dim intentry As Integer
        Dim intRow As Integer
        Dim strQry As String
        Dim strDelQry As String
        ' These hold a row's cess percentage, cess amount and surcharge amount while a non-import
        ' voucher line is built, each defaulting to 0 when the column is DBNull.
        Dim dblCessPer, dblCessAmt, dblTdsSur As Double
        Dim Dsresult As DataSet
        ' strTransNoNP keeps the number the voucher had on entry. strTransNo is later replaced by
        ' the number the header procedure returns, and detail lines are deleted under both numbers
        ' before new ones are written.
        Dim strTransNoNP As String = ""
        Dim cmd As New SqlCommand
        Dim blnRet As Boolean = False
        ' blnTdsExist becomes True only when the TDS journal loop writes at least one IsTds row.
        ' At the end it decides whether system entries for the voucher are removed.
        Dim blnTdsExist As Boolean = False
        ' strDrAc carries each adjustment row's Tr_ID into the aging procedures.
        Dim strDrAc As String
        ' SuppAc and SuppDrCr remember the account and Dr_Cr of the most recent Aging row during
        ' the receipt pass, so the TDS rows that follow it can be paired with that supplier.
        Dim SuppAc As String
        Dim SuppDrCr As String
        ' blnSupplAgingExist is set when any detail row carries Aging = True. Both the TDS
        ' outstanding re-link for receipts and the journal re-link for payments depend on it.
        Dim blnSupplAgingExist As Boolean = False
        Try

            ' fnAttachConnection runs only when the shared connection is closed; any other state
            ' is used as found. The Finally block closes the connection, so the next call normally
            ' finds it closed and attaches again.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' strOrgTransNo is a class-field copy of the incoming number. The outstanding branch
            ' reads it to delete records left under the old number when the save assigns a
            ' different one.
            strOrgTransNo = strTransNo
            ' Every statement below is passed this transaction, so the header, details, journals,
            ' outstanding and aging rows are committed or rolled back together.
            Transaction = conn.BeginTransaction("Daybook Transaction")
            'for bank entry in case there is only cheque no change and transno is same
            If strTransNo <> "" Then
                strTransNoNP = strTransNo
                ' For document types 3 and 4, an existing voucher gets Proc_UspChequeUnUsed for
                ' its number inside the transaction, before the type 3 cheque check below runs.
                If intDocID = 3 Or intDocID = 4 Then
                    ' Single quotes inside string values are doubled before the value is wrapped
                    ' in quotes, so a value such as A'B reaches SQL Server as 'A''B'.
                    strQry = "Proc_UspChequeUnUsed  " & intLoggedCompanyID & ", '" & Replace(strTransNo, "'", "''") & "'"
                    SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                End If
            End If
            ' Runs for type 3 only, after the release step above, with the account, cheque number
            ' and current voucher number. The call is a non-query and nothing it returns is read,
            ' so only an error raised by the procedure stops the save, through the Catch block.
            If intDocID = 3 Then 'bank
                '--Checking the cheque no should not be used twice when we are creating the new cheque 
                strQry = "Proc_UspIsChequeUsed  " & intLoggedCompanyID & ", '" & Replace(strACName, "'", "''") & "','" & Replace(strChequeNo, "'", "''") & "', '" & Replace(strTransNo, "'", "''") & "'"
                SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
            End If
            ' strOldTrans is a local copy of the incoming number. It is compared later against
            ' strTransNo to remove outstanding and system entries left under the old number.
            Dim strOldTrans As String
            strOldTrans = strTransNo
            ' The voucher date goes as yyyyMMdd, a form SQL Server reads the same way under any
            ' language setting. dblAmount goes through fnSqlNumber, so its decimal separator is
            ' always a period.
            strQry = "Execute Usp_CallSaveDayBookHdr '" & Replace(strTransNo, "'", "''") & "', " & intDocID & ", '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(dblAmount) & ", '" & Replace(strbankname, "'", "''") & "', '" & Replace(strPlace, "'", "''") & "', '" & Replace(strChequeNo, "'", "''") & "', "
            ' An empty dtChqDate sends SQL NULL. Any other value must parse with CDate in the
            ' current culture, or the cast throws and the Catch block rolls back.
            If dtChqDate = "" Then
                strQry = strQry & "NULL,"
            Else
                ' The month abbreviation in dd-MMM-yyyy here and at the other dd-MMM-yyyy dates
                ' below uses the invariant culture; the CDate parses use the current culture.
                strQry = strQry & "'" & CDate(dtChqDate).ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture) & "',"
            End If
            If dtChqClDate = "" Then
                strQry = strQry & "NULL,"
            Else
                strQry = strQry & "'" & CDate(dtChqClDate).ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture) & "',"
            End If
            ' Boolean flags are sent as 1 or 0 through IIf. The call is built positionally, so the
            ' order of the appended pieces must match the procedure's parameter list exactly.
            strQry = strQry & "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strPaidTo, "'", "''") & "', " & IIf(blnMemo = True, 1, 0) & ", '" & Replace(strAuditRemark, "'", "''") & "', '" & Replace(strACName, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", " & IIf(blnLock_Status = True, 1, 0) & ", " & IIf(blnIsSystemEntry = True, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "','" & Replace(strGrTransNo, "'", "''") & "'," & IIf(blnACPayeeOnly = False, 0, 1) & ",'" & Replace(strSupportDoc, "'", "''") & "'"
            strQry = strQry & ",'" & Replace(strServiceParty, "'", "''") & "'"

            ' The header procedure answers with one row holding ErrMsg, Result (kept in intTrhID)
            ' and Number. A DBNull Number leaves strTransNo empty, which skips every detail,
            ' journal, policy, dividend and travel step inside the next If. The outstanding, aging
            ' and journal-detail steps further down still run.
            Dsresult = SqlHelper.ExecuteDataset(Transaction, CommandType.Text, strQry)
            StrMsg = Dsresult.Tables(0).Rows(0).Item("ErrMsg").ToString
            intTrhID = Dsresult.Tables(0).Rows(0).Item("Result")
            strTransNo = IIf(IsDBNull(Dsresult.Tables(0).Rows(0).Item("Number")), "", Dsresult.Tables(0).Rows(0).Item("Number"))

            ' Detail lines are removed under both the old and the returned number before being
            ' written again, so re-saving a voucher replaces its lines instead of adding to them.
            ' When the number is unchanged, both deletes target the same voucher.
            If strTransNo <> "" Then
                strQry = "USP_DeletePaymentEntryDtl  '" & Replace(strTransNoNP, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                strQry = "USP_DeletePaymentEntryDtl  '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                'if not from bankentry formtype BP,BR etc
                If dtEntryDetails Is Nothing Then
                    ' With no detail table, a single line is written from the strIm* fields. Fixed
                    ' zeros, blank strings and a NULL follow the company ids in place of the
                    ' values the extended argument list would read from a row.
                    strQry = "Usp_SavePaymentDtl  '" & Replace(strTransNo, "'", "''") & "', '" & Replace(Left(strImDrCr, 1), "'", "''") & "', "
                    strQry = strQry & fnSqlNumber(dblImAmt) & ",'" & Replace(strImAc, "'", "''") & "','" & Replace(strACName, "'", "''") & "','" & Replace(strImNarr, "'", "''") & "',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                    strQry = strQry & ", 0,0,0,0,'','', "

                    strQry = strQry & "Null"
                    strQry = strQry & ",'',0,0,0,0,0,'' "
                    ' This single line is written under the number the header returned, after that
                    ' number's old lines were cleared above.
                    SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                Else
                    Dim dtentry As DataTable
                    dtentry = dtEntryDetails
                    ' Outside import mode each row is visited. For a bank entry every row is
                    ' written here. Otherwise only rows whose IsTDS is False go to the voucher,
                    ' and the TDS rows are written later to the separate system journal.
                    If blnImportPayentry = False Then
                        Dim drPayrow As DataRow
                        ' Rows are visited by index, and each becomes its own Usp_SavePaymentDtl
                        ' call within the transaction.
                        For intentry = 0 To dtentry.Rows.Count - 1

                            If (blnisBankentry = True) Then
                                drPayrow = dtentry.Rows(intentry)
                                strQry = "Usp_SavePaymentDtl  '" & Replace(strTransNo, "'", "''") & "', '" & Replace(Left(drPayrow("Dr_Cr"), 1), "'", "''") & "', "
                                strQry = strQry & fnSqlNumber(drPayrow("Amount")) & ",'" & Replace((drPayrow("Account")), "'", "''") & "','" & Replace(strACName, "'", "''") & "','" & Replace(IIf(IsDBNull(drPayrow.Item("Narration")), "", drPayrow.Item("Narration")), "'", "''") & "','" & Replace((drPayrow("CC_Name")), "'", "''") & "'," & intLoggedCompanyID & "," & intGrpCompanyId & ""

                                ' A detail table with more than 12 columns is taken to carry the
                                ' TDS, challan, cess, surcharge, cheque and tax columns, so the
                                ' extended argument list is read from the row. With 12 or fewer
                                ' columns, fixed empty values are sent instead.
                                If dtEntryDetails.Columns.Count > 12 Then
                                    strQry = strQry & "," & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("Gross_Amt")), 0, drPayrow.Item("Gross_Amt"))) & "," & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("Tds_Per")), 0, drPayrow.Item("Tds_Per"))) & "," & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("Sur_Per")), 0, drPayrow.Item("Sur_Per"))) & "," & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("TDS_Amt")), 0, drPayrow.Item("TDS_Amt")))
                                    strQry = strQry & ",'" & Replace(IIf(IsDBNull(drPayrow.Item("Challan_No")), "", drPayrow.Item("Challan_No")), "'", "''") & "','" & Replace(IIf(IsDBNull(drPayrow.Item("Bank")), "", drPayrow.Item("Bank")), "'", "''") & "',"
                                    ' Challan_Dt is sent as NULL when it is DBNull or an empty
                                    ' string. Otherwise CDate parses it with the current culture
                                    ' and it is rewritten as dd-MMM-yyyy.
                                    If IsDBNull(drPayrow.Item("Challan_Dt")) Then
                                        strQry = strQry & "null,"
                                    ElseIf drPayrow.Item("Challan_Dt") = "" Then
                                        strQry = strQry & "null,"
                                    Else
                                        strQry = strQry & "'" & CDate(drPayrow.Item("Challan_Dt")).ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture) & "',"
                                    End If
                                    If IsDBNull(drPayrow.Item("TDSNature")) Then
                                        strQry = strQry & "null,"
                                    ElseIf drPayrow.Item("TDSNature") = "" Then
                                        strQry = strQry & "null,"
                                    Else
                                        strQry = strQry & "'" & Replace(drPayrow.Item("TDSNature"), "'", "''") & "',"
                                    End If
                                    ' Cess percentage, cess amount and surcharge amount default to
                                    ' 0 for DBNull. The value is then held as a Double and
                                    ' formatted by fnSqlNumber.
                                    If IsDBNull(drPayrow.Item("cess_per")) Then
                                        dblCessPer = 0
                                    ElseIf Not IsDBNull(drPayrow.Item("cess_per")) Then
                                        dblCessPer = drPayrow.Item("cess_per")
                                    Else
                                        dblCessPer = 0
                                    End If
                                    If IsDBNull(drPayrow.Item("Cess_Amt")) Then
                                        dblCessAmt = 0
                                    ElseIf Not IsDBNull(drPayrow.Item("Cess_Amt")) Then
                                        dblCessAmt = drPayrow.Item("Cess_Amt")
                                    Else
                                        dblCessAmt = 0
                                    End If

                                    If IsDBNull(drPayrow.Item("sur_amt")) Then
                                        dblTdsSur = 0
                                    ElseIf Not IsDBNull(drPayrow.Item("sur_amt")) Then
                                        dblTdsSur = drPayrow.Item("sur_amt")
                                    Else
                                        dblTdsSur = 0
                                    End If
                                    ' intDocID is written between the TDS nature and the cess
                                    ' values. The order of the appended pieces is the parameter
                                    ' order of Usp_SavePaymentDtl, so inserting a column here
                                    ' shifts every argument after it.
                                    strQry = strQry & intDocID & "," & fnSqlNumber(dblCessPer) & "," & fnSqlNumber(dblCessAmt) & ","
                                    ' Cheque_No is read per row, with an empty string for DBNull,
                                    ' so each payment line can carry its own cheque number.
                                    strQry = strQry & fnSqlNumber(dblTdsSur) & ",'" & Replace(IIf(IsDBNull(drPayrow.Item("Cheque_No")), "", drPayrow.Item("Cheque_No")), "'", "''") & "',"
                                    'above line for cheque no in payment table
                                    If strMainCC <> "" Then

                                        strQry = strQry & "'" & Replace(strMainCC, "'", "''") & "'"

                                    Else
                                        strQry = strQry & "Null"
                                    End If

                                    If IsDBNull(drPayrow.Item("Tax_Per")) Then
                                        strQry = strQry & ",0"
                                    Else
                                        strQry = strQry & "," & fnSqlNumber(drPayrow.Item("Tax_Per"))
                                    End If
                                    If IsDBNull(drPayrow.Item("Tax_Amt")) Then
                                        strQry = strQry & ",0"
                                    Else
                                        strQry = strQry & "," & fnSqlNumber(drPayrow.Item("Tax_Amt"))
                                    End If

                                Else
                                    strQry = strQry & ", 0,0,0,0,'','', "
                                    strQry = strQry & "Null"
                                    strQry = strQry & ",'',0,0,0,0,0,'' "
                                End If
                                ' One call per bank row, made with whichever argument tail was
                                ' chosen above.
                                SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                                drPayrow = Nothing
                            ElseIf (dtentry.Rows(intentry).Item("IsTDS") = False) Then
                                drPayrow = dtentry.Rows(intentry)

                                strQry = "Usp_SavePaymentDtl  '" & Replace(strTransNo, "'", "''") & "', '" & Replace(Left(drPayrow("Dr_Cr"), 1), "'", "''") & "', "
                                strQry = strQry & fnSqlNumber(drPayrow("Amount")) & ",'" & Replace((drPayrow("Account")), "'", "''") & "','" & Replace(strACName, "'", "''") & "','" & Replace(IIf(IsDBNull(drPayrow.Item("Narration")), "", drPayrow.Item("Narration")), "'", "''") & "','" & Replace((drPayrow("CC_Name")), "'", "''") & "'," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                                If dtEntryDetails.Columns.Count > 12 Then
                                    ' This is the same extended list as the bank branch. Cess
                                    ' percentage and amount pass through dblCessPer and
                                    ' dblCessAmt, while sur_amt is read inline with 0 for DBNull
                                    ' and Cheque_No is read without a DBNull default.
                                    strQry = strQry & "," & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("Gross_Amt")), 0, drPayrow.Item("Gross_Amt"))) & "," & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("Tds_Per")), 0, drPayrow.Item("Tds_Per"))) & "," & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("Sur_Per")), 0, drPayrow.Item("Sur_Per"))) & "," & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("TDS_Amt")), 0, drPayrow.Item("TDS_Amt")))
                                    strQry = strQry & ",'" & Replace(IIf(IsDBNull(drPayrow.Item("Challan_No")), "", drPayrow.Item("Challan_No")), "'", "''") & "','" & Replace(IIf(IsDBNull(drPayrow.Item("Bank")), "", drPayrow.Item("Bank")), "'", "''") & "',"
                                    If IsDBNull(drPayrow.Item("Challan_Dt")) Then
                                        strQry = strQry & "null,"
                                    ElseIf drPayrow.Item("Challan_Dt") = "" Then
                                        strQry = strQry & "null,"
                                    Else
                                        strQry = strQry & "'" & CDate(drPayrow.Item("Challan_Dt")).ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture) & "',"
                                    End If
                                    If IsDBNull(drPayrow.Item("TDSNature")) Then
                                        strQry = strQry & "null,"
                                    ElseIf drPayrow.Item("TDSNature") = "" Then
                                        strQry = strQry & "null,"
                                    Else
                                        strQry = strQry & "'" & Replace(drPayrow.Item("TDSNature"), "'", "''") & "',"
                                    End If

                                    If IsDBNull(drPayrow.Item("cess_per")) Then
                                        dblCessPer = 0
                                    ElseIf Not IsDBNull(drPayrow.Item("cess_per")) Then
                                        dblCessPer = drPayrow.Item("cess_per")
                                    Else
                                        dblCessPer = 0
                                    End If
                                    If IsDBNull(drPayrow.Item("Cess_Amt")) Then
                                        dblCessAmt = 0
                                    ElseIf Not IsDBNull(drPayrow.Item("Cess_Amt")) Then
                                        dblCessAmt = drPayrow.Item("Cess_Amt")
                                    Else
                                        dblCessAmt = 0
                                    End If
                                    strQry = strQry & intDocID & "," & fnSqlNumber(dblCessPer) & "," & fnSqlNumber(dblCessAmt) & ","
                                    strQry = strQry & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("sur_amt")), 0, drPayrow.Item("sur_amt"))) & ",'" & Replace(drPayrow.Item("Cheque_No"), "'", "''") & "',"
                                    'above line for cheque no in payment table
                                    If strMainCC <> "" Then

                                        strQry = strQry & "'" & Replace(strMainCC, "'", "''") & "'"

                                    Else
                                        strQry = strQry & "Null"
                                    End If
                                    If IsDBNull(drPayrow.Item("Tax_Per")) Then
                                        strQry = strQry & ",0"
                                    Else
                                        strQry = strQry & "," & fnSqlNumber(drPayrow.Item("Tax_Per"))
                                    End If
                                    If IsDBNull(drPayrow.Item("Tax_Amt")) Then
                                        strQry = strQry & ",0"
                                    Else
                                        strQry = strQry & "," & fnSqlNumber(drPayrow.Item("Tax_Amt"))
                                    End If
                                    SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                                Else
                                    strQry = strQry & ", 0,0,0,0,'','', "
                                    strQry = strQry & "Null"
                                    ' In the placeholder tail, type 4 sends all zeros after the
                                    ' blank. Any other type puts intDocID in the first numeric
                                    ' slot, so a type 1 voucher sends ,'',1,0,0,0,0,''.
                                    If intDocID = 4 Then
                                        strQry = strQry & ",'',0,0,0,0,0,'' "
                                    Else
                                        strQry = strQry & ",'',"
                                        strQry = strQry & intDocID & ",0,0,0,0,'' "
                                    End If
                                    SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                                End If
                                drPayrow = Nothing
                            End If
                        Next
                    Else
                        ' Import mode writes one line from the strIm* fields. intentry has not
                        ' been advanced on this path, so the extended columns are read from the
                        ' first row of dtentry.
                        Dim drPayrow As DataRow
                        drPayrow = dtentry.Rows(intentry)
                        strQry = "Usp_SavePaymentDtl  '" & Replace(strTransNo, "'", "''") & "', '" & Replace(Left(strImDrCr, 1), "'", "''") & "', "
                        strQry = strQry & fnSqlNumber(dblImAmt) & ",'" & Replace((strImAc), "'", "''") & "','" & Replace(strACName, "'", "''") & "','" & Replace((strImNarr), "'", "''") & "',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                        ' The import line takes its amount, account and narration from the strIm*
                        ' fields but its TDS, challan, cess and cheque values from the row. Unlike
                        ' the loop above, it appends no tax percentage or amount.
                        If dtEntryDetails.Columns.Count > 12 Then
                            strQry = strQry & "," & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("Gross_Amt")), 0, drPayrow.Item("Gross_Amt"))) & "," & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("Tds_Per")), 0, drPayrow.Item("Tds_Per"))) & "," & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("Sur_Per")), 0, drPayrow.Item("Sur_Per"))) & "," & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("TDS_Amt")), 0, drPayrow.Item("TDS_Amt")))
                            strQry = strQry & ",'" & Replace(IIf(IsDBNull(drPayrow.Item("Challan_No")), "", drPayrow.Item("Challan_No")), "'", "''") & "','" & Replace(IIf(IsDBNull(drPayrow.Item("Bank")), "", drPayrow.Item("Bank")), "'", "''") & "',"
                            If IsDBNull(drPayrow.Item("Challan_Dt")) OrElse drPayrow.Item("Challan_Dt") = "" Then
                                strQry = strQry & "null,"
                            Else
                                strQry = strQry & "'" & CDate(drPayrow.Item("Challan_Dt")).ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture) & "',"
                            End If
                            If IsDBNull(drPayrow.Item("TDSNature")) Then
                                strQry = strQry & "null,"
                            ElseIf drPayrow.Item("TDSNature") = "" Then
                                strQry = strQry & "null,"
                            Else
                                strQry = strQry & "'" & Replace(drPayrow.Item("TDSNature"), "'", "''") & "',"
                            End If
                            strQry = strQry & intDocID & "," & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("cess_per")), 0, drPayrow.Item("cess_per"))) & "," & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("Cess_Amt")), 0, drPayrow.Item("Cess_Amt"))) & ","
                            strQry = strQry & fnSqlNumber(IIf(IsDBNull(drPayrow.Item("sur_amt")), 0, drPayrow.Item("sur_amt"))) & ",'" & Replace(drPayrow.Item("Cheque_No"), "'", "''") & "',"
                            If strMainCC <> "" Then

                                strQry = strQry & "'" & Replace(strMainCC, "'", "''") & "'"

                            Else
                                strQry = strQry & "Null"
                            End If
                        Else
                            strQry = strQry & ", 0,0,0,0,'','', "
                            strQry = strQry & "Null"
                            strQry = strQry & ",'',0,0,0,0,0,'' "
                        End If
                        drPayrow = Nothing
                        SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                    End If
                    dtentry = Nothing
                End If

                ' An imported voucher whose account is DIVIDEND, in any letter case, also gets
                ' Usp_InsertDivAccInDayBook_DivFromAccMaster for its number.
                If blnImportPayentry = True And UCase(strImAc) = "DIVIDEND" Then
                    strQry = "Execute Usp_InsertDivAccInDayBook_DivFromAccMaster '" & Replace(strTransNo, "'", "''") & "', " & intLoggedCompanyID & "," & intGrpCompanyId & ""
                    SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                End If
                Dim strPaidtoForJV As String = ""
                Dim drTDSrow As DataTable
                Dim dblTds As Double
                ' Scans the detail rows to pick the TDS journal inputs, ignoring rows whose IsTds
                ' is DBNull. Later rows overwrite earlier ones: the last TDS row sets dblTds and
                ' strPaidtoForJV, and the last non-TDS row sets strPaidTo. Example: rows A (not
                ' TDS), T (TDS, 500) and B (not TDS) leave strPaidTo as B's account, dblTds as 500
                ' and strPaidtoForJV as T's account.
                If Not dtEntryDetails Is Nothing Then
                    If dtEntryDetails.Rows.Count >= 1 Then
                        drTDSrow = dtEntryDetails
                        For z = 0 To drTDSrow.Rows.Count - 1
                            If Not (IsDBNull(drTDSrow.Rows(z).Item("IsTds"))) Then
                                If drTDSrow.Rows(z).Item("IsTds") = True Then
                                    dblTds = drTDSrow.Rows(z).Item("Amount")
                                    strPaidtoForJV = drTDSrow.Rows(z).Item("Account")

                                Else
                                    ' strPaidTo is a class field. This overwrite therefore also
                                    ' changes the party written into the TDS journal header, the
                                    ' default for strAcNameforJv, and the journals built from
                                    ' dtJvDetails.
                                    strPaidTo = drTDSrow.Rows(z).Item("Account")

                                End If
                            End If
                        Next
                        drTDSrow = Nothing
                    End If
                End If


                ' A bank entry gets no TDS journal, so a journal already recorded in strTransNoJv
                ' is deleted through Usp_DeleteTrans. The dataset it returns is not read.
                If blnisBankentry = True Then
                    If strTransNoJv <> "" Then
                        strQry = "Execute Usp_DeleteTrans '" & Replace(strTransNoJv, "'", "''") & "'," & intLoggedCompanyID
                        Dsresult = SqlHelper.ExecuteDataset(Transaction, CommandType.Text, strQry)
                    End If
                End If
                Dim drJvForTds As DataTable
                Dim drjvrow As DataRow
                ' The TDS journal is written only for vouchers that are neither imported nor bank
                ' entries. Its header is always saved on this path, with dblTds as the amount,
                ' which stays 0 when no row is flagged IsTds.
                If blnImportPayentry = False Then
                    If blnisBankentry = False Then

                        ' intDocID and blnIsSystemEntry are class fields. intDocID reads 7 while
                        ' the TDS journal is written and is set back to the voucher's own type
                        ' after it; blnIsSystemEntry stays True for the rest of the call.
                        Dim intVoucherDocID As Integer = intDocID
                        intDocID = 7
                        blnIsSystemEntry = True
                        ' strTransNoJv is the journal's current number, empty for a new journal.
                        ' The header procedure returns the number to keep in it, read back at the
                        ' end of this block.
                        strQry = "Execute Usp_CallSaveDayBookHdr '" & Replace(strTransNoJv, "'", "''") & "', " & intDocID & ", '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(dblTds) & ", '" & Replace(strbankname, "'", "''") & "', '" & Replace(strPlace, "'", "''") & "', '" & Replace(strChequeNo, "'", "''") & "', "
                        If dtChqDate = "" Then
                            strQry = strQry & "NULL,"
                        Else
                            strQry = strQry & "'" & CDate(dtChqDate).ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture) & "',"
                        End If
                        If dtChqClDate = "" Then
                            strQry = strQry & "NULL,"
                        Else
                            strQry = strQry & "'" & CDate(dtChqClDate).ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture) & "',"
                        End If

                        'If cc then take transno=strgrtransno
                        If strGrTransNo <> "" Then
                            strTransNo = strGrTransNo
                        End If
                        ' Any form type other than J names strPaidTo as the journal's account. J
                        ' uses strAcNameforJv, which falls back to strPaidTo when empty and keeps
                        ' that value in the field afterwards.
                        If strFormType <> "J" Then
                            strQry = strQry & "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strPaidtoForJV, "'", "''") & "', " & IIf(blnMemo = True, 1, 0) & ", '" & Replace(strAuditRemark, "'", "''") & "', '" & Replace(strPaidTo, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", " & IIf(blnLock_Status = True, 1, 0) & ", " & IIf(blnIsSystemEntry = True, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "'," & IIf(blnACPayeeOnly = False, 0, 1) & ",'" & Replace(strSupportDoc, "'", "''") & "' "
                        Else
                            If strAcNameforJv = "" Then
                                strAcNameforJv = strPaidTo
                            End If

                            strQry = strQry & "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strPaidtoForJV, "'", "''") & "', " & IIf(blnMemo = True, 1, 0) & ", '" & Replace(strAuditRemark, "'", "''") & "', '" & Replace(strAcNameforJv, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", " & IIf(blnLock_Status = True, 1, 0) & ", " & IIf(blnIsSystemEntry = True, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "'," & IIf(blnACPayeeOnly = False, 0, 1) & ",'" & Replace(strSupportDoc, "'", "''") & "' "
                        End If

                        strQry = strQry & ",'" & Replace(strServiceParty, "'", "''") & "'"
                        ' StrMsg and intTrhID now hold the journal header's result. StrMsg is what
                        ' the commit test at the end reads, unless a later header call replaces
                        ' it.
                        Dsresult = SqlHelper.ExecuteDataset(Transaction, CommandType.Text, strQry)
                        StrMsg = Dsresult.Tables(0).Rows(0).Item("ErrMsg").ToString
                        intTrhID = Dsresult.Tables(0).Rows(0).Item("Result")
                        strTransNoJv = IIf(IsDBNull(Dsresult.Tables(0).Rows(0).Item("Number")), "", Dsresult.Tables(0).Rows(0).Item("Number"))
                        ' The journal's old lines are removed first. Then each IsTds row is
                        ' written under the journal number, and every row written sets
                        ' blnTdsExist.
                        If strTransNoJv <> "" Then
                            strQry = "USP_DeletePaymentEntryDtl  '" & Replace(strTransNoJv, "'", "''") & "'," & intLoggedCompanyID
                            SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                            drJvForTds = dtEntryDetails
                            If blnImportPayentry = False Then
                                For intentry = 0 To drJvForTds.Rows.Count - 1
                                    If drJvForTds.Rows(intentry).Item("IsTds") = True Then
                                        blnTdsExist = True
                                        drjvrow = drJvForTds.Rows(intentry)
                                        strQry = "Usp_SavePaymentDtl  '" & Replace(strTransNoJv, "'", "''") & "', '" & Replace(Left(drjvrow("Dr_Cr"), 1), "'", "''") & "', "
                                        ' The account name sent with each journal line follows the
                                        ' same form-type rule as the journal header: strPaidTo, or
                                        ' strAcNameforJv for form type J.
                                        If strFormType <> "J" Then
                                            strQry = strQry & fnSqlNumber(drjvrow("Amount")) & ",'" & Replace((drjvrow("Account")), "'", "''") & "','" & Replace(strPaidTo, "'", "''") & "','" & Replace(IIf(IsDBNull(drjvrow.Item("Narration")), "", drjvrow.Item("Narration")), "'", "''") & "','" & Replace((drjvrow("CC_Name")), "'", "''") & "'," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                                        Else
                                            strQry = strQry & fnSqlNumber(drjvrow("Amount")) & ",'" & Replace((drjvrow("Account")), "'", "''") & "','" & Replace(strAcNameforJv, "'", "''") & "','" & Replace(IIf(IsDBNull(drjvrow.Item("Narration")), "", drjvrow.Item("Narration")), "'", "''") & "','" & Replace((drjvrow("CC_Name")), "'", "''") & "'," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                                        End If

                                        If dtEntryDetails.Columns.Count > 12 Then
                                            strQry = strQry & "," & fnSqlNumber(IIf(IsDBNull(drjvrow.Item("Gross_Amt")), 0, drjvrow.Item("Gross_Amt"))) & "," & fnSqlNumber(IIf(IsDBNull(drjvrow.Item("Tds_Per")), 0, drjvrow.Item("Tds_Per"))) & "," & fnSqlNumber(IIf(IsDBNull(drjvrow.Item("Sur_Per")), 0, drjvrow.Item("Sur_Per"))) & "," & fnSqlNumber(IIf(IsDBNull(drjvrow.Item("TDS_Amt")), 0, drjvrow.Item("TDS_Amt")))
                                            strQry = strQry & ",'" & Replace(IIf(IsDBNull(drjvrow.Item("Challan_No")), "", drjvrow.Item("Challan_No")), "'", "''") & "','" & Replace(IIf(IsDBNull(drjvrow.Item("Bank")), "", drjvrow.Item("Bank")), "'", "''") & "',"
                                            If IsDBNull(drjvrow.Item("Challan_Dt")) OrElse drjvrow.Item("Challan_Dt") = "" Then
                                                strQry = strQry & "null,"
                                            Else
                                                strQry = strQry & "'" & CDate(drjvrow.Item("Challan_Dt")).ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture) & "',"
                                            End If
                                            If IsDBNull(drjvrow.Item("TDSNature")) Then
                                                strQry = strQry & "null,"
                                            ElseIf drjvrow.Item("TDSNature") = "" Then
                                                strQry = strQry & "null,"
                                            Else
                                                strQry = strQry & "'" & Replace(drjvrow.Item("TDSNature"), "'", "''") & "',"
                                            End If

                                            ' intDocID still reads 7 at this point, so journal
                                            ' lines carry the journal's document type in this
                                            ' position.
                                            strQry = strQry & intDocID & "," & fnSqlNumber(IIf(IsDBNull(drjvrow.Item("cess_per")), 0, drjvrow.Item("cess_per"))) & "," & fnSqlNumber(IIf(IsDBNull(drjvrow.Item("Cess_Amt")), 0, drjvrow.Item("Cess_Amt"))) & ","
                                            strQry = strQry & fnSqlNumber(IIf(IsDBNull(drjvrow.Item("sur_amt")), 0, drjvrow.Item("sur_amt"))) & ",'" & Replace(drjvrow.Item("Cheque_No"), "'", "''") & "',"
                                            If strMainCC <> "" Then
                                                strQry = strQry & "'" & Replace(strMainCC, "'", "''") & "'"
                                            Else
                                                strQry = strQry & "Null"
                                            End If
                                            If IsDBNull(drjvrow.Item("Tax_Per")) Then
                                                strQry = strQry & ",0"
                                            Else
                                                strQry = strQry & "," & fnSqlNumber(drjvrow.Item("Tax_Per"))
                                            End If
                                            If IsDBNull(drjvrow.Item("Tax_Amt")) Then
                                                strQry = strQry & ",0"
                                            Else
                                                strQry = strQry & "," & fnSqlNumber(drjvrow.Item("Tax_Amt"))
                                            End If
                                        Else
                                            strQry = strQry & ", 0,0,0,0,'','', "
                                            strQry = strQry & "Null"

                                            If intDocID = 4 Then
                                                strQry = strQry & ",'',0,0,0,0,0,'' "
                                            Else
                                                strQry = strQry & ",'',"
                                                strQry = strQry & intDocID & ",0,0,0,0,'' "
                                            End If
                                        End If


                                        SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                                        drjvrow = Nothing
                                    End If
                                Next
                            Else
                                Dim drJvForTdsImport As DataRow
                                drJvForTdsImport = drJvForTds.Rows(0)
                                strQry = "Usp_SavePaymentDtl  '" & Replace(strTransNoJv, "'", "''") & "', '" & Replace(Left(strImDrCr, 1), "'", "''") & "', "
                                strQry = strQry & fnSqlNumber(dblImAmt) & ",'" & Replace((strImAc), "'", "''") & "','" & Replace(strACName, "'", "''") & "','" & Replace((strImNarr), "'", "''") & "',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                                If dtEntryDetails.Columns.Count > 12 Then
                                    strQry = strQry & "," & fnSqlNumber(IIf(IsDBNull(drJvForTdsImport.Item("Gross_Amt")), 0, drJvForTdsImport.Item("Gross_Amt"))) & "," & fnSqlNumber(IIf(IsDBNull(drJvForTdsImport.Item("Tds_Per")), 0, drJvForTdsImport.Item("Tds_Per"))) & "," & fnSqlNumber(IIf(IsDBNull(drJvForTdsImport.Item("Sur_Per")), 0, drJvForTdsImport.Item("Sur_Per"))) & "," & fnSqlNumber(IIf(IsDBNull(drJvForTdsImport.Item("TDS_Amt")), 0, drJvForTdsImport.Item("TDS_Amt")))
                                    strQry = strQry & ",'" & Replace(IIf(IsDBNull(drJvForTdsImport.Item("Challan_No")), "", drJvForTdsImport.Item("Challan_No")), "'", "''") & "','" & Replace(IIf(IsDBNull(drJvForTdsImport.Item("Bank")), "", drJvForTdsImport.Item("Bank")), "'", "''") & "',"
                                    If IsDBNull(drJvForTdsImport.Item("Challan_Dt")) OrElse drJvForTdsImport.Item("Challan_Dt") = "" Then
                                        strQry = strQry & "null,"
                                    Else
                                        strQry = strQry & "'" & CDate(drJvForTdsImport.Item("Challan_Dt")).ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture) & "',"
                                    End If

                                    'Added for Importing PaymentEntry 
                                    If IsDBNull(drJvForTdsImport.Item("TDSNature")) Then
                                        strQry = strQry & "null,"
                                    ElseIf drJvForTdsImport.Item("TDSNature") = "" Then
                                        strQry = strQry & "null,"
                                    Else
                                        strQry = strQry & "'" & Replace(drJvForTdsImport.Item("TDSNature"), "'", "''") & "',"
                                    End If
                                    strQry = strQry & intDocID & "," & fnSqlNumber(IIf(IsDBNull(drJvForTdsImport.Item("cess_per")), 0, drJvForTdsImport.Item("cess_per"))) & "," & fnSqlNumber(IIf(IsDBNull(drJvForTdsImport.Item("Cess_Amt")), 0, drJvForTdsImport.Item("Cess_Amt"))) & ","
                                    strQry = strQry & fnSqlNumber(IIf(IsDBNull(drJvForTdsImport.Item("sur_amt")), 0, drJvForTdsImport.Item("sur_amt"))) & ",'" & Replace(drJvForTdsImport.Item("Cheque_No"), "'", "''") & "',"
                                    If strMainCC <> "" Then
                                        strQry = strQry & "'" & Replace(strMainCC, "'", "''") & "'"

                                    Else
                                        strQry = strQry & "Null"
                                    End If
                                    If IsDBNull(drJvForTdsImport.Item("Tax_Per")) Then
                                        strQry = strQry & ",0"
                                    Else
                                        strQry = strQry & "," & fnSqlNumber(drJvForTdsImport.Item("Tax_Per"))
                                    End If
                                    If IsDBNull(drJvForTdsImport.Item("Tax_Amt")) Then
                                        strQry = strQry & ",0"
                                    Else
                                        strQry = strQry & "," & fnSqlNumber(drJvForTdsImport.Item("Tax_Amt"))
                                    End If
                                Else
                                    strQry = strQry & ", 0,0,0,0,'','', "
                                    strQry = strQry & "Null"
                                    strQry = strQry & ",'',0,0,0,0,0,'' "
                                End If
                                drJvForTdsImport = Nothing
                                SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                            End If
                            drJvForTds = Nothing
                        End If
                        ' Restores the voucher's document type, so the outstanding, professional
                        ' and journal-detail steps below see the original value.
                        intDocID = intVoucherDocID
                    End If
                End If

                ' Each policy row is saved under the current voucher number with its name, number,
                ' amount, remarks and the strDC field. A Nothing table skips the step.
                Dim drpolicy As DataTable
                drpolicy = dtPolicyentry
                If Not dtPolicyentry Is Nothing Then

                    Dim drpolicyrow As DataRow
                    For intentry = 0 To drpolicy.Rows.Count - 1
                        drpolicyrow = drpolicy.Rows(intentry)
                        ' PolicyName, PolicyNo and Remarks are quoted after doubling their quotes,
                        ' and Amount goes through fnSqlNumber, so Amount must hold a number.
                        strQry = " Usp_SavePolicyInDayBookPol '" & Replace(drpolicyrow.Item("PolicyName"), "'", "''") & "','" & Replace(drpolicyrow.Item("PolicyNo"), "'", "''") & "','" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & "," & intGrpCompanyId & ", "
                        strQry = strQry & fnSqlNumber(drpolicyrow.Item("Amount")) & ", '" & Replace((drpolicyrow.Item("Remarks")), "'", "''") & "' , '" & Replace(strDC, "'", "''") & "'"
                        SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                        drpolicyrow = Nothing
                    Next
                End If
                drpolicy = Nothing

                Dim saveDiv As DataTable
                saveDiv = dtDividend
                Dim CC_Name1, scrip, Challan_No1 As String

                ' For dividend rows, the TDS flag argument is 1 for bank entries and 0 otherwise,
                ' the same for every row.
                If Not dtDividend Is Nothing Then
                    Dim Tdsac As String = "null"
                    Dim blnTds As Integer

                    If blnisBankentry = True Then
                        blnTds = 1
                    Else
                        blnTds = 0
                    End If

                    Dim drsaveDivrow As DataRow
                    For intentry = 0 To saveDiv.Rows.Count - 1
                        drsaveDivrow = saveDiv.Rows(intentry)

                        ' A blank or DBNull Script becomes the marker text NULL. It is written
                        ' unquoted below, so the procedure receives SQL NULL rather than a string.
                        If IsDBNull(drsaveDivrow.Item("Script")) Then
                            scrip = "NULL"
                        ElseIf drsaveDivrow.Item("Script") = "" Then
                            scrip = "NULL"
                        ElseIf Not IsDBNull(drsaveDivrow.Item("Script")) Then
                            scrip = drsaveDivrow.Item("Script")
                        Else
                            scrip = "NULL"
                        End If

                        ' OrElse stops before a DBNull is compared with an empty string. WNo is
                        ' sent as the challan number and LF as the cost centre name, both blank
                        ' when missing.
                        If IsDBNull(drsaveDivrow.Item("WNo")) OrElse drsaveDivrow.Item("WNo") = "" Then
                            Challan_No1 = ""
                        ElseIf Not IsDBNull(drsaveDivrow.Item("WNo")) Then
                            Challan_No1 = drsaveDivrow.Item("WNo")
                        Else
                            Challan_No1 = ""
                        End If

                        If IsDBNull(drsaveDivrow.Item("LF")) OrElse drsaveDivrow.Item("LF") = "" Then
                            CC_Name1 = ""
                        ElseIf Not IsDBNull(drsaveDivrow.Item("LF")) Then
                            CC_Name1 = drsaveDivrow.Item("LF")
                        Else
                            CC_Name1 = ""
                        End If

                        If scrip = "NULL" Then
                            ' The two branches differ only in how scrip is written: bare NULL, or
                            ' a quoted name with its quotes doubled.
                            strQry = " Usp_SaveDividend " & scrip & "," & fnSqlNumber(drsaveDivrow.Item("Nos")) & "," & fnSqlNumber(drsaveDivrow.Item("Gross")) & "," & fnSqlNumber(drsaveDivrow.Item("TDS")) & ",'" & Replace(Challan_No1, "'", "''") & "','" & Replace(CC_Name1, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ", " & intGrpCompanyId & ","
                        Else
                            strQry = " Usp_SaveDividend '" & Replace(scrip, "'", "''") & "'," & fnSqlNumber(drsaveDivrow.Item("Nos")) & "," & fnSqlNumber(drsaveDivrow.Item("Gross")) & "," & fnSqlNumber(drsaveDivrow.Item("TDS")) & ",'" & Replace(Challan_No1, "'", "''") & "','" & Replace(CC_Name1, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ", " & intGrpCompanyId & ","
                        End If
                        ' A missing or blank TdsAc sends the Tdsac default. Otherwise the row's
                        ' account is sent, followed by the TDS flag.
                        If IsDBNull(drsaveDivrow.Item("TdsAc")) OrElse drsaveDivrow.Item("TdsAc") = "" Then
                            strQry = strQry & "'" & Replace(Tdsac, "'", "") & "'," & blnTds & ""
                        Else
                            strQry = strQry & "'" & Replace(drsaveDivrow.Item("TdsAc"), "'", "''") & "'," & blnTds & ""
                        End If
                        ' Tax percentage and amount default to 0 for DBNull, as on the payment
                        ' lines.
                        strQry = strQry & "," & fnSqlNumber(IIf(IsDBNull(drsaveDivrow.Item("Tax_Per")), 0, drsaveDivrow.Item("Tax_Per"))) & "," & fnSqlNumber(IIf(IsDBNull(drsaveDivrow.Item("Tax_Amt")), 0, drsaveDivrow.Item("Tax_Amt")))
                        SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                        drsaveDivrow = Nothing
                    Next
                End If
                saveDiv = Nothing

                Dim savetrvexp As DataTable
                savetrvexp = dtTrvExp
                Dim drsavetrvexp As DataRow
                ' Each travel-expense row is saved against the current voucher number. The Date
                ' column passes through CDate and is written unquoted as an eight-digit yyyyMMdd
                ' value. The amount columns go through fnSqlNumber, so none of them may be DBNull.
                If Not dtTrvExp Is Nothing Then
                    For intentry = 0 To savetrvexp.Rows.Count - 1
                        drsavetrvexp = savetrvexp.Rows(intentry)
                        strQry = " Usp_SaveTrvExp " & Format(CDate(drsavetrvexp.Item("Date")), "yyyyMMdd") & ",'" & Replace(drsavetrvexp.Item("Person"), "'", "''") & "','" & Replace(drsavetrvexp.Item("Place"), "'", "''") & "'," & fnSqlNumber(drsavetrvexp.Item("No_Days")) & "," & fnSqlNumber(drsavetrvexp.Item("AIR_FARE")) & "," & fnSqlNumber(drsavetrvexp.Item("TRAIN_TAXI")) & "," & fnSqlNumber(drsavetrvexp.Item("HOTEL")) & "," & fnSqlNumber(drsavetrvexp.Item("CONV_MISC")) & ",'" & Replace(drsavetrvexp.Item("Client"), "'", "''") & "','" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ", " & intGrpCompanyId & ""
                        SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                        drsavetrvexp = Nothing
                    Next
                End If
                savetrvexp = Nothing

            End If

            ' Expense and Labour forms rebuild their outstanding records in four steps. The old
            ' number is deleted if the voucher was renumbered, then the current number is deleted.
            ' The main party from strACName is inserted, then a detail record is added for each
            ' row flagged Aging. This branch reads dtEntryDetails without a Nothing check, so the
            ' table must be set for these forms.
            If strFormType = "Expense" Or strFormType = "Labour" Then
                If strOldTrans <> "" Then
                    ' The old number is cleared only when it differs from the current one, because
                    ' the next delete already covers the current number.
                    If strOldTrans <> strTransNo Then
                        strDelQry = "Usp_DelOs '" & Replace(strOldTrans, "'", "''") & "', " & intLoggedCompanyID
                        SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strDelQry)
                    End If
                End If
                strDelQry = "Usp_DelOs '" & Replace(strTransNo, "'", "''") & "', " & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strDelQry)
                ' The main party's outstanding record is recreated under intDocID, which by now
                ' holds the voucher's own type.
                strQry = "Execute usp_insertOS " & intDocID & ", '" & Replace(strTransNo, "'", "''") & "', '" & Replace(strACName, "'", "''") & "', " & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                For intRow = 0 To dtEntryDetails.Rows.Count - 1
                    If dtEntryDetails.Rows(intRow).Item("Aging") = True Then
                        Dim drOsRow As DataRow
                        drOsRow = dtEntryDetails.Rows(intRow)
                        ' DB_PrevDrCr goes through ToString, so a DBNull value becomes an empty
                        ' string.
                        strQry = "Execute usp_insertOSDBookDtl " & intDocID & ", '" & Replace(strTransNo, "'", "''") & "', '" & Replace(drOsRow("Account"), "'", "''") & "','" & Replace(drOsRow("DB_PrevDrCr").ToString, "'", "''") & "', " & intLoggedCompanyID
                        SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                        drOsRow = Nothing
                    End If
                Next

            Else
                ' Other form types rebuild outstanding records only when a detail table exists.
                ' The main party is added only when blnIsAllowAgingMainParty is set.
                Dim intEntryDloop As Integer = 0
                If Not dtEntryDetails Is Nothing Then
                    If strOrgTransNo <> "" Then
                        If strTransNo <> strOrgTransNo Then
                            strDelQry = "Usp_DelOs '" & Replace(strOrgTransNo, "'", "''") & "', " & intLoggedCompanyID
                            SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strDelQry)
                        End If
                    End If
                    strDelQry = "Usp_DelOs '" & Replace(strTransNo, "'", "''") & "', " & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strDelQry)
                    If blnIsAllowAgingMainParty = True Then
                        strQry = "Execute usp_insertOS " & intDocID & ", '" & Replace(strTransNo, "'", "''") & "', '" & Replace(strACName, "'", "''") & "', " & intLoggedCompanyID
                        SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                    End If
                    ' Each Aging row gets its own outstanding record, followed by
                    ' USP_UpdateOSforNetandServTax for the same number and account. Every row
                    ' receives the same dblRNetAmt, dblRServTax, dblRCess and dblRKKCess split, so
                    ' two aging rows get identical figures.
                    For intEntryDloop = 0 To dtEntryDetails.Rows.Count - 1
                        If Not (IsDBNull(dtEntryDetails.Rows(intEntryDloop).Item("Aging"))) Then
                            If dtEntryDetails.Rows(intEntryDloop).Item("Aging") = True Then
                                blnSupplAgingExist = True
                                With dtEntryDetails.Rows(intEntryDloop)

                                    strQry = "Execute usp_insertOS " & intDocID & ", '" & Replace(strTransNo, "'", "''") & "', '" & Replace(.Item("Account"), "'", "''") & "', " & intLoggedCompanyID
                                    SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                                    strQry = "Execute USP_UpdateOSforNetandServTax " & intDocID & ", '" & Replace(strTransNo, "'", "''") & "', '" & Replace(.Item("Account"), "'", "''") & "', " & intLoggedCompanyID & "," & fnSqlNumber(dblRNetAmt) & "," & fnSqlNumber(dblRServTax) & "," & fnSqlNumber(dblRCess) & "," & fnSqlNumber(dblRKKCess)
                                    SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                                End With
                            End If

                        End If
                    Next
                    ' This second pass handles receipts (CR, BR, PR) that are not bank entries,
                    ' tying each TDS row to the most recent Aging row above it. Example: rows S
                    ' (Aging, supplier, Dr_Cr C) then T (IsTDS) delete the journal's outstanding
                    ' record and rebuild it through USP_InsertOS_TDSJV with S's account and C.
                    If blnSupplAgingExist = True Then
                        For intEntryDloop = 0 To dtEntryDetails.Rows.Count - 1
                            If Not (IsDBNull(dtEntryDetails.Rows(intEntryDloop).Item("Aging"))) Then
                                If dtEntryDetails.Rows(intEntryDloop).Item("Aging") = True Then
                                    SuppAc = dtEntryDetails.Rows(intEntryDloop).Item("Account")
                                    SuppDrCr = dtEntryDetails.Rows(intEntryDloop).Item("Dr_Cr")
                                Else
                                    ' ToUpper makes the form-type test case-insensitive. Bank
                                    ' entries are excluded even for BR.
                                    If (strFormType.ToUpper = "CR" Or strFormType.ToUpper = "BR" Or strFormType.ToUpper = "PR") And blnisBankentry = False Then
                                        If dtEntryDetails.Rows(intEntryDloop).Item("IsTDS") = True Then

                                            ' Only an Aging row fills SuppAc. Before one is seen
                                            ' it is Nothing, which VB compares equal to an empty
                                            ' string, so a TDS row placed above every Aging row
                                            ' does nothing.
                                            If SuppAc <> "" Then
                                                strDelQry = "Usp_DelOs '" & Replace(strTransNoJv, "'", "''") & "', " & intLoggedCompanyID
                                                SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strDelQry)
                                                Dim dtbExpenseTdsTrans As DataRow
                                                dtbExpenseTdsTrans = dtEntryDetails.Rows(intEntryDloop)
                                                strQry = "Execute USP_InsertOS_TDSJV " & intDocID & ",'" & Replace(SuppDrCr, "'", "''") & "','" & Replace(strTransNoJv, "'", "''") & "', '" & Replace(SuppAc, "'", "''") & "', " & intLoggedCompanyID
                                                SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                If (strFormType.ToUpper = "CR" Or strFormType.ToUpper = "BR" Or strFormType.ToUpper = "PR") And blnisBankentry = False Then
                                    If dtEntryDetails.Rows(intEntryDloop).Item("IsTDS") = True Then

                                        If SuppAc <> "" Then
                                            strDelQry = "Usp_DelOs '" & Replace(strTransNoJv, "'", "''") & "', " & intLoggedCompanyID
                                            SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strDelQry)
                                            Dim dtbExpenseTdsTrans As DataRow
                                            dtbExpenseTdsTrans = dtEntryDetails.Rows(intEntryDloop)
                                            strQry = "Execute USP_InsertOS_TDSJV " & intDocID & ",'" & Replace(SuppDrCr, "'", "''") & "','" & Replace(strTransNoJv, "'", "''") & "', '" & Replace(SuppAc, "'", "''") & "', " & intLoggedCompanyID
                                            SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If


                End If
            End If
            ' The voucher's outstanding and invoice records are replaced only when all four
            ' conditions hold: strCompany is PROF, the document type is 1, 3 or 5, dblProfNetAmt
            ' is positive, and the first detail row is not flagged Aging. Rows(0) is read without
            ' a count check, so the detail table must have a row.
            If strCompany = "PROF" Then
                If (intDocID = 3) Or (intDocID = 1) Or (intDocID = 5) Then
                    If (dblProfNetAmt > 0) Then
                        If dtEntryDetails.Rows(0).Item("Aging") = False Then
                            ' Existing outstanding and invoice rows for the voucher number are
                            ' deleted first, so re-saving replaces them.
                            strDelQry = "Usp_DelOs '" & Replace(strTransNo, "'", "''") & "', " & intLoggedCompanyID
                            SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strDelQry)
                            strDelQry = "Usp_DelInvoiceForProf  '" & Replace(strTransNo, "'", "''") & "', " & intLoggedCompanyID
                            SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strDelQry)
                            Dim drProfSuppl As DataRow
                            drProfSuppl = dtEntryDetails.Rows(0)
                            ' The first row's account is the party, with 'D' and the whole
                            ' dblAmount. The professional net, service tax, cess and KK cess
                            ' figures go to both this call and the invoice call below.
                            strQry = "Execute USP_InsertOSForProf  '" & Replace(strTransNo, "'", "''") & "', '" & Replace(drProfSuppl.Item("Account"), "'", "''") & "','D'," & fnSqlNumber(dblAmount) & " ,0," & intLoggedCompanyID & "," & fnSqlNumber(dblProfNetAmt) & "," & fnSqlNumber(dblProfServTax) & "," & fnSqlNumber(dblProfCess) & "," & fnSqlNumber(dblProfKKCess)
                            SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                            strQry = "Execute USP_InsertinDaybookinvoiceProf  '" & Replace(strTransNo, "'", "''") & "', " & intLoggedCompanyID & "," & fnSqlNumber(dblProfNetAmt) & "," & fnSqlNumber(dblProfServTax) & "," & fnSqlNumber(dblProfCess) & ",'" & Replace(drProfSuppl.Item("Account"), "'", "''") & "','0001'," & fnSqlNumber(dblProfKKCess)
                            SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                            drProfSuppl = Nothing
                        End If
                    End If
                End If
            End If

            Dim drAginf As DataRow
            Dim drAdj As DataTable

            ' Each adjustment row with AdjAmt above zero is saved, given its net and tax split
            ' from RNet, RServTax, RCess and RKKCess, and then its account's balance is
            ' recalculated. Rows with zero or negative AdjAmt are skipped.
            If Not dtAging Is Nothing Then

                drAdj = dtAging
                For intentry = 0 To drAdj.Rows.Count - 1
                    drAginf = drAdj.Rows(intentry)
                    strDrAc = drAdj.Rows(intentry).Item("Tr_ID")
                    ' dblAmount is a class field, so after this loop it holds the last row's
                    ' AdjAmt rather than the voucher amount.
                    dblAmount = drAdj.Rows(intentry).Item("AdjAmt")
                    drAginf = Nothing

                    If dblAmount > 0 Then
                        strQry = "Usp_AgSave  '" & Replace(strTransNo, "'", "''") & "','" & Replace(strDrAc, "'", "''") & "','" & Replace(drAdj.Rows(intentry).Item("Ac_Name"), "'", "''") & "'," & fnSqlNumber(dblAmount) & "," & intLoggedCompanyID & ""
                        SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                        strQry = "Usp_UpdateAgingForNetandServTax  '" & Replace(strTransNo, "'", "''") & "','" & Replace(strDrAc, "'", "''") & "','" & Replace(drAdj.Rows(intentry).Item("Ac_Name"), "'", "''") & "'," & intLoggedCompanyID & "," & fnSqlNumber(drAdj.Rows(intentry).Item("RNet")) & "," & fnSqlNumber(drAdj.Rows(intentry).Item("RServTax")) & "," & fnSqlNumber(drAdj.Rows(intentry).Item("RCess")) & "," & fnSqlNumber(drAdj.Rows(intentry).Item("RKKCess"))
                        SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                        ' The balance is recalculated once per qualifying row, so an account that
                        ' appears in two rows is recalculated twice.
                        strQry = "Usp_AgUpdatebalanceofSingleAC '" & Replace(drAdj.Rows(intentry).Item("Ac_Name"), "'", "''") & "'," & intLoggedCompanyID
                        SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                    End If

                Next
                drAdj = Nothing
            End If

            Dim drjemp As DataRow

            ' Each row of dtJvDetails becomes its own journal of document type 7 with one detail
            ' line, linked to the voucher by passing strTransNo to the header procedure.
            If Not dtJvDetails Is Nothing Then
                If (dtJvDetails.Rows.Count > 0) Then
                    Dim tmpJv As String = ""
                    Dim z1 As Integer = 0
                    For z1 = 0 To dtJvDetails.Rows.Count - 1
                        drjemp = dtJvDetails.Rows(z1)
                        ' JvTransNO is passed as the journal number, with an empty string for
                        ' DBNull. The header returns the number the journal's lines are written
                        ' under.
                        tmpJv = IIf(IsDBNull(drjemp.Item("JvTransNO")), "", drjemp.Item("JvTransNO"))
                        ' The date goes as dd-MMM-yyyy with an invariant month abbreviation, the
                        ' bank name is blank, and the next two arguments are NULL.
                        strQry = "Execute USP_CallSavePaymentHdr     '" & Replace(tmpJv, "'", "''") & "', 7, '" & dtTransDate.ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture) & "', " & fnSqlNumber(drjemp.Item("Amount")) & ",'', "
                        strQry = strQry & "NULL,"
                        strQry = strQry & "NULL,"
                        strQry = strQry & "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strPaidTo, "'", "''") & "', " & IIf(blnMemo = True, 1, 0) & ", '" & Replace(strAuditRemark, "'", "''") & "', " & IIf(blnLock_Status = True, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", '" & Replace(drjemp("Party"), "'", "''") & "'"
                        ' The header call ends with the line's account, two blanks, strMainCC or
                        ' NULL, the group id, the voucher number and a trailing 1.
                        strQry = strQry & ",'" & Replace(drjemp.Item("Account"), "'", "''") & "','',''," & IIf(strMainCC <> "", "'" & Replace(strMainCC, "'", "''") & "'", "Null") & "," & intGrpCompanyId & ",'" & Replace(strTransNo, "'", "''") & "',1"
                        Dsresult = SqlHelper.ExecuteDataset(Transaction, CommandType.Text, strQry)
                        StrMsg = Dsresult.Tables(0).Rows(0).Item("ErrMsg").ToString
                        intTrhID = Dsresult.Tables(0).Rows(0).Item("Result")
                        tmpJv = IIf(IsDBNull(Dsresult.Tables(0).Rows(0).Item("Number")), "", Dsresult.Tables(0).Rows(0).Item("Number"))
                        ' A message from any journal header rolls back the whole save at once and
                        ' returns False. The Finally block still closes the connection, and
                        ' strTransNo is left as it is, unlike the reset at the end.
                        If StrMsg <> "" Then
                            Transaction.Rollback()
                            fnSaveTrans = False
                            blnRet = False
                            Exit Function
                        Else
                            ' The journal's old lines are deleted only after its header returns
                            ' with no message, and its new line is written next.
                            strQry = "USP_DeletePaymentEntryDtl  '" & Replace(tmpJv, "'", "''") & "'," & intLoggedCompanyID
                            SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                        End If
                        strQry = "Usp_SavePaymentDtl  '" & Replace(tmpJv, "'", "''") & "', '" & Replace(Left(drjemp("Dr_Cr"), 1), "'", "''") & "', "
                        strQry = strQry & fnSqlNumber(drjemp.Item("Amount")) & ",'" & Replace(drjemp.Item("Account"), "'", "''") & "','" & Replace(drjemp.Item("Party"), "'", "''") & "','" & Replace(IIf(IsDBNull(drjemp.Item("Narration")), "", drjemp.Item("Narration")), "'", "''") & "','" & Replace((drjemp("CC_Name")), "'", "''") & "'," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                        ' Unlike the voucher lines, these columns are read without a column-count
                        ' check, so dtJvDetails must carry the gross, TDS, challan, nature, cess,
                        ' surcharge, cheque and tax columns.
                        strQry = strQry & "," & fnSqlNumber(IIf(IsDBNull(drjemp.Item("Gross_Amt")), 0, drjemp.Item("Gross_Amt"))) & "," & fnSqlNumber(IIf(IsDBNull(drjemp.Item("Tds_Per")), 0, drjemp.Item("Tds_Per"))) & "," & fnSqlNumber(IIf(IsDBNull(drjemp.Item("Sur_Per")), 0, drjemp.Item("Sur_Per"))) & "," & fnSqlNumber(IIf(IsDBNull(drjemp.Item("TDS_Amt")), 0, drjemp.Item("TDS_Amt")))
                        strQry = strQry & ",'" & Replace(IIf(IsDBNull(drjemp.Item("Challan_No")), "", drjemp.Item("Challan_No")), "'", "''") & "','" & Replace(IIf(IsDBNull(drjemp.Item("Bank")), "", drjemp.Item("Bank")), "'", "''") & "',"
                        If IsDBNull(drjemp.Item("Challan_Dt")) OrElse drjemp.Item("Challan_Dt") = "" Then
                            strQry = strQry & "null,"
                        Else
                            strQry = strQry & "'" & CDate(drjemp.Item("Challan_Dt")).ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture) & "',"
                        End If
                        If IsDBNull(drjemp.Item("TDSNature")) Then
                            strQry = strQry & "null,"
                        ElseIf drjemp.Item("TDSNature") = "" Then
                            strQry = strQry & "null,"
                        Else
                            strQry = strQry & "'" & Replace(drjemp.Item("TDSNature"), "'", "''") & "',"
                        End If
                        ' intDocID here is the voucher's own document type, since the TDS journal
                        ' branch sets it back after writing the journal.
                        strQry = strQry & intDocID & "," & fnSqlNumber(IIf(IsDBNull(drjemp.Item("cess_per")), 0, drjemp.Item("cess_per"))) & "," & fnSqlNumber(IIf(IsDBNull(drjemp.Item("Cess_Amt")), 0, drjemp.Item("Cess_Amt"))) & ","
                        strQry = strQry & fnSqlNumber(IIf(IsDBNull(drjemp.Item("sur_amt")), 0, drjemp.Item("sur_amt"))) & ",'" & Replace(drjemp.Item("Cheque_No"), "'", "''") & "',"
                        If strMainCC <> "" Then

                            strQry = strQry & "'" & Replace(strMainCC, "'", "''") & "'"

                        Else
                            strQry = strQry & "Null"

                        End If
                        If IsDBNull(drjemp.Item("Tax_Per")) Then
                            strQry = strQry & ",0"
                        Else
                            strQry = strQry & "," & fnSqlNumber(drjemp.Item("Tax_Per"))
                        End If
                        If IsDBNull(drjemp.Item("Tax_Amt")) Then
                            strQry = strQry & ",0"
                        Else
                            strQry = strQry & "," & fnSqlNumber(drjemp.Item("Tax_Amt"))
                        End If
                        SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                        ' This applies to payments (CP, BP, PP) with supplier aging. A row with
                        ' IsJV = 1 has its journal's outstanding record deleted and rebuilt
                        ' against the last Aging row of the voucher, which is looked up again for
                        ' each journal row.
                        If blnSupplAgingExist = True Then
                            Dim CrAc, CrDrCr As String
                            Dim intentry1 As Integer
                            For intentry1 = 0 To dtEntryDetails.Rows.Count - 1
                                If Not (IsDBNull(dtEntryDetails.Rows(intentry1).Item("Aging"))) Then
                                    If dtEntryDetails.Rows(intentry1).Item("Aging") = True Then
                                        CrAc = dtEntryDetails.Rows(intentry1).Item("Account")
                                        CrDrCr = dtEntryDetails.Rows(intentry1).Item("Dr_Cr")
                                    End If
                                End If
                            Next
                            If drjemp.Item("IsJV") = 1 Then

                                If strFormType.ToUpper = "CP" Or strFormType.ToUpper = "BP" Or strFormType.ToUpper = "PP" Then
                                    If CrAc <> "" Then
                                        strDelQry = "Usp_DelOs '" & Replace(tmpJv, "'", "''") & "', " & intLoggedCompanyID
                                        SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strDelQry)
                                        strQry = "Execute USP_InsertOS_TDSJV " & intDocID & ",'" & Replace(CrDrCr, "'", "''") & "','" & Replace(tmpJv, "'", "''") & "', '" & Replace(CrAc, "'", "''") & "', " & intLoggedCompanyID
                                        SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                                    End If
                                End If
                            End If
                        End If
                        drjemp = Nothing
                    Next
                ElseIf Not dtEntryDetails Is Nothing AndAlso blnTdsExist = False Then
                    strQry = "Usp_delSysEntry  '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                    ' When the voucher had a number on entry, system entries under it are removed
                    ' too. For an unchanged number, both calls target the same voucher.
                    If strOldTrans <> "" Then
                        strQry = "Usp_delSysEntry  '" & Replace(strOldTrans, "'", "''") & "'," & intLoggedCompanyID
                        SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                    End If
                End If

            ElseIf blnTdsExist = False Then
                strQry = "Usp_delSysEntry  '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                If strOldTrans <> "" Then
                    strQry = "Usp_delSysEntry  '" & Replace(strOldTrans, "'", "''") & "'," & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, strQry)
                End If
            End If
            ' StrMsg holds the message from the last header procedure called. An empty message
            ' commits everything; anything else rolls back and clears strTransNo, so the caller
            ' sees no number.
            If StrMsg <> "" Then
                blnRet = False
                Transaction.Rollback()
                strTransNo = ""

            Else
                blnRet = True
                Transaction.Commit()
            End If
        Catch ex As Exception
            ' strQry still holds the last statement built, so the log records the command being
            ' prepared or run when the exception arose. The rollback happens only if the
            ' transaction was started.
            FnLogDlError(ex, strQry, "clsDataLayer.fnSaveTrans")
            If Not Transaction Is Nothing Then Transaction.Rollback()
            blnRet = False

        Finally
            ' Runs on every exit from the Try, including the early Exit Function after a journal
            ' header error, so the connection is closed each time this method finishes.
            conn.Close()
        End Try
        ' Reached only when the Try block ends without the early Exit Function.
        If Not Transaction Is Nothing Then Transaction.Dispose()
        Return blnRet
    End Function

    ''' <summary>
    ''' Converts a numeric value to Decimal and writes it with the invariant culture, giving a
    ''' period as the decimal separator and no grouping; for example, 1234.5 becomes 1234.5 even
    ''' where the current culture writes 1234,5. CDec throws on DBNull or non-numeric text, so
    ''' callers substitute 0 for DBNull first.
    ''' </summary>
    Private Shared Function fnSqlNumber(ByVal value As Object) As String
        Return CDec(value).ToString(CultureInfo.InvariantCulture)
    End Function

End Class
