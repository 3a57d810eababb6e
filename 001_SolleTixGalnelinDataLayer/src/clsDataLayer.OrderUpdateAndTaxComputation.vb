' Saves sales orders and runs an income-tax computation against the user database through the
' data-access helper, all working from class fields that are set before each call. The order save
' wraps three steps in one transaction: a header save, a delete of the order's detail lines and a
' re-insert of each row from DtItemDetails, so the lines are replaced as a whole or not at all.
' The order methods signal failure by returning False or Nothing, while the tax methods rethrow a
' new exception that carries only the original message. Each database method opens the shared
' connection when it is closed and closes it when done, even if it was open on entry.
Imports libDAAB
Imports zxing
Imports LibMsg = SolleTix.Galnelin.Messages.clsLibMessages.eMsgType
Imports SolleTix.Galnelin.Messages
Imports LibDocument = SolleTix.Galnelin.DOC
Imports SolleTix.Galnelin.DOC
Partial Public Class clsDataLayer

#Region " Variables & Objects declaration "


#End Region

#Region " Order "
    ''' <summary>
    ''' Saves the header built from the order fields, then replaces its detail lines, and returns
    ''' True only once the commit has run. On any exception the statement text being run is logged,
    ''' the transaction is rolled back and False is returned. StrMsg receives whatever ErrMsg text
    ''' the header procedure returned.
    ''' </summary>
    Public Function fnUpdateOrder() As Boolean
        Dim cmnd As New SqlClient.SqlCommand
        Dim intCounter As Integer
        Dim ErrString As String
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If
        ' The transaction is begun on the shared connection, so every command below must be given
        ' MyTrans. ADO.NET rejects a command run on a connection that has a pending local
        ' transaction unless that transaction is assigned to it.
        Dim MyTrans As SqlClient.SqlTransaction = conn.BeginTransaction("order Transaction")  '' Begin
        Try


            ErrString = ""
            ' ErrString is both the command text and the text logged on failure, so after an error
            ' the log shows the statement built last. Each string value has its single quotes
            ' doubled, e.g. Dealer's becomes 'Dealer''s', so it stays one literal. The transaction
            ' date is formatted with the invariant culture, so the month abbreviation is English
            ' whatever the machine locale.
            ErrString = "Usp_callSaveOrderHdr  '" & Replace(strTransNo, "'", "''") & "', " &
            "'" & dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," &
            "'" & Replace(strACName, "'", "''") & "'," &
            "'" & Replace(strPartyOrderNo, "'", "''") & "'," &
            "'" & Replace(strDeliverySch, "'", "''") & "','"
            ErrString = ErrString & Replace(strBornBy, "'", "''") & "',"
            ' dtDueDate is a string here. An empty value sends SQL NULL; anything else must parse
            ' through CDate under the current culture, or the save throws and rolls back.
            If dtDueDate = "" Then
                ErrString = ErrString & "NULL,"
            Else
                ErrString = ErrString & "'" & CDate(dtDueDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            End If

            ErrString = ErrString & "'" & Replace(strValidFor, "'", "''") & "','" & Replace(strPaymentTerms, "'", "''") & "',"
            ErrString = ErrString & "'" & Replace(strInspectionAt, "'", "''") & "','"

            ErrString = ErrString & Replace(strSpecialRemark, "'", "''") & "',"

            ' The lock status is sent as the literal 1 or 0, and the company id as an unquoted
            ' number. All header arguments are positional, so their order must match the
            ' procedure's parameter list.
            ErrString = ErrString & intLoggedCompanyID & "," & IIf(blnLock_Status = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "',"

            ErrString = ErrString & "'" & Replace(strCurr, "'",
                        "''") & "',"
            ErrString = ErrString & "'" & Replace(strPlaPreCar, "'",
                        "''") & "','" & Replace(strPortdis1, "'", "''") & "','" & Replace(strPortLo, "'", "''") & "','" & Replace(strPrecar, "'",
                        "''") & "','" & Replace(strVessel, "'",
                        "''") & "','" & Replace(strCif, "'", "''") & "','" & Replace(strConFi, "'",
                        "''") & "','" & Replace(strConOri, "'", "''") & "','" & Replace(strFiaDes, "'",
                                                                                        "''") & "','" & Replace(strPartyPurchase, "'", "''") & "'"
            ErrString = ErrString & ",'" & Replace(strPOExpShipmentTime, "'",
                        "''") & "','" & Replace(strPOExpPacking, "'", "''") & "','" & Replace(strPOExpQaulityStandard, "'", "''") & "'"
            ErrString = ErrString & ",'" & Replace(strDispThro, "'", "''") & "'"
            ' ExecuteDataset is used because the header procedure returns a row. Its ErrMsg goes
            ' to StrMsg and its Ord_TransNo replaces strTransNo, so the delete and inserts below
            ' use the number the procedure returned. If no row comes back, reading row 0 throws
            ' and the whole save rolls back.
            Dim ds As DataSet = SqlHelper.ExecuteDataset(MyTrans, CommandType.Text, ErrString)
            StrMsg = ds.Tables(0).Rows(0).Item("ErrMsg").ToString
            strTransNo = ds.Tables(0).Rows(0).Item("Ord_TransNo")


            '''''' delete order detail
            ErrString = "USP_DeleteOrderDtl  '" & Replace(strTransNo, "'",
                        "''") & "'," & intLoggedCompanyID & ""
            ' Existing detail lines for this order and company are removed before the re-insert,
            ' so edited and removed rows in DtItemDetails are reflected. Because this runs inside
            ' the transaction, a later insert failure restores the old lines.
            SqlHelper.ExecuteNonQuery(MyTrans, CommandType.Text, ErrString)

            With DtItemDetails
                For intCounter = 0 To .Rows.Count - 1
                    With DtItemDetails.Rows(intCounter)
                        ' Detail values are bound as parameters, so they need no quote escaping.
                        ' Column names must match DtItemDetails exactly, including "Item Name" and
                        ' "Tax %". CStr on a DBNull item name or remark throws, which rolls back
                        ' the entire order.
                        ErrString = "Usp_SaveOrderDtl  @TransNo, @ItemName, @Units, @Basic, @Amount, @Remark, @TaxPer, @Packing, @Other, @ComID"
                        SqlHelper.ExecuteNonQuery(MyTrans, CommandType.Text, ErrString,
                            New SqlClient.SqlParameter("@TransNo", strTransNo),
                            New SqlClient.SqlParameter("@ItemName", CStr(.Item("Item Name"))),
                            New SqlClient.SqlParameter("@Units", .Item("Units")),
                            New SqlClient.SqlParameter("@Basic", .Item("Basic")),
                            New SqlClient.SqlParameter("@Amount", .Item("Amount")),
                            New SqlClient.SqlParameter("@Remark", CStr(.Item("Remark"))),
                            New SqlClient.SqlParameter("@TaxPer", .Item("Tax %")),
                            New SqlClient.SqlParameter("@Packing", .Item("Packing")),
                            New SqlClient.SqlParameter("@Other", .Item("Other")),
                            New SqlClient.SqlParameter("@ComID", intLoggedCompanyID))
                    End With
                Next
            End With
            ' The result is set to True before Commit; if Commit throws, the catch sets it back to
            ' False.
            fnUpdateOrder = True
            MyTrans.Commit()
        Catch ex As Exception
            FnLogDlError(ex, ErrString, "clsDataLayer.fnUpdateOrder")
            MyTrans.Rollback()
            fnUpdateOrder = False
        End Try
        ' The connection is closed and the transaction disposed on both the success and the
        ' failure path.
        conn.Close()
        MyTrans.Dispose()
    End Function

    ''' <summary>
    ''' Returns the first table from the local GST order-number procedure for the logged-in company.
    ''' On any error it returns Nothing without logging.
    ''' </summary>
    Public Function fnSuggestLocalOrderNoGST() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The company id is appended unquoted as a numeric argument.
            strSql = " USP_GenerateLocalOrderNo_GST " & intLoggedCompanyID & ""
            fnSuggestLocalOrderNoGST = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnSuggestLocalOrderNoGST = Nothing
        End Try
        conn.Close()
    End Function
    ''' <summary>
    ''' Looks up item rows by strTransNo and strRefInvNo, so both must be set first. On any error
    ''' it returns Nothing without logging.
    ''' </summary>
    Public Function fnGetItemDetailsforTransOrRef() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = " Usp_GetItemDetailsforTransOrRef '" & Replace(strTransNo, "'", "''") & "', '" & Replace(strRefInvNo, "'", "''") & "'"
            fnGetItemDetailsforTransOrRef = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnGetItemDetailsforTransOrRef = Nothing
        End Try
        conn.Close()
    End Function

#End Region

#Region " Tax Calculator "
    ''' <summary>
    ''' These are plain accessors over class fields. The tax calls below read only the assessment
    ''' year, age category, regime, the four gender and age flags and the loss set-off flag. The
    ''' income, tax and balance properties are not filled by those calls, whose results come back as
    ''' DataSets.
    ''' </summary>
    Public Property Asst_Year As String
        Get
            Return strAsstYear
        End Get
        Set(value As String)
            strAsstYear = value
        End Set
    End Property
    Public Property Age_Category As String
        Get
            Return strAgeCategory
        End Get
        Set(value As String)
            strAgeCategory = value
        End Set
    End Property

    Public Property Tax_Regime As String
        Get
            Return strTaxRegime
        End Get
        Set(value As String)
            strTaxRegime = value
        End Set
    End Property

    ''' <summary>
    ''' IsMale and IsFemale are independent fields. Nothing here keeps them mutually exclusive, and
    ''' each is sent as its own 1/0 argument.
    ''' </summary>
    Public Property IsMale As Boolean
        Get
            Return blnIsMale
        End Get
        Set(value As Boolean)
            blnIsMale = value
        End Set
    End Property

    Public Property IsFemale As Boolean
        Get
            Return blnIsFemale
        End Get
        Set(value As Boolean)
            blnIsFemale = value
        End Set
    End Property

    ''' <summary>
    ''' IsSenior, IsSuperSenior and Age_Category are stored and sent separately, with no consistency
    ''' check between them.
    ''' </summary>
    Public Property IsSenior As Boolean
        Get
            Return blnIsSenior
        End Get
        Set(value As Boolean)
            blnIsSenior = value
        End Set
    End Property

    Public Property IsSuperSenior As Boolean
        Get
            Return blnIsSuperSenior
        End Get
        Set(value As Boolean)
            blnIsSuperSenior = value
        End Set
    End Property

    Public Property Allow_Loss_SetOff As Boolean
        Get
            Return blnAllowLossSetOff
        End Get
        Set(value As Boolean)
            blnAllowLossSetOff = value
        End Set
    End Property

    Public Property Income_From_Salary As Decimal
        Get
            Return decIncome_From_Salary
        End Get
        Set(value As Decimal)
            decIncome_From_Salary = value
        End Set
    End Property

    Public Property Std_Deduction As Decimal
        Get
            Return decStd_Deduction
        End Get
        Set(value As Decimal)
            decStd_Deduction = value
        End Set
    End Property

    Public Property Net_Salary As Decimal
        Get
            Return decNet_Salary
        End Get
        Set(value As Decimal)
            decNet_Salary = value
        End Set
    End Property

    Public Property Income_From_Business As Decimal
        Get
            Return decIncome_From_Business
        End Get
        Set(value As Decimal)
            decIncome_From_Business = value
        End Set
    End Property

    Public Property STCG_111A As Decimal
        Get
            Return decSTCG_111A
        End Get
        Set(value As Decimal)
            decSTCG_111A = value
        End Set
    End Property

    Public Property LTCG_112A As Decimal
        Get
            Return decLTCG_112A
        End Get
        Set(value As Decimal)
            decLTCG_112A = value
        End Set
    End Property

    Public Property Income_From_Other_Sources As Decimal
        Get
            Return decIncome_From_Other_Sources
        End Get
        Set(value As Decimal)
            decIncome_From_Other_Sources = value
        End Set
    End Property

    Public Property Gross_Total_Income As Decimal
        Get
            Return decGross_Total_Income
        End Get
        Set(value As Decimal)
            decGross_Total_Income = value
        End Set
    End Property

    Public Property Total_VIA_Deductions As Decimal
        Get
            Return decTotal_VIA_Deductions
        End Get
        Set(value As Decimal)
            decTotal_VIA_Deductions = value
        End Set
    End Property

    Public Property Total_Income_Before_Round As Decimal
        Get
            Return decTotal_Income_Before_Round
        End Get
        Set(value As Decimal)
            decTotal_Income_Before_Round = value
        End Set
    End Property

    Public Property Total_Income_Rounded As Decimal
        Get
            Return decTotal_Income_Rounded
        End Get
        Set(value As Decimal)
            decTotal_Income_Rounded = value
        End Set
    End Property

    Public Property Normal_Income_For_Tax As Decimal
        Get
            Return decNormal_Income_For_Tax
        End Get
        Set(value As Decimal)
            decNormal_Income_For_Tax = value
        End Set
    End Property

    Public Property Slab_Tax As Decimal
        Get
            Return decSlab_Tax
        End Get
        Set(value As Decimal)
            decSlab_Tax = value
        End Set
    End Property

    Public Property Tax_STCG_111A As Decimal
        Get
            Return decTax_STCG_111A
        End Get
        Set(value As Decimal)
            decTax_STCG_111A = value
        End Set
    End Property

    Public Property Tax_LTCG_112A As Decimal
        Get
            Return decTax_LTCG_112A
        End Get
        Set(value As Decimal)
            decTax_LTCG_112A = value
        End Set
    End Property

    Public Property Rebate_87A As Decimal
        Get
            Return decRebate_87A
        End Get
        Set(value As Decimal)
            decRebate_87A = value
        End Set
    End Property

    Public Property Surcharge As Decimal
        Get
            Return decSurcharge
        End Get
        Set(value As Decimal)
            decSurcharge = value
        End Set
    End Property

    Public Property Cess As Decimal
        Get
            Return decCess
        End Get
        Set(value As Decimal)
            decCess = value
        End Set
    End Property

    Public Property Total_Tax As Decimal
        Get
            Return decTotal_Tax
        End Get
        Set(value As Decimal)
            decTotal_Tax = value
        End Set
    End Property

    Public Property TDS_Others As Decimal
        Get
            Return decTDS_Others
        End Get
        Set(value As Decimal)
            decTDS_Others = value
        End Set
    End Property

    Public Property Advance_Tax As Decimal
        Get
            Return decAdvance_Tax
        End Get
        Set(value As Decimal)
            decAdvance_Tax = value
        End Set
    End Property

    Public Property Self_Assessment_Tax As Decimal
        Get
            Return decSelf_Assessment_Tax
        End Get
        Set(value As Decimal)
            decSelf_Assessment_Tax = value
        End Set
    End Property

    Public Property Total_Prepaid_Taxes As Decimal
        Get
            Return decTotal_Prepaid_Taxes
        End Get
        Set(value As Decimal)
            decTotal_Prepaid_Taxes = value
        End Set
    End Property

    Public Property Tax_Before_Interest As Decimal
        Get
            Return decTax_Before_Interest
        End Get
        Set(value As Decimal)
            decTax_Before_Interest = value
        End Set
    End Property

    Public Property Refund_Due As Decimal
        Get
            Return decRefund_Due
        End Get
        Set(value As Decimal)
            decRefund_Due = value
        End Set
    End Property

    Public Property Balance_Tax_Payable As Decimal
        Get
            Return decBalance_Tax_Payable
        End Get
        Set(value As Decimal)
            decBalance_Tax_Payable = value
        End Set
    End Property

    ' Loss Carry Forward Properties
    Public Property LTCG_Loss_CarryForward As Decimal
        Get
            Return decLTCG_Loss_CarryForward
        End Get
        Set(value As Decimal)
            decLTCG_Loss_CarryForward = value
        End Set
    End Property

    Public Property STCG_Loss_CarryForward As Decimal
        Get
            Return decSTCG_Loss_CarryForward
        End Get
        Set(value As Decimal)
            decSTCG_Loss_CarryForward = value
        End Set
    End Property

    Public Property User_ID As String
        Get
            Return strUser_ID
        End Get
        Set(value As String)
            strUser_ID = value
        End Set
    End Property

    ''' <summary>
    ''' The gains, losses and net-taxable values are separate stored fields beside STCG_111A and
    ''' LTCG_112A. No code here derives one from the others.
    ''' </summary>
    Public Property STCG_111A_Gains As Decimal
        Get
            Return decSTCG_111A_Gains
        End Get
        Set(value As Decimal)
            decSTCG_111A_Gains = value
        End Set
    End Property

    Public Property STCG_111A_Losses As Decimal
        Get
            Return decSTCG_111A_Losses
        End Get
        Set(value As Decimal)
            decSTCG_111A_Losses = value
        End Set
    End Property

    Public Property STCG_111A_Net_Taxable As Decimal
        Get
            Return decSTCG_111A_Net_Taxable
        End Get
        Set(value As Decimal)
            decSTCG_111A_Net_Taxable = value
        End Set
    End Property

    Public Property LTCG_112A_Gains As Decimal
        Get
            Return decLTCG_112A_Gains
        End Get
        Set(value As Decimal)
            decLTCG_112A_Gains = value
        End Set
    End Property

    Public Property LTCG_112A_Losses As Decimal
        Get
            Return decLTCG_112A_Losses
        End Get
        Set(value As Decimal)
            decLTCG_112A_Losses = value
        End Set
    End Property

    Public Property LTCG_112A_Net_Taxable As Decimal
        Get
            Return decLTCG_112A_Net_Taxable
        End Get
        Set(value As Decimal)
            decLTCG_112A_Net_Taxable = value
        End Set
    End Property

    Public Property Income_From_House_Property As Decimal
        Get
            Return decIncome_From_House_Property
        End Get
        Set(value As Decimal)
            decIncome_From_House_Property = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the computation procedure for intCompanyId. This is a different field from the
    ''' intLoggedCompanyID used by the order methods, so it must be set separately. Booleans become
    ''' 1 or 0 and string arguments have their quotes doubled. Arguments are named, so their order
    ''' need not follow the procedure's parameter list. Returns the procedure's whole DataSet.
    ''' </summary>
    Public Function fnRunTaxComputation() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "EXEC appschema.Usp_RunComputationFromDetailTables " &
                     "@ComID = " & intCompanyId & ", " &
                     "@Asst_Year = '" & Replace(strAsstYear, "'", "''") & "', " &
                     "@Age_Category = '" & Replace(strAgeCategory, "'", "''") & "', " &
                     "@Tax_Regime = '" & Replace(strTaxRegime, "'", "''") & "', " &
                     "@IsMale = " & IIf(blnIsMale = True, 1, 0) & ", " &
                     "@IsFemale = " & IIf(blnIsFemale = True, 1, 0) & ", " &
                     "@IsSenior = " & IIf(blnIsSenior = True, 1, 0) & ", " &
                     "@IsSuperSenior = " & IIf(blnIsSuperSenior = True, 1, 0) & ", " &
                     "@Allow_Loss_SetOff = " & IIf(blnAllowLossSetOff = True, 1, 0)
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ' The new exception keeps only the message text, not the original exception type or
            ' stack. The Finally block still closes the connection.
            Throw New Exception("Error in Tax Computation: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the detail-data check for intCompanyId and the assessment year. It returns the
    ''' procedure's DataSet without interpreting it, leaving the caller to read its tables.
    ''' </summary>
    Public Function fnCheckDetailDataExists() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "EXEC appschema.Usp_CheckDetailDataExists " &
                     "@ComID = " & intCompanyId & ", " &
                     "@Asst_Year = '" & Replace(strAsstYear, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception("Error checking detail data: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns whether a computation exists for the company, year and regime, and passes its id
    ''' back through intCompID. The batch declares two variables and lets the procedure fill them as
    ''' OUTPUT parameters. It then selects them as a one-row result, which lets a text command read
    ''' output values through ExecuteDataset.
    ''' </summary>
    Public Function fnCheckComputationExists(ByRef intCompID As Integer) As Boolean
        Dim blnExists As Boolean = False
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "DECLARE @ExistsFlag BIT, @OutputCompID INT; " &
                     "EXEC appschema.Usp_CheckComputationExists " &
                     "@ComID = " & intCompanyId & ", " &
                     "@Asst_Year = '" & Replace(strAsstYear, "'", "''") & "', " &
                     "@Tax_Regime = '" & Replace(strTaxRegime, "'", "''") & "', " &
                     "@Exists = @ExistsFlag OUTPUT, " &
                     "@Comp_ID = @OutputCompID OUTPUT; " &
                     "SELECT @ExistsFlag AS RecordExists, @OutputCompID AS ComputationID;"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            ' intCompID is written only when a row comes back; otherwise it keeps the caller's
            ' value and False is returned. CBool and CInt throw on DBNull, so a NULL flag or id
            ' surfaces as the wrapped exception rather than as False.
            If ds.Tables(0).Rows.Count > 0 Then
                blnExists = CBool(ds.Tables(0).Rows(0)("RecordExists"))
                intCompID = CInt(ds.Tables(0).Rows(0)("ComputationID"))
            End If
        Catch ex As Exception
            Throw New Exception("Error checking computation: " & ex.Message)
        Finally
            conn.Close()
        End Try
        Return blnExists
    End Function

#End Region

End Class
