' Saves opening account balances and opening outstanding bills for the logged-in company inside a
' single SQL transaction on the shared connection. Both functions follow the same order: reset
' balances, update each account in dtOPBal, save each live row of dtBrDtl as an outstanding bill,
' then remove original detail entries whose amount fell or whose side changed.
' fnEditAccOpeningBalances also calls Usp_DelOsOpDtl with strDeletedTrans before saving the bills;
' fnInsertOutstandingBreakups skips that step. The tables, IDs and connection are class-level
' state, so they must be filled before either function is called. Any exception logs the latest
' SQL text, rolls back and returns False.
Imports System.Data.SqlClient
Imports System.Math
Imports SolleTix
Imports SolleTix.Galnelin.CommonClass
Imports libMessages.clsConstants.MessagesIDs
Imports libDAAB
Partial Public Class clsDataLayer

#Region "Private Declarations"

#End Region
#Region "OutStanding Functions"
    ''' <summary>
    ''' Returns True only if every statement ran and the commit succeeded. In every case the
    ''' connection is closed on exit.
    ''' </summary>
    Function fnEditAccOpeningBalances() As Boolean
        Dim msTransaction As SqlTransaction
        Dim strSql As String = ""
        Dim intCount As Integer = 0
        Dim dblDR, dblCR As Double
        Dim blnRetVal As Boolean = False ' Return value
        Try
            ' A State of 0 is ConnectionState.Closed, so the connection is attached and opened
            ' only when it is not already open.
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Every later SqlHelper call is given this transaction, so the reset, the balance
            ' updates, the bill saves and the deletions are committed or rolled back as one unit.
            msTransaction = conn.BeginTransaction("OP")

            'Deleting all Original postings from Account Master

            strSql = "Usp_ResetBalanceForPnL"
            ' With CommandType.Text, SQL Server runs a procedure name that stands alone as the
            ' first statement of the batch as an EXEC, with no parameters.
            SqlHelper.ExecuteDataset(msTransaction, CommandType.Text, strSql)

            'Insertion in AcBal
            For intCount = 0 To dtOPBal.Rows.Count - 1
                ' strName is not declared here; it is a class-level field that is overwritten on
                ' each row.
                strName = dtOPBal.Rows(intCount).Item("AC_NAME")


                ' The rounding is away from zero, so a DR of 1.125 is sent as 1.13.
                dblDR = Round(dtOPBal.Rows(intCount).Item("DR"), 2, System.MidpointRounding.AwayFromZero)

                dblCR = Round(dtOPBal.Rows(intCount).Item("CR"), 2, System.MidpointRounding.AwayFromZero)
                strSql = "Execute Usp_UpdateOpening_BalanceAc @AcName, @CompanyID, @CR, @DR, @UserID"
                ' Runs once for each dtOPBal row. An empty table sends no balance updates but
                ' still continues to the bill steps.
                SqlHelper.ExecuteDataset(msTransaction, CommandType.Text, strSql, _
                    fnSqlParam("@AcName", strName), fnSqlParam("@CompanyID", intLoggedCompanyID), _
                    fnSqlParam("@CR", dblCR), fnSqlParam("@DR", dblDR), fnSqlParam("@UserID", strUserID))

            Next

            'table for deletion


            strSql = "Usp_DelOsOpDtl @DeletedTrans"
            ' Runs before the bills are saved, so bills named in strDeletedTrans are removed
            ' before the remaining rows are written again.
            SqlHelper.ExecuteNonQuery(msTransaction, CommandType.Text, strSql, fnSqlParam("@DeletedTrans", strDeletedTrans))

            ' table consists of bills
            For intCount = 0 To dtBrDtl.Rows.Count - 1
                Dim drRow As DataRow
                drRow = dtBrDtl.Rows(intCount)
                ' Rows marked Deleted are skipped because reading Item on a deleted DataRow
                ' throws. Removed bills are handled through strDeletedTrans instead.
                Select Case drRow.RowState
                    Case Is <> DataRowState.Deleted
                        Dim strTransNo As String = CStr(drRow.Item("op_TransNo"))
                        Dim strAcName As String = CStr(drRow.Item("Ac_name"))
                        ' The transaction date is sent as text, e.g. 05-Mar-2021. The month
                        ' abbreviation comes from the invariant culture.
                        Dim strTransDate As String = CDate(drRow.Item("Op_transDate")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture)
                        Dim strBillNo As String
                        ' A missing bill number is sent as an empty string, not as DBNull.
                        If IsDBNull(drRow.Item("Op_BillNo")) Then
                            strBillNo = ""
                        Else
                            strBillNo = CStr(drRow.Item("Op_BillNo"))
                        End If
                        Dim objBillDate As Object
                        If IsDBNull(drRow.Item("OP_Billdate")) Then
                            ' A missing bill date is sent as the integer 0, not as a numeric date.
                            objBillDate = 0
                        Else
                            Dim dovalue As Array
                            ' The date is written as day/month/year text and split on "/". The number
                            ' is built from the third part, then the second, then the first, each
                            ' padded to two digits. For example, "7/3/2021" (7 March) becomes
                            ' 20210307, whatever the current culture's date order.
                            dovalue = Split(CDate(drRow.Item("OP_Billdate")).ToString("d/M/yyyy", System.Globalization.CultureInfo.InvariantCulture), "/")
                            Dim monthvalue As String = dovalue(0)
                            If monthvalue.Length < 2 Then
                                monthvalue = "0" & monthvalue
                            End If
                            Dim datevalue As String = dovalue(1)
                            If datevalue.Length < 2 Then datevalue = "0" & datevalue
                            Dim dorevisilize As Double = Double.Parse(dovalue(2) & datevalue & monthvalue)
                            objBillDate = dorevisilize
                        End If
                        strSql = "Usp_SaveOS_OP @TransNo, @AcName, @TransDate, @CompanyID, @PeriodID, @BillNo, @BillDate, @BillAmt, @OsAmt, @DrCr, @Net, @ServTax, @Cess, @KKCess"
                        ' These amounts use Math.Round with its default midpoint mode, which
                        ' rounds to even, so 1.125 becomes 1.12 here, while DR and CR above give
                        ' 1.13. Net, Serv_Tax, Cess and KKCess are sent as 0 when they are DBNull.
                        SqlHelper.ExecuteDataset(msTransaction, CommandType.Text, strSql, _
                            fnSqlParam("@TransNo", strTransNo), fnSqlParam("@AcName", strAcName), _
                            fnSqlParam("@TransDate", strTransDate), fnSqlParam("@CompanyID", intLoggedCompanyID), _
                            fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@BillNo", strBillNo), _
                            fnSqlParam("@BillDate", objBillDate), fnSqlParam("@BillAmt", Round(drRow.Item("Op_billAmt"), 2)), _
                            fnSqlParam("@OsAmt", Round(drRow.Item("Op_OsAmt"), 2)), fnSqlParam("@DrCr", CStr(drRow.Item("Op_DRCR"))), _
                            fnSqlParam("@Net", IIf(IsDBNull(drRow.Item("Net")), 0, drRow.Item("Net"))), _
                            fnSqlParam("@ServTax", IIf(IsDBNull(drRow.Item("Serv_Tax")), 0, drRow.Item("Serv_Tax"))), _
                            fnSqlParam("@Cess", IIf(IsDBNull(drRow.Item("Cess")), 0, drRow.Item("Cess"))), _
                            fnSqlParam("@KKCess", IIf(IsDBNull(drRow.Item("KKCess")), 0, drRow.Item("KKCess"))))
                    Case Else

                End Select
                drRow = Nothing
            Next
            ' This second pass runs after all bills are saved and sends only USP_AgDeleteDtl calls
            ' for rows that carry an original entry.
            For intCount = 0 To dtBrDtl.Rows.Count - 1
                Dim drRow As DataRow
                drRow = dtBrDtl.Rows(intCount)
                Select Case drRow.RowState
                    Case Is <> DataRowState.Deleted
                        ' A row is checked only when it has an original side and a positive
                        ' original amount. And evaluates both operands, so both columns must be
                        ' readable on every live row.
                        If drRow.Item("OrgDrCr") <> "" And drRow.Item("OrgAmt") > 0 Then
                            ' Example: with OrgAmt 500, OrgDrCr "D", Op_OsAmt 300 and Op_DrCr "D",
                            ' 300 < 500 holds, so the original detail for OrgTransNo is deleted.
                            ' With Op_OsAmt 500 and the same side, nothing is deleted.
                            If drRow.Item("Op_OsAmt") < drRow.Item("OrgAmt") Or drRow.Item("Op_DrCr") <> drRow.Item("OrgDrCr") Then
                                strSql = "USP_AgDeleteDtl @TransNo, @AcName, @CompanyID"
                                SqlHelper.ExecuteDataset(msTransaction, CommandType.Text, strSql, _
                                    fnSqlParam("@TransNo", CStr(drRow.Item("OrgTransNo"))), _
                                    fnSqlParam("@AcName", CStr(drRow.Item("Ac_name"))), _
                                    fnSqlParam("@CompanyID", intLoggedCompanyID))
                            End If
                        End If
                        strSql = "Usp_AgUpdatebalanceofSingleAC '" & Replace(drRow.Item("Ac_name"), "'", "''") & "'," & intLoggedCompanyID
                    Case Else

                End Select
                drRow = Nothing
            Next

            ' The flag is set before Commit. If Commit throws, the Catch sets it back to False.
            blnRetVal = True
            msTransaction.Commit()
            conn.Close()
        Catch ex As Exception
            ' strSql holds the text that was assigned most recently, which is what gets logged
            ' with the exception.
            FnLogDlError(ex, strSql, "clsDataLayer.fnEditAccOpeningBalances")
            blnRetVal = False
            ' The rollback undoes every statement that ran under this transaction, including the
            ' balance reset.
            If msTransaction IsNot Nothing Then msTransaction.Rollback()
        Finally
            ' Close also runs on success, right after the explicit Close in the Try block.
            conn.Close()
        End Try
        Return blnRetVal
    End Function
