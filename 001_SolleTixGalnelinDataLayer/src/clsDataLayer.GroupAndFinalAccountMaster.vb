' Reads, updates and deletes group and final-account master records through stored procedures,
' checks whether those records are in use or duplicated, and holds company detail properties, all
' on the clsDataLayer partial class. Each database method takes its inputs from fields of the
' class that must be set before the call. It builds one statement text naming a procedure, with
' single quotes doubled in the string fields it quotes, and runs it through SqlHelper on the
' shared conn, closing conn in Finally. Failures come back through the return value, which per
' method is False, True, Nothing, an empty string or text starting with Error:-. The two delete
' methods and the two in-use checks also show the exception message in a message box.
Imports System.Data.SqlClient
Imports libDAAB

Partial Public Class clsDataLayer

    ''' <summary>
    ''' Answers whether any account row comes back for the group in strGroupName within company
    ''' intLoggedCompanyID, so both fields must be set first. A null DataSet counts as no accounts.
    ''' A DataSet with no tables makes Tables(0) throw, which lands in the Catch below.
    ''' </summary>
    Public Function fnCheckAccountExistForThisGroup() As Boolean
        Dim strsql As String
        Try

            ' Only the Closed state triggers fnAttachConnection and Open. An already open conn is
            ' reused without reattaching, and the Finally still closes it, so a caller that held
            ' conn open finds it closed afterwards. Every method in this file follows this
            ' pattern.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Replace doubles each single quote so the name stays one literal: with company 3 and
            ' group Debtor's the text becomes Execute Usp_CheckAccountExistForThisGroup
            ' 3,'Debtor''s'.
            strsql = "Execute Usp_CheckAccountExistForThisGroup " & intLoggedCompanyID & ",'" & Replace(strGroupName, "'", "''") & "'"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strsql)
            If Not ds Is Nothing Then
                ' Only the row count is read, never the columns, so one matching row is enough for
                ' True.
                If ds.Tables(0).Rows.Count > 0 Then
                    fnCheckAccountExistForThisGroup = True
                Else
                    fnCheckAccountExistForThisGroup = False
                End If
            Else
                fnCheckAccountExistForThisGroup = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message)  'show the error meesage
            ' A failure returns True, after the message box, so a caller guarding deletion
            ' treats the group as still in use.
            fnCheckAccountExistForThisGroup = True 'return as true 
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the group whose key is in intId, which is passed unquoted to Usp_DeleteGroup_Master,
    ''' for example Execute Usp_DeleteGroup_Master 14. On an exception the message is shown and
    ''' False returned.
    ''' </summary>
    Public Function fnDeleteGroupMaster() As Boolean
        Dim strsql As String
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strsql = "Execute Usp_DeleteGroup_Master " & intId
            ' The row count from ExecuteNonQuery is assigned to the Boolean result and then
            ' replaced by the Return True that follows. The caller therefore gets True whenever
            ' the statement ran without an exception, whatever number of rows it touched.
            fnDeleteGroupMaster = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strsql)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)  'show the error meesage
            Return False 'return as false 
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Looks for rows linking groups to the final account named in strName within
    ''' intLoggedCompanyID, and any row gives True. Unlike the group-account check above, an
    ''' exception gives False after the message box. That is the same answer as finding no rows, so
    ''' the result alone cannot tell the two apart.
    ''' </summary>
    Public Function fnCheckGroupExistForThisFinalAccount() As Boolean
        Dim strsql As String
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The quoted name uses the same quote doubling as the group check, and the company id
            ' goes in bare.
            strsql = "Execute Usp_CheckGroupExistForThisFinalAccount " & intLoggedCompanyID & ",'" & Replace(strName, "'", "''") & "'"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strsql)
            If Not ds Is Nothing Then
                If ds.Tables(0).Rows.Count > 0 Then
                    fnCheckGroupExistForThisFinalAccount = True
                Else
                    fnCheckGroupExistForThisFinalAccount = False
                End If
            Else
                fnCheckGroupExistForThisFinalAccount = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message)  'show the error meesage
            fnCheckGroupExistForThisFinalAccount = False 'return as false 
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same shape as fnDeleteGroupMaster but calls Usp_DeleteFinalAccount_Master: intId goes in
    ''' unquoted, and True means only that no exception was raised.
    ''' </summary>
    Public Function fnDeleteFinalAccountMaster() As Boolean
        Dim strsql As String
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strsql = "Execute Usp_DeleteFinalAccount_Master " & intId
            fnDeleteFinalAccountMaster = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strsql)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)  'show the error meesage
            Return False 'return as false 
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the first cell that Usp_CallDuplicateFinalAccount yields, converted to String, so
    ''' what counts as a duplicate answer is decided by the procedure. Its arguments are intId, the
    ''' quoted strName and intCompanyId, which is not the intLoggedCompanyID used by the in-use
    ''' checks. On failure the text is Error:- followed by the whole exception text, stack trace
    ''' included, so a caller has to test for that prefix before using the value.
    ''' </summary>
    Public Function fnIsDuplicateFinalAccount() As String
        Dim strsql As String = ""

        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' With intId 0, strName Bank's and intCompanyId 2 the text is Execute
            ' Usp_CallDuplicateFinalAccount 0,'Bank''s',2. The trailing empty string adds nothing.
            strsql = "Execute Usp_CallDuplicateFinalAccount " & intId & ",'" & Replace(strName, "'", "''") & "'," & intCompanyId & ""
            fnIsDuplicateFinalAccount = SqlHelper.ExecuteScalar(conn, CommandType.Text, strsql)

        Catch ex As Exception
            fnIsDuplicateFinalAccount = "Error:- " & ex.ToString

        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Mirrors fnIsDuplicateFinalAccount for groups, with the same three fields in the same order,
    ''' the same String result and the same Error:- prefix on failure.
    ''' </summary>
    Public Function fnIsDuplicateGroup() As String
        Dim strsql As String = ""

        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strsql = "Execute Usp_CallDuplicateGroup " & intId & ",'" & Replace(strName, "'", "''") & "'," & intCompanyId & ""
            fnIsDuplicateGroup = SqlHelper.ExecuteScalar(conn, CommandType.Text, strsql)
        Catch ex As Exception
            fnIsDuplicateGroup = "Error:- " & ex.ToString

        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends sixteen positional values to Usp_UpdateGroup_Master, so their order must match the
    ''' procedure's parameter list: strName, strType, strremark, intOrderNo, strGroupName,
    ''' intScheduled, intContDtl, blnLock_Status, strUserID, intSnapShot, intId, intAgDtl,
    ''' strIT_Head, strIT_Schedule, blnIs_Disallow, strDisallow_Section. True means no exception.
    ''' Failures return False with no message box.
    ''' </summary>
    Public Function fnUpdateGroupMaster() As Boolean
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' String values are wrapped in quotes with their own quotes doubled, while numbers
            ' such as intOrderNo go in bare.
            strSql = "Execute Usp_UpdateGroup_Master '" & Replace(strName, "'", "''") & "', '"
            strSql += Replace(strType, "'", "''") & "', '" & Replace(strremark, "'", "''") & "', " & intOrderNo & ", '"
            ' Each flag is sent as 1 when it equals True and 0 otherwise, so a set scheduled flag
            ' appends , 1 here.
            strSql &= Replace(strGroupName, "'", "''") & "', " & IIf(intScheduled = True, 1, 0)
            strSql &= ", " & IIf(intContDtl = True, 1, 0) & ", " & IIf(blnLock_Status = True, 1, 0)
            strSql &= ", '" & Replace(strUserID, "'", "''") & "'"
            strSql &= "," & IIf(intSnapShot = True, 1, 0) & "," & intId & ""
            strSql &= "," & IIf(intAgDtl = True, 1, 0)
            ' An empty IT head is sent as the SQL keyword NULL rather than an empty literal. In VB
            ' a Nothing string also equals "", so Nothing is sent as NULL too. With A1 this
            ' appends ,'A1' and with "" it appends ,NULL.
            strSql &= "," & IIf(strIT_Head = "", "NULL", "'" & Replace(strIT_Head, "'", "''") & "'")
            strSql &= "," & IIf(strIT_Schedule = "", "NULL", "'" & Replace(strIT_Schedule, "'", "''") & "'")
            strSql &= "," & IIf(blnIs_Disallow = True, 1, 0)
            ' Follows the same empty-to-NULL rule as the IT head and schedule, while the disallow
            ' flag before it uses the 1 or 0 rule.
            strSql &= "," & IIf(strDisallow_Section = "", "NULL", "'" & Replace(strDisallow_Section, "'", "''") & "'")

            fnUpdateGroupMaster = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sends eight positional values: strName, intGrpId, strremark, intOrderNo, blnLock_Status as 1
    ''' or 0, strUserID, intId and intCompanyId. Unlike the group update, an empty remark is sent as
    ''' '' and not NULL. True means no exception, and errors return False silently.
    ''' </summary>
    Public Function fnUpdateFinalAccountMaster() As Boolean
        Dim strSql As String
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' With name Sales, group 4, empty remark, order 2, locked, user admin, id 9 and
            ' company 1 the text is Execute Usp_UpdateFinalAccount_Master 'Sales', 4, '', 2, 1,
            ' 'admin',9,1.
            strSql = "Execute Usp_UpdateFinalAccount_Master '" & Replace(strName, "'", "''")
            strSql &= "', " & intGrpId & ", "
            strSql &= "'" & Replace(strremark, "'", "''") & "', " & intOrderNo & ", "
            strSql &= IIf(blnLock_Status = True, 1, 0)
            strSql &= ", '" & Replace(strUserID, "'", "''")
            strSql &= "'," & intId & "," & intCompanyId

            fnUpdateFinalAccountMaster = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes strCriteria and strCriteria1 as two quoted strings to Usp_SaveFaTypeMasterIsExpand.
    ''' Their content and format are whatever the procedure expects, since nothing here checks them.
    ''' True means no exception.
    ''' </summary>
    Public Function fnUpDateIsExpand() As Boolean
        Dim strSql As String

        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_SaveFaTypeMasterIsExpand '" & Replace(strCriteria, "'", "''") & "','" & Replace(strCriteria1, "'", "''") & "'"

            fnUpDateIsExpand = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the DataSet from Usp_getFaType, or Nothing on any error, so a caller must test for
    ''' Nothing before reading its tables.
    ''' </summary>
    Public Function fngetBstHead() As DataSet
        Dim dbdt As New DataTable
        Dim ds As New DataSet
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The procedure name is the whole batch, with no Execute keyword, which SQL Server
            ' accepts because it is the first statement. strSql is not declared in this method, so
            ' the text is written to a variable declared outside it and stays there after the
            ' call.
            strSql = "Usp_getFaType "
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return ds
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the scalar from USP_GETAGINGVAL converted to Boolean. A nonzero number gives True,
    ''' and zero or Nothing gives False. The conversion runs inside the Try, so a value that cannot
    ''' convert, such as DBNull, throws there and also yields False, the same as an error.
    ''' </summary>
    Public Function fnAgingValue() As Boolean

        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Uses the same outer strSql variable as fngetBstHead.
            strSql = "EXECUTE USP_GETAGINGVAL "
            Return SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try

    End Function

#Region "Propertis of clsDatalayer for Company"

    ''' <summary>
    ''' Each property in this region only returns or stores one field declared elsewhere in the
    ''' class. None of them checks or trims the value or touches the database, so a value stays
    ''' until it is set again.
    ''' </summary>
    Public Property CoDivCode() As String
        Get
            Return strCoDivCode
        End Get
        Set(ByVal Value As String)
            strCoDivCode = Value
        End Set
    End Property

    Public Property CoRangeCode() As String
        Get
            Return strCoRangeCode
        End Get
        Set(ByVal Value As String)
            strCoRangeCode = Value
        End Set
    End Property

    Public Property CoAcCode() As String
        Get
            Return strCoAcCode
        End Get
        Set(ByVal Value As String)
            strCoAcCode = Value
        End Set
    End Property

    Public Property ServiceAcCode() As String
        Get
            Return strServiceAcCode
        End Get
        Set(ByVal Value As String)
            strServiceAcCode = Value
        End Set
    End Property

    Public Property GSTINNo() As String
        Get
            Return strGSTINNo
        End Get
        Set(ByVal Value As String)
            strGSTINNo = Value
        End Set
    End Property

    ''' <summary>
    ''' The property applies no range to the percentage, so a negative value or one above 100 is
    ''' kept as given.
    ''' </summary>
    Public Property GSTPer() As Double
        Get
            Return dblGSTPer
        End Get
        Set(ByVal Value As Double)
            dblGSTPer = Value
        End Set
    End Property

    Public Property CoCommCode() As String
        Get
            Return strCoCommCode
        End Get
        Set(ByVal Value As String)
            strCoCommCode = Value
        End Set
    End Property

    Public Property CoCatgCode() As String
        Get
            Return strCoCatgCode
        End Get
        Set(ByVal Value As String)
            strCoCatgCode = Value
        End Set
    End Property

    Public Property CoECessCode() As String
        Get
            Return strCoECessCode
        End Get
        Set(ByVal Value As String)
            strCoECessCode = Value
        End Set
    End Property

    Public Property CoHcessCode() As String
        Get
            Return strCoHCessCode
        End Get
        Set(ByVal Value As String)
            strCoHCessCode = Value
        End Set
    End Property

    Public Property RegAddr() As String
        Get
            Return strregaddr
        End Get
        Set(ByVal Value As String)
            strregaddr = Value
        End Set
    End Property

    Public Property AuthHead() As String
        Get
            Return strauthhead
        End Get
        Set(ByVal Value As String)
            strauthhead = Value
        End Set
    End Property
    Public Property Authamt() As String
        Get
            Return dblauthamt
        End Get
        Set(ByVal Value As String)
            dblauthamt = Value
        End Set
    End Property

    Public Property TDSPerson() As String
        Get
            Return strTDSPerson
        End Get
        Set(ByVal Value As String)
            strTDSPerson = Value
        End Set
    End Property

    Public Property TDSDesig() As String
        Get
            Return strTDSDesig
        End Get
        Set(ByVal Value As String)
            strTDSDesig = Value
        End Set
    End Property

    Public Property BSRCode() As String
        Get
            Return strBSRCode
        End Get
        Set(ByVal Value As String)
            strBSRCode = Value
        End Set
    End Property

    Public Property BackupFilePath() As String
        Get
            Return strBackupPath
        End Get
        Set(ByVal Value As String)
            strBackupPath = Value
        End Set
    End Property
    ''' <summary>
    ''' Date is a value type and cannot hold Nothing, so an unset field reads back as Date's default
    ''' value, which the property cannot tell apart from a stored one.
    ''' </summary>
    Public Property BirtDate() As Date
        Get
            Return dtpBirtDate
        End Get
        Set(ByVal value As Date)
            dtpBirtDate = value
        End Set
    End Property
    Public Property Country() As String
        Get
            Return strCountry
        End Get
        Set(ByVal Value As String)
            strCountry = Value
        End Set
    End Property
    Public Property Nri() As Boolean
        Get
            Return IsNri
        End Get
        Set(ByVal Value As Boolean)
            IsNri = Value
        End Set
    End Property
    Public Property IsMarkrting() As Boolean
        Get
            Return blnMarketing
        End Get
        Set(ByVal Value As Boolean)
            blnMarketing = Value
        End Set
    End Property

    Public Property TDSBankName() As String
        Get
            Return strTDSBankName
        End Get
        Set(ByVal Value As String)
            strTDSBankName = Value
        End Set
    End Property
    Public Property TDSSurChargePer() As Double
        Get
            Return dblTDSSurChargePer
        End Get
        Set(ByVal Value As Double)
            dblTDSSurChargePer = Value
        End Set
    End Property
    Public Property TDSCessPer() As Double
        Get
            Return dblTDSCessPer
        End Get
        Set(ByVal Value As Double)
            dblTDSCessPer = Value
        End Set
    End Property
    Public Property Pan() As String
        Get
            Return strPan
        End Get
        Set(ByVal Value As String)
            strPan = Value
        End Set
    End Property

    Public Property Circle() As String
        Get
            Return strCircle
        End Get
        Set(ByVal Value As String)
            strCircle = Value
        End Set
    End Property

    Public Property EccNo() As String
        Get
            Return strEccNo
        End Get
        Set(ByVal Value As String)
            strEccNo = Value
        End Set
    End Property

    Public Property TDSAcNo() As String
        Get
            Return strTDSAcNo
        End Get
        Set(ByVal Value As String)
            strTDSAcNo = Value
        End Set
    End Property

    Public Property TDSPersonDesg() As String
        Get
            Return strTDSPersonDesg
        End Get
        Set(ByVal Value As String)
            strTDSPersonDesg = Value
        End Set
    End Property

    Public Property TDSPersonName() As String
        Get
            Return strTDSPersonName
        End Get
        Set(ByVal Value As String)
            strTDSPersonName = Value
        End Set
    End Property

    Public Property IsInventoryMaintained() As Boolean
        Get
            Return blnInventory
        End Get
        Set(ByVal Value As Boolean)
            blnInventory = Value
        End Set
    End Property

    Public Property GroupCompanies() As String
        Get
            Return strGroupCos
        End Get
        Set(ByVal Value As String)
            strGroupCos = Value
        End Set
    End Property

    Public Property ExpAuthPerson() As String
        Get
            Return strExpAuthPerson
        End Get
        Set(ByVal Value As String)
            strExpAuthPerson = Value
        End Set
    End Property

    Public Property ExpAuthDesg() As String
        Get
            Return strExpAuthDesg
        End Get
        Set(ByVal Value As String)
            strExpAuthDesg = Value
        End Set
    End Property

    Public Property ExpAuthAddress() As String
        Get
            Return strExpAuthAddress
        End Get
        Set(ByVal Value As String)
            strExpAuthAddress = Value
        End Set
    End Property

    Public Property Bank1() As String
        Get
            Return strBank1
        End Get
        Set(ByVal Value As String)
            strBank1 = Value
        End Set
    End Property

    Public Property Bank1Address() As String
        Get
            Return strBank1Address
        End Get
        Set(ByVal Value As String)
            strBank1Address = Value
        End Set
    End Property

    Public Property Bank1PayTerms() As String
        Get
            Return strBank1PayTerms
        End Get
        Set(ByVal Value As String)
            strBank1PayTerms = Value
        End Set
    End Property

    Public Property Bank2() As String
        Get
            Return strBank2
        End Get
        Set(ByVal Value As String)
            strBank2 = Value
        End Set
    End Property

    Public Property Bank2Address() As String
        Get
            Return strBank2Address
        End Get
        Set(ByVal Value As String)
            strBank2Address = Value
        End Set
    End Property

    Public Property Bank2PayTerms() As String
        Get
            Return strBank2PayTerms
        End Get
        Set(ByVal Value As String)
            strBank2PayTerms = Value
        End Set
    End Property

    Public Property IECode() As String
        Get
            Return strIECode
        End Get
        Set(ByVal Value As String)
            strIECode = Value
        End Set
    End Property

    Public Property RBICode() As String
        Get
            Return strRBICode
        End Get
        Set(ByVal Value As String)
            strRBICode = Value
        End Set
    End Property

    Public Property DepbCode() As String
        Get
            Return strDepbCode
        End Get
        Set(ByVal Value As String)
            strDepbCode = Value
        End Set
    End Property

    Public Property RCMC() As String
        Get
            Return strRCMC
        End Get
        Set(ByVal Value As String)
            strRCMC = Value
        End Set
    End Property

    Public Property CoDrugLic1() As String
        Get
            Return strCoDrugLic1
        End Get
        Set(ByVal Value As String)
            strCoDrugLic1 = Value
        End Set
    End Property

    Public Property CoDrugLic2() As String
        Get
            Return strCoDrugLic2
        End Get
        Set(ByVal Value As String)
            strCoDrugLic2 = Value
        End Set
    End Property

    Public Property SCAmount() As Double
        Get
            Return dblSCAmt
        End Get
        Set(ByVal Value As Double)
            dblSCAmt = Value
        End Set
    End Property

    Public Property SCAccountHead() As String
        Get
            Return strSCAcHead
        End Get
        Set(ByVal Value As String)
            strSCAcHead = Value
        End Set
    End Property

    Public Property Greetings() As String
        Get
            Return strGreetings
        End Get
        Set(ByVal Value As String)
            strGreetings = Value
        End Set
    End Property

    Public Property City() As String
        Get
            Return strCity
        End Get
        Set(ByVal Value As String)
            strCity = Value
        End Set
    End Property

    Public Property PinCode() As String
        Get
            Return strPinCode
        End Get
        Set(ByVal Value As String)
            strPinCode = Value
        End Set
    End Property

    Public Property Active_Status() As Boolean
        Get
            Return blnActive_Status
        End Get
        Set(ByVal Value As Boolean)
            blnActive_Status = Value
        End Set
    End Property

    Public Property Telephone() As String
        Get
            Return strTelephone
        End Get
        Set(ByVal Value As String)
            strTelephone = Value
        End Set
    End Property

    Public Property VATNO() As String
        Get
            Return strVATNO
        End Get
        Set(ByVal Value As String)
            strVATNO = Value
        End Set
    End Property

    Public Property CSTNO() As String
        Get
            Return strCSTNO
        End Get
        Set(ByVal Value As String)
            strCSTNO = Value
        End Set
    End Property
    Public Property IsBirthDate() As Boolean
        Get
            Return blnIsBirthDate
        End Get
        Set(ByVal Value As Boolean)
            blnIsBirthDate = Value
        End Set
    End Property
    Public Property ImportCoId() As String
        Get
            Return (intImportCoId)
        End Get
        Set(ByVal Value As String)
            intImportCoId = Value
        End Set
    End Property
    Public Property IsExcise() As Boolean
        Get
            Return blnIsExcise
        End Get
        Set(ByVal Value As Boolean)
            blnIsExcise = Value
        End Set
    End Property

    Public Property ServiceTaxNo() As String
        Get
            Return strServiceTaxNo
        End Get
        Set(ByVal Value As String)
            strServiceTaxNo = Value
        End Set
    End Property

    Public Property EccCodeNo() As String
        Get
            Return strEccCodeNo
        End Get
        Set(ByVal Value As String)
            strEccCodeNo = Value
        End Set
    End Property

    Public Property DivisionCode() As String
        Get
            Return strDivisions
        End Get
        Set(ByVal Value As String)
            strDivisions = Value
        End Set
    End Property

    Public Property RegnNumber() As String
        Get
            Return strRegn
        End Get
        Set(ByVal Value As String)
            strRegn = Value
        End Set
    End Property

    Public Property RangeNumber() As String
        Get
            Return strRangeNo
        End Get
        Set(ByVal Value As String)
            strRangeNo = Value
        End Set
    End Property

    Public Property CommissionerateNo() As String
        Get
            Return strCommissionrate
        End Get
        Set(ByVal Value As String)
            strCommissionrate = Value
        End Set
    End Property

    Public Property PLACurrent() As String
        Get
            Return strPLACurrent
        End Get
        Set(ByVal Value As String)
            strPLACurrent = Value
        End Set
    End Property

    Public Property RG23II_OpBal() As Double
        Get
            Return dblRG23II
        End Get
        Set(ByVal Value As Double)
            dblRG23II = Value
        End Set
    End Property

    Public Property PLA_OpBal() As Double
        Get
            Return dblPLAOpBal
        End Get
        Set(ByVal Value As Double)
            dblPLAOpBal = Value
        End Set
    End Property

    Public Property RG23II_OpBal_AddlEx() As Double
        Get
            Return dblRG23IIAddlEx
        End Get
        Set(ByVal Value As Double)
            dblRG23IIAddlEx = Value
        End Set
    End Property

    Public Property RG23II_OpBal_Cess() As Double
        Get
            Return dblRG23IICess
        End Get
        Set(ByVal Value As Double)
            dblRG23IICess = Value
        End Set
    End Property

    Public Property RG23II_OpBal_HSECess() As Double
        Get
            Return dblRG23IIHSECess
        End Get
        Set(ByVal Value As Double)
            dblRG23IIHSECess = Value
        End Set
    End Property

    Public Property MfgrsOf() As String
        Get
            Return strMfgrsOf
        End Get
        Set(ByVal Value As String)
            strMfgrsOf = Value
        End Set
    End Property

    Public Property Co_Place() As String
        Get
            Return strCo_Place
        End Get
        Set(ByVal Value As String)
            strCo_Place = Value
        End Set
    End Property

    Public Property STExempt() As String
        Get
            Return strSTExempt
        End Get
        Set(ByVal Value As String)
            strSTExempt = Value
        End Set
    End Property

    Public Property Terms1() As String
        Get
            Return strTerms1
        End Get
        Set(ByVal Value As String)
            strTerms1 = Value
        End Set
    End Property

    Public Property Terms2() As String
        Get
            Return strTerms2
        End Get
        Set(ByVal Value As String)
            strTerms2 = Value
        End Set
    End Property

    Public Property TinNo() As String
        Get
            Return strTinNo
        End Get
        Set(ByVal Value As String)
            strTinNo = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Reads an integer from Usp_IsGroupFlagChange for record intId and the flag in
    ''' blnGroupCompany, sent as 1 or 0, and allows the change only when that integer is 0. Any
    ''' exception gives False, so an error reads as cannot change.
    ''' </summary>
    Public Function fnCanGroupFlagChange() As Boolean
        Dim strsql As String = ""


        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' With intId 12 and the flag set the text is Execute Usp_IsGroupFlagChange 12,1, and a
            ' returned 3 then gives False.
            strsql = "Execute Usp_IsGroupFlagChange " & intId & "," & IIf(blnGroupCompany = True, 1, 0)
            ' If the procedure returns no rows, ExecuteScalar gives Nothing, which converts to 0
            ' and so yields True. A DBNull cell fails the conversion and goes to the Catch.
            Dim cnt As Integer = SqlHelper.ExecuteScalar(conn, CommandType.Text, strsql)
            If cnt = 0 Then
                fnCanGroupFlagChange = True
            Else
                fnCanGroupFlagChange = False
            End If
        Catch ex As Exception
            fnCanGroupFlagChange = False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the scalar from Usp_IsUsedasGroup for intId converted to Boolean, by the same
    ''' conversion rules as fnAgingValue. An error gives False, the same answer as not used.
    ''' </summary>
    Public Function fnIsUSedasGroup() As Boolean
        Dim strsql As String = ""

        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strsql = "Execute Usp_IsUsedasGroup " & intId
            fnIsUSedasGroup = SqlHelper.ExecuteScalar(conn, CommandType.Text, strsql)
        Catch ex As Exception
            fnIsUSedasGroup = False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the company list DataSet from usp_GetCompanyListforMaster, or Nothing on any error.
    ''' </summary>
    Public Function fnGetCompanyList() As DataSet
        Dim strsql As String = ""
        Dim ds As New DataSet

        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If


            strsql = "Execute usp_GetCompanyListforMaster "
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strsql)
            Return ds
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Checks dtStartDate against the period master of the database named in strdbname, whose
    ''' quotes are doubled before it goes in as a literal.
    ''' </summary>
    Public Function fnValidateCompanyStartDateInPeriodMaster() As Boolean
        Dim strsql As String = ""
        Dim ds As New DataSet
        ' Assigning Nothing to a Boolean result sets it to False. Return Nothing in the Catch
        ' likewise returns False, so an error and a failed check give the same answer.
        fnValidateCompanyStartDateInPeriodMaster = Nothing
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If


            ' dd-MMM-yyyy gives a two-digit day, the month abbreviation and a four-digit year.
            ' ToString takes the month abbreviation from the invariant culture, whatever the
            ' current culture, and SQL Server parses it under its own language setting.
            strsql = "Execute Usp_ValidateStartDate '" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strdbname, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strsql)
            ' Only the first cell of the first row is read, compared late-bound with 0, and a
            ' positive value gives True. An empty first table makes Rows(0) throw, and a DataSet
            ' without tables makes Tables(0) throw, so both end in the Catch with False.
            If ds.Tables(0).Rows(0).Item(0) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the first cell from usp_CallValidateEditCompany for intId and dtStartDate as text,
    ''' and what that text means is decided by the procedure. An error, an empty table and a DBNull
    ''' cell all come back as an empty string, so a caller cannot separate them by the result.
    ''' </summary>
    Public Function fnValidateCompanyStartDate() As String
        Dim strsql As String = ""
        Dim strReturn As String = ""
        Dim ds As New DataSet

        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If


            ' This uses the same dd-MMM-yyyy pattern, from the invariant culture, as the
            ' period-master check. The id is sent unquoted before the date.
            strsql = "Execute usp_CallValidateEditCompany " & intId & ",'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strsql)
            ' ToString turns a number such as 1 into "1" and turns DBNull into an empty string.
            strReturn = ds.Tables(0).Rows(0).Item(0).ToString

        Catch ex As Exception
            strReturn = ""
        Finally
            conn.Close()
        End Try
        ' The single Return after Finally hands back either the cell text or the empty string set
        ' in the Catch, after conn is already closed.
        Return strReturn
    End Function
End Class
