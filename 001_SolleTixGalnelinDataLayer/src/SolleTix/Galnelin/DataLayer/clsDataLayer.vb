Imports SolleTix.Galnelin.DataLayer
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports libDAAB
Imports System.Diagnostics.Debugger
Imports ZXing
Imports ZXing.Common
Imports ZXing.QrCode
Imports ZXing.QrCode.Internal
Imports System.Drawing
Imports System.Drawing.Image

#If Not set_Decimalplaces Then
Namespace Global.SolleTix.Galnelin.DataLayer
#Else
Namespace SolleTix.Galnelin.DataLayer
#End If


    Partial Public Class clsDataLayer


#Region "Existing Methods Modified.."
#Region "Report Parameters"


#End Region
#Region "Holding repotrs Methods"
        Public Function fnGetsHoldingRepScriptwiseSummary() As DataTable

            Dim strQryString As String = ""

            Try

                If conn.State = 0 Then
                    fnAttachConnection(DataBaseType.User, False)
                    conn.Open()
                End If
                If blnOp = False Then
                    strQryString = "Exec Usp_getScriptSumForTotalHold '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""
                Else
                    strQryString = "Exec Usp_getOpScriptSumForTotalHold '" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""
                End If

                Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQryString).Tables(0)

            Catch ex As Exception
                FnLogDlError(ex, strQryString, "clsDataLayer.fnGetsHoldingRepScriptwiseSummary")
                Return Nothing
            Finally
                conn.Close()
            End Try
        End Function

        Public Function fnGetsHoldingRepScriptWithSecurity() As DataTable

            Dim strQryString As String = ""

            Try

                If conn.State = 0 Then
                    fnAttachConnection(DataBaseType.User, False)
                    conn.Open()
                End If
                If blnForPrintRep Then
                    If blnOp = False Then
                        strQryString = "Exec Usp_getScriptDtlForTotalHoldForPrintRep  '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "','" & Replace(strSecurityType, "'", "''") & "'"
                    Else
                        strQryString = "Exec Usp_getOpScriptDtlForTotalHoldForPrintRep  '" & Replace(strCriteria, "'", "''") & "','" & Replace(strSecurityType, "'", "''") & "'"
                    End If
                Else
                    If blnOp = False Then
                        strQryString = "Exec Usp_getScriptSumForTotalHoldBySecurityType '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "','" & Replace(strSecurityType, "'", "''") & "'," & intHoldingType & ""
                    Else
                        strQryString = "Exec Usp_getOpScriptSumForTotalHoldBySecurityType '" & Replace(strCriteria, "'", "''") & "','" & Replace(strSecurityType, "'", "''") & "'," & intHoldingType & ""
                    End If
                End If
                Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQryString).Tables(0)

            Catch ex As Exception

                Return Nothing
            Finally
                conn.Close()
            End Try
        End Function

        Public Property ForPrintReport() As Boolean
            Get
                Return blnForPrintRep
            End Get
            Set(ByVal value As Boolean)
                blnForPrintRep = value
            End Set
        End Property

        Public Function fnGetsHoldingRepScriptWiseDtls() As DataTable

            Dim strQryString As String = ""

            Try

                If conn.State = 0 Then
                    fnAttachConnection(DataBaseType.User, False)
                    conn.Open()
                End If

                If intRepType = 1 Then
                    If blnOp = False Then
                        strQryString = "Exec Usp_getScriptDtlForTotalHold '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "','" & Replace(strScriptType, "'", "''") & "','" & Replace(strSecurityType, "'", "''") & "'"
                    Else
                        strQryString = "Exec Usp_getOpScriptDtlForTotalHold '" & Replace(strCriteria, "'", "''") & "','" & Replace(strScriptType, "'", "''") & "','" & Replace(strSecurityType, "'", "''") & "'"
                    End If
                ElseIf intRepType = 2 Then


                    If blnForPrintRep = True Then
                        If blnOp = False Then
                            strQryString = "Exec Usp_GetReportSourceForLotWiseHoldingforPrintReport     '" & Replace(strSecurityType, "'", "''") & "','" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""

                        Else
                            strQryString = "Exec Usp_GetReportSourceForOPLotWiseHoldingForPrintReport '" & Replace(strSecurityType, "'", "''") & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""
                        End If
                    Else
                        If blnOp = False Then
                            If Not strCriteria = "" Then
                                strCriteria = strCriteria & " And  (Qty <>0 or AMOUNT<>0)"
                            Else
                                strCriteria = strCriteria & " (Qty <>0 or AMOUNT<>0)"
                            End If
                            strQryString = "Exec Usp_GetReportSourceForLotWiseHolding '" & Replace(strScriptType, "'", "''") & "','" & Replace(strSecurityType, "'", "''") & "','" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""

                        Else
                            strQryString = "Exec Usp_GetReportSourceForOPLotWiseHolding '" & Replace(strScriptType, "'", "''") & "','" & Replace(strSecurityType, "'", "''") & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""
                        End If


                    End If
                End If

                Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQryString).Tables(0)

            Catch ex As Exception
                FnLogDlError(ex, strQryString, "clsDataLayer.fnGetsHoldingRepScriptWiseDtls")
                Return Nothing
            Finally
                conn.Close()
            End Try
        End Function

        Public Function fnGetTotalHoldingRepForDtl() As DataTable

            Dim strQryString As String = ""

            Try

                If conn.State = 0 Then
                    fnAttachConnection(DataBaseType.User, False)
                    conn.Open()
                End If

                If blnOp = False Then
                    strQryString = "Exec  Usp_getDetailForLotWiseHold '" & Replace(strCriteria, "'", "''") & "','" & Replace(strCriteria1, "'", "''") & "' ," & intHoldingType & "," & IIf(blnOp = True, 1, 0) & " , " & fnSqlNumber(dlbinvabove) & "," & intHoldingType & ""
                Else
                    strQryString = "Exec Usp_getOpPersonSumForTotalHold '" & Replace(strCriteria, "'", "''") & "','" & Replace(strCriteria1, "'", "''") & "' ," & IIf(blnOp = True, 1, 0) & "," & intHoldingType & " "
                End If
                Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQryString).Tables(0)

            Catch ex As Exception
                FnLogDlError(ex, strQryString, "clsDataLayer.fnGetTotalHoldingRepForDtl")
                Return Nothing
            Finally
                conn.Close()
            End Try
        End Function