#End Region
#Region "Outstanding breakups"
    ''' <summary>
    ''' Has the same transaction, rounding, date conversion and deletion rules as
    ''' fnEditAccOpeningBalances. No bills are removed through strDeletedTrans before the rows are
    ''' saved.
    ''' </summary>
    Function fnInsertOutstandingBreakups() As Boolean
        Dim msTransaction As SqlTransaction
        Dim strSql As String = ""
        Dim intCount As Integer = 0
        Dim dblDR, dblCR As Double
        Dim blnRetVal As Boolean = False ' Return value
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' A single transaction wraps the reset, the balance updates, the bill saves and the
            ' deletions, so a failure at any point leaves none of them applied.
            msTransaction = conn.BeginTransaction("OP")

            'Deleting all Original postings from Account Master


            strSql = "Usp_ResetBalanceForPnL"
            SqlHelper.ExecuteDataset(msTransaction, CommandType.Text, strSql)

            'Insertion in AcBal
            For intCount = 0 To dtOPBal.Rows.Count - 1
                strName = dtOPBal.Rows(intCount).Item("AC_NAME")


                ' Rounding away from zero sends a DR of 2.675 as 2.68, to two decimals.
                dblDR = Math.Round(dtOPBal.Rows(intCount).Item("DR"), 2, System.MidpointRounding.AwayFromZero)

                dblCR = Math.Round(dtOPBal.Rows(intCount).Item("CR"), 2, System.MidpointRounding.AwayFromZero)
                strSql = "Execute Usp_UpdateOpening_BalanceAc @AcName, @CompanyID, @CR, @DR, @UserID"
                SqlHelper.ExecuteDataset(msTransaction, CommandType.Text, strSql, _
                    fnSqlParam("@AcName", strName), fnSqlParam("@CompanyID", intLoggedCompanyID), _
                    fnSqlParam("@CR", dblCR), fnSqlParam("@DR", dblDR), fnSqlParam("@UserID", strUserID))

            Next

            ' table consists of bills
            For intCount = 0 To dtBrDtl.Rows.Count - 1
                Dim drRow As DataRow
                drRow = dtBrDtl.Rows(intCount)
                ' Deleted rows are passed over because their current values cannot be read.
                Select Case drRow.RowState
                    Case Is <> DataRowState.Deleted
                        Dim strTransNo As String = CStr(drRow.Item("op_TransNo"))
                        Dim strAcName As String = CStr(drRow.Item("Ac_name"))
                        Dim strTransDate As String = CDate(drRow.Item("Op_transDate")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture)
                        Dim strBillNo As String
                        If IsDBNull(drRow.Item("Op_BillNo")) Then
                            strBillNo = ""
                        Else
                            strBillNo = CStr(drRow.Item("Op_BillNo"))
                        End If
                        Dim objBillDate As Object
                        If IsDBNull(drRow.Item("OP_Billdate")) Then
                            ' When no bill date is set, integer 0 is sent in place of the yyyyMMdd
                            ' number.
                            objBillDate = 0
                        Else
                            Dim dovalue As Array
                            ' The parts are reordered as third, second, first with two-digit
                            ' padding, so "7/3/2021" becomes 20210307. The text is always written
                            ' as day/month/year.
                            dovalue = Split(CDate(drRow.Item("OP_Billdate")).ToString("d/M/yyyy", System.Globalization.CultureInfo.InvariantCulture), "/")
                            Dim monthvalue As String = dovalue(0)
                            If monthvalue.Length < 2 Then
                                monthvalue = "0" & monthvalue
                            End If
                            Dim datevalue As String = dovalue(1)
                            If datevalue.Length < 2 Then datevalue = "0" & datevalue
                            Dim dorevisilize As Double = Double.Parse(dovalue(2) & datevalue & monthvalue)
                            objBillDate = dorevisilize
                        End If
                        strSql = "Usp_SaveOS_OP @TransNo, @AcName, @TransDate, @CompanyID, @PeriodID, @BillNo, @BillDate, @BillAmt, @OsAmt, @DrCr, @Net, @ServTax, @Cess, @KKCess"
                        ' The bill date goes as a Double such as 20210307, and the transaction
                        ' date as text such as 05-Mar-2021.
                        SqlHelper.ExecuteDataset(msTransaction, CommandType.Text, strSql, _
                            fnSqlParam("@TransNo", strTransNo), fnSqlParam("@AcName", strAcName), _
                            fnSqlParam("@TransDate", strTransDate), fnSqlParam("@CompanyID", intLoggedCompanyID), _
                            fnSqlParam("@PeriodID", intLoggedPeriodID), fnSqlParam("@BillNo", strBillNo), _
                            fnSqlParam("@BillDate", objBillDate), fnSqlParam("@BillAmt", Round(drRow.Item("Op_billAmt"), 2)), _
                            fnSqlParam("@OsAmt", Round(drRow.Item("Op_OsAmt"), 2)), fnSqlParam("@DrCr", CStr(drRow.Item("Op_DRCR"))), _
                            fnSqlParam("@Net", IIf(IsDBNull(drRow.Item("Net")), 0, drRow.Item("Net"))), _
                            fnSqlParam("@ServTax", IIf(IsDBNull(drRow.Item("Serv_Tax")), 0, drRow.Item("Serv_Tax"))), _
                            fnSqlParam("@Cess", IIf(IsDBNull(drRow.Item("Cess")), 0, drRow.Item("Cess"))), _
                            fnSqlParam("@KKCess", IIf(IsDBNull(drRow.Item("KKCess")), 0, drRow.Item("KKCess"))))
                    Case Else

                End Select
                drRow = Nothing
            Next
            For intCount = 0 To dtBrDtl.Rows.Count - 1
                Dim drRow As DataRow
                drRow = dtBrDtl.Rows(intCount)
                Select Case drRow.RowState
                    Case Is <> DataRowState.Deleted
                        ' Both the original side and the original amount must be present before
                        ' the row is compared with its saved values.
                        If drRow.Item("OrgDrCr") <> "" And drRow.Item("OrgAmt") > 0 Then
                            ' A lower outstanding amount or a switched DR/CR side removes the
                            ' original detail entry for that account and company.
                            If drRow.Item("Op_OsAmt") < drRow.Item("OrgAmt") Or drRow.Item("Op_DrCr") <> drRow.Item("OrgDrCr") Then
                                strSql = "USP_AgDeleteDtl @TransNo, @AcName, @CompanyID"
                                SqlHelper.ExecuteDataset(msTransaction, CommandType.Text, strSql, _
                                    fnSqlParam("@TransNo", CStr(drRow.Item("OrgTransNo"))), _
                                    fnSqlParam("@AcName", CStr(drRow.Item("Ac_name"))), _
                                    fnSqlParam("@CompanyID", intLoggedCompanyID))
                            End If
                        End If
                        strSql = "Usp_AgUpdatebalanceofSingleAC '" & Replace(drRow.Item("Ac_name"), "'", "''") & "'," & intLoggedCompanyID
                    Case Else

                End Select
                drRow = Nothing
            Next

            blnRetVal = True
            msTransaction.Commit()
            conn.Close()
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnInsertOutstandingBreakups")
            blnRetVal = False
            ' On rollback the table contents stay as they were, so the same call can be repeated.
            If msTransaction IsNot Nothing Then msTransaction.Rollback()
        Finally
            conn.Close()
        End Try
        Return blnRetVal
    End Function

    ''' <summary>
    ''' Builds a SqlParameter by name and value, with the type taken from the value.
    ''' </summary>
    Private Function fnSqlParam(ByVal strParamName As String, ByVal objValue As Object) As SqlParameter
        ' Nothing is sent as an empty string. DBNull.Value is not Nothing, so it passes through as
        ' a database null.
        If objValue Is Nothing Then objValue = String.Empty
        Return New SqlParameter(strParamName, objValue)
    End Function


#End Region

End Class
