Imports System.Data.SqlClient
Imports libDAAB.SqlHelper
Partial Public Class clsDataLayer

    ''' <summary>
    ''' Saves every row of dtEntryDetails with two procedure calls per row, first the account detail
    ''' edit and then the account master update, all in one transaction. The result is True only
    ''' when every row went through and the commit ran; any failure is logged, returns False and
    ''' undoes the rows written so far.
    ''' </summary>
    Public Function fnSaveDetailsForMasterDetailsEdit() As Boolean
        ' Starts as Nothing so the Catch can tell whether the transaction was ever begun before it
        ' tries a rollback; a failure while opening the connection leaves it Nothing.
        Dim trMasterDetailsEdit As SqlTransaction = Nothing
        ' Each of these is assigned on every branch of the checks inside the loop, so no value
        ' carries over from the previous row.
        Dim intOMS, intCrDays, i, intCrLmt, intPrintLUTDtls As Integer
        Dim dblDisPer, douObBal, douIntRate, douDep As Double
        ' The master call is built here while the detail call goes into the class field strSql, so
        ' strSql still holds the detail statement when the master call runs.
        Dim strUpdateSql As String = ""
        Try
            ' The connection is opened only when it is closed, but the Finally closes it in every
            ' case, so a connection that was open on entry is closed on return.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Both calls for every row run on this transaction, so a failure on, say, the third
            ' row also rolls back the first two rows.
            trMasterDetailsEdit = conn.BeginTransaction("MastersChanges")
            With dtEntryDetails
                ' An empty table runs no statements: the transaction commits with nothing in it
                ' and the function returns True.
                For i = 0 To .Rows.Count - 1
                    With .Rows(i)
                        ' DBNull and False both give 0 and any other value gives 1, so the flag
                        ' always reaches the procedure as 0 or 1, never as Null.
                        If IsDBNull(.Item("Is OMS")) Then
                            intOMS = 0
                        ElseIf .Item("Is OMS") = False Then
                            intOMS = 0
                        Else
                            intOMS = 1
                        End If
                        ' Null numeric cells become 0 here and in the checks below; credit days
                        ' and credit limit are held as Integer, so a fractional value in the cell
                        ' is rounded when it is assigned.
                        If IsDBNull(.Item("Credit Days")) Then
                            intCrDays = 0
                        Else
                            intCrDays = .Item("Credit Days")
                        End If
                        If IsDBNull(.Item("Credit Limit")) Then
                            intCrLmt = 0
                        Else
                            intCrLmt = .Item("Credit Limit")
                        End If
                        If IsDBNull(.Item("Discount %")) Then
                            dblDisPer = 0
                        Else
                            dblDisPer = .Item("Discount %")
                        End If
                        If IsDBNull(.Item("Interest Rate")) Then
                            douIntRate = 0
                        Else
                            douIntRate = .Item("Interest Rate")
                        End If
                        If IsDBNull(.Item("Depreciation")) Then
                            douDep = 0
                        Else
                            douDep = .Item("Depreciation")
                        End If
                        If IsDBNull(.Item("Opening Balance")) Then
                            douObBal = 0
                        Else
                            douObBal = .Item("Opening Balance")
                        End If
                        ' The rule matches the OMS flag: only a non-null value that is not False
                        ' yields 1.
                        If IsDBNull(.Item("Print LUT dtls")) Then
                            intPrintLUTDtls = 0
                        Else
                            If .Item("Print LUT dtls") = False Then intPrintLUTDtls = 0 Else intPrintLUTDtls = 1
                        End If


                        ' The arguments are positional, so the order of the pieces below must
                        ' match the parameter order of Usp_EditAccountDetailForMasterDetailsEdit.
                        ' Every text value has each quote doubled before it is wrapped in quotes,
                        ' so A'B goes as 'A''B'.
                        strSql = "Execute Usp_EditAccountDetailForMasterDetailsEdit '"
                        ' Ac_Name has no DBNull check, and neither do MobileNo1 to MobileNo3,
                        ' ContactPerson2, ContactPerson3, State, Area and Country further on, so
                        ' these cells must hold values. A DBNull in any of them makes the row fail
                        ' and rolls back the whole batch.
                        strSql = strSql & Replace(.Item("Ac_Name"), "'", "''") & "','"
                        ' For the address, city, pin code, PAN and TAN fields, a null cell is sent
                        ' as the empty text '' rather than as Null.
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("Address1")), "", .Item("Address1")), "'", "''") & "', '"
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("Address2")), "", .Item("Address2")), "'", "''") & "', '"
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("City")), "", .Item("City")), "'", "''") & "', '"
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("PinCode")), "", .Item("PinCode")), "'", "''") & "', "
                        ' Telephone, fax and email work differently: a null cell sends the keyword
                        ' Null unquoted, and otherwise the quoted, quote-doubled text is sent.
                        strSql = strSql & IIf(IsDBNull(.Item("TelNos")), "Null", "'" & Replace(IIf(IsDBNull(.Item("TelNos")), "null", .Item("TelNos")), "'", "''") & "'") & ", "
                        strSql = strSql & IIf(IsDBNull(.Item("Fax")), "Null", "'" & Replace(IIf(IsDBNull(.Item("Fax")), "null", .Item("Fax")), "'", "''") & "'") & ", "
                        strSql = strSql & IIf(IsDBNull(.Item("Email")), "Null", "'" & Replace(IIf(IsDBNull(.Item("Email")), "null", .Item("Email")), "'", "''") & "'") & ",'"
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("PanNo")), "", .Item("PanNo")), "'", "''") & "','"
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("TanNo")), "", .Item("TanNo")), "'", "''") & "','"
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("ContactPerson1")), "", .Item("ContactPerson1")), "'", "''") & "', " & intCompanyId & "," & intGrpCompanyId & ",'" & Replace(.Item("MobileNo1"), "'", "''") & "', '" & Replace(.Item("ContactPerson2"), "'", "''") & "','"
                        strSql = strSql & Replace(.Item("MobileNo2"), "'", "''") & "', '" & Replace(.Item("ContactPerson3"), "'", "''") & "', '" & Replace(.Item("MobileNo3"), "'", "''") & "',"
                        ' Disp Thro is the one field in this run whose null cell sends '' instead
                        ' of Null; WebSite, Payment terms and CST No send Null. Appending "" turns
                        ' the cell into text before the quotes are doubled.
                        strSql = strSql & IIf(IsDBNull(.Item("Disp Thro")), "''", IIf(IsDBNull(.Item("Disp Thro")), "", "'" & Replace(.Item("Disp Thro") & "", "'", "''") & "'")) & ","
                        strSql = strSql & IIf(IsDBNull(.Item("WebSite")), "Null", IIf(IsDBNull(.Item("WebSite")), "", "'" & Replace(.Item("WebSite") & "", "'", "''") & "'")) & ","
                        strSql = strSql & IIf(IsDBNull(.Item("Payment terms")), "Null", IIf(IsDBNull(.Item("Payment terms")), "", "'" & Replace(.Item("Payment terms") & "", "'", "''") & "'")) & ","
                        strSql = strSql & IIf(IsDBNull(.Item("CST No")), "Null", IIf(IsDBNull(.Item("CST No")), "", "'" & Replace(.Item("CST No") & "", "'", "''") & "'")) & ","
                        ' Dates go as yyyyMMdd text, the unseparated form SQL Server reads the
                        ' same under any language or date-format setting; a null date sends Null.
                        If IsDBNull(.Item("CST Date")) Then
                            strSql = strSql & "Null,"
                        Else
                            strSql = strSql & "'" & Format(.Item("CST Date"), "yyyyMMdd") & "',"
                        End If
                        strSql = strSql & IIf(IsDBNull(.Item("VAT No")), "Null", IIf(IsDBNull(.Item("VAT No")), "", "'" & Replace(.Item("VAT No") & "", "'", "''") & "'")) & ","
                        If IsDBNull(.Item("TIN Date")) Then
                            strSql = strSql & "Null,"
                        Else
                            strSql = strSql & "'" & Format(.Item("TIN Date"), "yyyyMMdd") & "',"
                        End If
                        ' The discount percentage goes through fnSqlNumber, while the credit limit
                        ' and the OMS flag are written as plain integers.
                        strSql = strSql & fnSqlNumber(dblDisPer) & "," & intCrLmt & "," & intOMS & ","
                        ' Tax A/c sends null for an empty cell, and the credit days value goes
                        ' unquoted between Area and Country.
                        strSql = strSql & IIf(IsDBNull(.Item("Tax A/c")), "null", IIf(IsDBNull(.Item("Tax A/c")), "", "'" & Replace(.Item("Tax A/c") & "", "'", "''") & "'")) & ", '"
                        strSql = strSql & Replace(.Item("State"), "'", "''") & "', '" & Replace(.Item("Area"), "'", "''") & "'," & intCrDays & ",'"
                        strSql = strSql & Replace(.Item("Country"), "'", "''") & "','"
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("Doc Thro")), "", .Item("Doc Thro")), "'", "''") & "', '"
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("Doc Address")), "", .Item("Doc Address")), "'", "''") & "', '"
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("Party Head")), "", .Item("Party Head")), "'", "''") & "','"
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("Party Ecc No")), "", .Item("Party Ecc No")), "'", "''") & "','"
                        ' Monthly Rate is sent as quoted text, so a null cell arrives as '' and a
                        ' number such as 1500 arrives as '1500'.
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("Monthly Rate")), "", .Item("Monthly Rate")), "'", "''") & "', '"
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("Type Of Supplier")), "", .Item("Type Of Supplier")), "'", "''") & "', '"
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("Billing Plan")), "", .Item("Billing Plan")), "'", "''") & "', '"
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("Division")), "", .Item("Division")), "'", "''") & "', '"
                        strSql = strSql & Replace(IIf(IsDBNull(.Item("Range")), "", .Item("Range")), "'", "''") & "'"
                        strSql = strSql & ","
                        strSql = strSql & IIf(IsDBNull(.Item("Service Tax Login Id")), "null", "'" & Replace(.Item("Service Tax Login Id") & "", "'", "''") & "'") & ", "
                        strSql = strSql & IIf(IsDBNull(.Item("Service Tax Pwd")), "null", "'" & Replace(.Item("Service Tax Pwd") & "", "'", "''") & "'") & ", "
                        strSql = strSql & IIf(IsDBNull(.Item("Excise Login Id")), "null", "'" & Replace(.Item("Excise Login Id") & "", "'", "''") & "'") & ", "
                        strSql = strSql & IIf(IsDBNull(.Item("Excise Pwd")), "null", "'" & Replace(.Item("Excise Pwd") & "", "'", "''") & "'") & ", "
                        strSql = strSql & IIf(IsDBNull(.Item("TYPE")), "null", "'" & Replace(.Item("TYPE") & "", "'", "''") & "'") & ", "
                        strSql = strSql & IIf(IsDBNull(.Item("RETURN")), "null", "'" & Replace(.Item("RETURN") & "", "'", "''") & "'") & ", "
                        strSql = strSql & IIf(IsDBNull(.Item("SSI/NON SSI")), "null", "'" & Replace(.Item("SSI/NON SSI") & "", "'", "''") & "'") & ", "
                        ' The mapping has three outcomes: DBNull sends Null, True sends 1 and
                        ' False sends 0.
                        If IsDBNull(.Item("Revenue above 1 crore ?")) Then
                            strSql = strSql & "Null" & ""
                        ElseIf .Item("Revenue above 1 crore ?") = True Then
                            strSql = strSql & 1 & ""
                        ElseIf .Item("Revenue above 1 crore ?") = False Then
                            strSql = strSql & 0 & ""
                        End If
                        strSql = strSql & ","
                        strSql = strSql & IIf(IsDBNull(.Item("Sales Man")), "null", "'" & Replace(IIf(IsDBNull(.Item("Sales Man")), "Null", .Item("Sales Man")), "'", "''") & "'") & ", "
                        strSql = strSql & IIf(IsDBNull(.Item("Service Tax Registration No.")), "null", "'" & Replace(IIf(IsDBNull(.Item("Service Tax Registration No.")), "Null", .Item("Service Tax Registration No.")), "'", "''") & "'") & ", "
                        strSql = strSql & IIf(IsDBNull(.Item("Service Provided")), "null", "'" & Replace(IIf(IsDBNull(.Item("Service Provided")), "Null", .Item("Service Provided")), "'", "''") & "'") & ""
                        strSql = strSql & ","
                        strSql = strSql & IIf(IsDBNull(.Item("GSTIN No")), "null", "'" & Replace(IIf(IsDBNull(.Item("GSTIN No")), "Null", .Item("GSTIN No")), "'", "''") & "'") & ""
                        strSql = strSql & ","
                        strSql = strSql & IIf(IsDBNull(.Item("Tax A/c 2")), "null", "'" & Replace(IIf(IsDBNull(.Item("Tax A/c 2")), "Null", .Item("Tax A/c 2")), "'", "''") & "'") & ""
                        strSql = strSql & "," & intPrintLUTDtls
                        strSql = strSql & ","
                        strSql = strSql & IIf(IsDBNull(.Item("GST Login Id")), "null", "'" & Replace(.Item("GST Login Id") & "", "'", "''") & "'")
                        strSql = strSql & ","
                        strSql = strSql & IIf(IsDBNull(.Item("GST Pwd")), "null", "'" & Replace(.Item("GST Pwd") & "", "'", "''") & "'")
                        strSql = strSql & ","
                        strSql = strSql & IIf(IsDBNull(.Item("UDYAM_NO")), "null", "'" & Replace(IIf(IsDBNull(.Item("UDYAM_NO")), "Null", .Item("UDYAM_NO")), "'", "''") & "'") & ""

                        ' Runs the detail call through the imported SqlHelper method on the shared
                        ' transaction; any error jumps to the Catch and no later rows are tried.
                        ExecuteNonQuery(trMasterDetailsEdit, CommandType.Text, strSql)

                        ' The master update for the same account follows its detail edit and also
                        ' takes the company and group company ids. The Boolean columns are
                        ' compared with True directly, so True sends 1 and False sends 0.
                        strUpdateSql = "Execute Usp_UpdateAccount_MasterFromMasterDtlEdit '" & Replace(.Item("Ac_Name"), "'", "''") & "'," & intCompanyId & "," & intGrpCompanyId & "," & IIf(.Item("Summary Ledger") = True, 1, 0) & ","
                        ' Interest rate, depreciation and opening balance use the values already
                        ' defaulted to 0 for null, and the user id closes this part.
                        strUpdateSql = strUpdateSql & IIf(.Item("Capital Account") = True, 1, 0) & "," & IIf(.Item("Posting To Capital A/c") = True, 1, 0) & ", " & fnSqlNumber(douIntRate) & ",'" & Replace(.Item("AC_Type1"), "'", "''") & "'," & fnSqlNumber(douDep) & ",'" & Replace(.Item("Group"), "'", "''") & "'," & fnSqlNumber(douObBal) & "," & intLoggedId & " "
                        ' TDS % and Exempted U/S 88 become 0 when null, and Remarks becomes Null.
                        strUpdateSql = strUpdateSql & "," & fnSqlNumber(IIf(IsDBNull(.Item("TDS %")), 0, IIf(IsDBNull(.Item("TDS %")), 0, .Item("TDS %")))) & ""
                        strUpdateSql = strUpdateSql & "," & IIf(IsDBNull(.Item("Exempted U/S 88")), 0, IIf(IsDBNull(.Item("Exempted U/S 88")), 0, .Item("Exempted U/S 88"))) & ""
                        strUpdateSql = strUpdateSql & "," & IIf(IsDBNull(.Item("Remarks")), "Null", "'" & Replace(IIf(IsDBNull(.Item("Remarks")), "Null", .Item("Remarks")), "'", "''") & "'") & ""
                        ExecuteNonQuery(trMasterDetailsEdit, CommandType.Text, strUpdateSql)


                    End With
                Next
            End With
            ' The result is set before the commit; if the commit throws, the Catch sets it back to
            ' False.
            fnSaveDetailsForMasterDetailsEdit = True
            trMasterDetailsEdit.Commit()
        Catch ex As Exception
            ' The log names both procedures because the failure can come from either call of any
            ' row.
            FnLogDlError(ex, "Execute Usp_EditAccountDetailForMasterDetailsEdit / Usp_UpdateAccount_MasterFromMasterDtlEdit", "clsDataLayer.fnSaveDetailsForMasterDetailsEdit")
            fnSaveDetailsForMasterDetailsEdit = False
            ' Only a transaction that was begun is rolled back, which undoes every row written in
            ' this call.
            If trMasterDetailsEdit IsNot Nothing Then trMasterDetailsEdit.Rollback()
        Finally
            conn.Close()
        End Try
    End Function
End Class