#End Region

#Region "Nav Report Method"

        Public Property NavNew() As Boolean
            Get
                Return blnfornavnew
            End Get
            Set(ByVal value As Boolean)
                blnfornavnew = value
            End Set
        End Property

        Public Property US88() As Boolean
            Get
                Return blnUS88
            End Get
            Set(ByVal value As Boolean)
                blnUS88 = value
            End Set
        End Property
        Public Function fnGetpHoldingRepPersonwiseDtlsforNav() As DataTable


            Dim strQryString As String = ""

            Try

                If conn.State = 0 Then
                    fnAttachConnection(DataBaseType.User, False)
                    conn.Open()
                End If



                If intRepType = 1 Then

                    If blnUS88 = True Then

                        If blnfornavnew = True Then

                            If Not strCriteria = "" Then
                                strCriteria = strCriteria & " And (Qty <>0 or Amount <> 0)"
                            Else
                                strCriteria = strCriteria & " (Qty <>0 or Amount <> 0)"
                            End If

                            strQryString = "Exec Usp_GetReportSourceForLotWiseHoldingWithPersonforUS88 " & intCompanyId & ", '" & Replace(strSecurityType, "'", "''") & "','" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""
                        Else
                            strQryString = "Exec Usp_getLotForInvestmentIncreaseforNavforUS88 '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intCompanyId & ",'" & Replace(strScriptType, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "'," & IIf(blnOp = True, 1, 0) & ""

                        End If
                    Else
                        If blnOp = False Then

                            If blnfornavnew = True Then


                                If Not strCriteria = "" Then
                                    strCriteria = strCriteria & " And (Qty <>0 or Amount <> 0)"
                                Else
                                    strCriteria = strCriteria & " (Qty <>0 or Amount <> 0)"
                                End If


                                strQryString = "Exec Usp_GetReportSourceForLotWiseHoldingWithPerson " & intCompanyId & ", '" & Replace(strSecurityType, "'", "''") & "','" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""
                            Else
                                strQryString = "Exec Usp_getLotForInvestmentIncreaseforNav '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intCompanyId & ",'" & Replace(strScriptType, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "'," & IIf(blnOp = True, 1, 0) & ""

                            End If
                        Else

                            If blnfornavnew = True Then
                                strQryString = "Exec Usp_GetReportSourceForOPLotWiseHoldingWithPerson " & intCompanyId & ",'" & Replace(strSecurityType, "'", "''") & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""
                            Else
                                strQryString = "Exec Usp_getLotForInvestmentIncreaseforNav '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intCompanyId & ",'" & Replace(strScriptType, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "'," & IIf(blnOp = True, 1, 0) & ""

                            End If


                        End If

                    End If


                ElseIf intRepType = 2 Then
                    If blnUS88 = True Then
                        strQryString = "Exec Usp_getLotForInvestmentIncreaseforNavforUS88    '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intCompanyId & ",'" & Replace(strScriptType, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "'," & IIf(blnOp = True, 1, 0) & ""

                    Else
                        strQryString = "Exec Usp_getLotForInvestmentIncreaseforNav '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intCompanyId & ",'" & Replace(strScriptType, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "'," & IIf(blnOp = True, 1, 0) & ""

                    End If
                End If

                Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQryString).Tables(0)

            Catch ex As Exception
                FnLogDlError(ex, strQryString, "clsDataLayer.fnGetpHoldingRepPersonwiseDtlsforNav")
                Return Nothing
            Finally
                conn.Close()
            End Try
        End Function

        Public Function fnGetpHoldingRepScriptwiseDtlsforNav() As DataTable

            Dim strQryString As String = ""

            Try

                If conn.State = 0 Then
                    fnAttachConnection(DataBaseType.User, False)
                    conn.Open()
                End If

                If intRepType = 1 Then
                    If blnOp = False Then
                        strQryString = "Exec Usp_getScriptDtlForTotalHoldforNav '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "','" & Replace(strScriptType, "'", "''") & "' ,'" & Replace(strSecurityType, "'", "''") & "'"
                    Else
                        strQryString = "Exec Usp_getOpScriptDtlForTotalHoldforNav '" & Replace(strCriteria, "'", "''") & "','" & Replace(strScriptType, "'", "''") & "','" & Replace(strSecurityType, "'", "''") & "'"
                    End If
                ElseIf intRepType = 2 Then
                    strQryString = "Exec Usp_getLotForInvestmentIncreaseforNav '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intCompanyId & ",'" & Replace(strScriptType, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "'," & IIf(blnOp = True, 1, 0) & ""

                End If


                Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQryString).Tables(0)

            Catch ex As Exception

                Return Nothing
            Finally
                conn.Close()
            End Try
        End Function


#End Region
#End Region


        Public Sub fnTrimScriptName()

            Dim strQry As String = ""

            Try

                If conn.State = 0 Then
                    fnAttachConnection(DataBaseType.User, False)
                    conn.Open()
                End If

                strQry = "Exec usp_TrimScriptName  "

                SqlHelper.ExecuteScalar(conn, CommandType.Text, strQry)

            Catch ex As Exception
                DT = Nothing
            Finally
                conn.Close()
            End Try


        End Sub

        Public Property IgnoreZero() As Boolean
            Get
                Return blnIgnoreZero
            End Get
            Set(ByVal value As Boolean)
                blnIgnoreZero = value
            End Set
        End Property
        Public Function fnGetMarketValuationRepScriptWiseDtls() As DataTable

            Dim strQryString As String = ""

            Try

                If conn.State = 0 Then
                    fnAttachConnection(DataBaseType.User, False)
                    conn.Open()
                End If

                If blnOp = False Then
                    strQryString = "Exec Usp_GetReportSourceForMarketValuationScriptwiseAsOn '" & Replace(strScriptType, "'", "''") & "','" & Replace(strSecurityType, "'", "''") & "','" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ",'" & dtpratedate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"

                Else
                    strQryString = "Exec Usp_GetReportSourceForMarketValuationScriptwiseOp '" & Replace(strScriptType, "'", "''") & "','" & Replace(strSecurityType, "'", "''") & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ",'" & dtpratedate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"

                End If

                Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQryString).Tables(0)

            Catch ex As Exception
                FnLogDlError(ex, strQryString, "clsDataLayer.fnGetMarketValuationRepScriptWiseDtls")
                Return Nothing
            Finally
                conn.Close()
            End Try
        End Function

    End Class

End Namespace
