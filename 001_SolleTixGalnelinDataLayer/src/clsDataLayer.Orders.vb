' Order data access for the shared clsDataLayer. Each method reads class fields such as
' strTransNo, strACName and intLoggedCompanyID, opens the shared conn through fnAttachConnection
' when it is closed, builds a stored-procedure call as text, and runs it through SqlHelper or
' SqlCommand. The properties here only pass values to and from those backing fields, so callers
' must set them before calling a method that reads them. Read methods return a DataSet or
' DataTable, or Nothing when the call fails. fnInsertOrder writes a header, then one detail row
' and one rate row per item, inside a single transaction that commits only if every statement
' succeeds.
Imports System.Data.SqlClient
Imports libDAAB


Partial Public Class clsDataLayer


#Region " Private Members "

    'User Information 

    'For Order

#End Region
#Region "Tax Report EInvoice Details"
    Public Function getDataSouceforEInvoiceDetails() As DataSet
        Try
            ' The connection is opened only when it is closed, so a caller that already holds conn
            ' open keeps using it. fnAttachConnection is called with DataBaseType.User before
            ' Open, and the same pattern repeats in every method below.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' The arguments are, in order, the logged company ID and the logged period ID, then
            ' dtpSdate and dtpEDate, then intDocID. Both dates are formatted as "ddMMMyyyy" with
            ' the invariant culture: a two-digit day, English three-letter month and four-digit
            ' year with no separators, so the text does not depend on the machine's regional
            ' settings. The dates are quoted and the numbers are not.
            Dim strSQLGetDataSource As String = "USP_GetEinvoiceDetailsForJson " & intLoggedCompanyID & "," & intLoggedPeriodID & ",'" & dtpSdate.ToString("ddMMMyyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("ddMMMyyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intDocID & ""
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQLGetDataSource)
        Catch ex As Exception
            ' Any failure, from opening the connection to running the procedure, gives Nothing, so
            ' the caller must test for Nothing before reading tables.
            Return Nothing
        End Try
    End Function
#End Region

#Region " Properties "
    Public Property Basic() As Double

#End Region
#Region "PartyOrderNo"

    ''' <summary>
    ''' [Description] Party Order No
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PartyOrderNo() As String
        Get
            ' Read by fnIsDuplicateOrderNo and fnInsertOrder, so it must be set before either is
            ' called.
            Return strPartyOrderNo
        End Get
        Set(ByVal Value As String)
            strPartyOrderNo = Value

        End Set
    End Property
#End Region

#Region "Deliery Schedule"


    ''' <summary>
    ''' [Description] DelieverySch
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DelieverySch() As String
        Get
            ' Sent by fnInsertOrder as the delivery-schedule text, with quotes doubled.
            Return strDeliverySch
        End Get
        Set(ByVal Value As String)
            strDeliverySch = Value

        End Set
    End Property
#End Region
#Region "Born By"

    ''' <summary>
    ''' [Description] BornBy
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BornBy() As String
        Get
            Return strBornBy
        End Get
        Set(ByVal Value As String)
            strBornBy = Value

        End Set
    End Property
#End Region
#Region "InspectionAt"


    ''' <summary>
    ''' [Description] InspectionAt
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property InspectionAt() As String
        Get
            Return strInspectionAt
        End Get
        Set(ByVal Value As String)
            strInspectionAt = Value

        End Set
    End Property
#End Region
#Region "ValidFor"


    ''' <summary>
    ''' [Description]ValidFor
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ValidFor() As String
        Get
            Return strValidFor
        End Get
        Set(ByVal Value As String)
            strValidFor = Value

        End Set
    End Property
#End Region
#Region "SpecialRemark"


    ''' <summary>
    ''' [Description] SpecialRemark
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SpecialRemark() As String
        Get
            Return strSpecialRemark
        End Get
        Set(ByVal Value As String)
            strSpecialRemark = Value

        End Set
    End Property
#End Region
#Region "AccountID"


    ''' <summary>
    ''' [Description] AccountID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AccountID() As Integer
        Get
            Return intAcID
        End Get
        Set(ByVal Value As Integer)
            intAcID = Value
        End Set
    End Property
#End Region
#Region "ModifiedID"


    ''' <summary>
    ''' [Description] ModifiedID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ModifiedID() As Integer
        Get
            Return intModifiedID
        End Get
        Set(ByVal Value As Integer)
            intModifiedID = Value
        End Set
    End Property
#End Region
#Region "DueDate"

    ''' <summary>
    ''' [Description] DueDt
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DueDt() As String
        Get
            Return dtDueDate
        End Get
        Set(ByVal Value As String)
            ' The value is kept as text. fnInsertOrder sends SQL NULL for an empty string and
            ' otherwise parses it with CDate, so a non-empty value must be a date the current
            ' culture can parse.
            dtDueDate = Value

        End Set
    End Property
#End Region
#Region "PartyName1"
    ''' <summary>
    ''' [Description] PartyName1
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PartyName1() As String
        Get
            Return strPartyName1
        End Get
        Set(ByVal Value As String)
            strPartyName1 = Value

        End Set
    End Property
#End Region
#Region "Curr"


    ''' <summary>
    ''' [Description] Curr 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Curr() As String
        Get
            Return strCurr
        End Get
        Set(ByVal Value As String)
            strCurr = Value

        End Set
    End Property
#End Region
#Region "Cif"


    ''' <summary>
    ''' [Description]Cif
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Cif() As String
        Get
            Return strCif
        End Get
        Set(ByVal Value As String)
            strCif = Value

        End Set
    End Property
#End Region
#Region "ConOri"


    ''' <summary>
    ''' [Description]ConOri
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ConOri() As String
        Get
            Return strConOri
        End Get
        Set(ByVal Value As String)
            strConOri = Value

        End Set
    End Property
#End Region
#Region "ConFi"


    ''' <summary>
    ''' [Description] ConFi
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ConFi() As String
        Get
            Return strConFi
        End Get
        Set(ByVal Value As String)
            strConFi = Value

        End Set
    End Property
#End Region
#Region "FiaDes"


    ''' <summary>
    ''' [Description] FiaDes
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FiaDes() As String
        Get
            Return strFiaDes
        End Get
        Set(ByVal Value As String)
            strFiaDes = Value

        End Set
    End Property
#End Region
#Region "Precar"


    ''' <summary>
    ''' [Description] Precar
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Precar() As String
        Get
            Return strPrecar
        End Get
        Set(ByVal Value As String)
            strPrecar = Value

        End Set
    End Property
#End Region
#Region "PlaPreCar"


    ''' <summary>
    ''' [Description] PlaPreCar
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PlaPreCar() As String
        Get
            Return strPlaPreCar
        End Get
        Set(ByVal Value As String)
            strPlaPreCar = Value

        End Set
    End Property
#End Region
#Region "Vessel"


    ''' <summary>
    ''' [Description] Vessel
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Vessel() As String
        Get
            Return strVessel
        End Get
        Set(ByVal Value As String)
            strVessel = Value

        End Set
    End Property
#End Region
#Region "Portdis"


    ''' <summary>
    ''' [Description] Portdis
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Portdis() As String
        Get
            ' Backs onto strPortdis1, which is the field fnInsertOrder reads, not a field named
            ' after this property.
            Return strPortdis1
        End Get
        Set(ByVal Value As String)
            strPortdis1 = Value

        End Set
    End Property
#End Region
#Region "PortLo"


    ''' <summary>
    ''' [Description]PortLo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PortLo() As String
        Get
            Return strPortLo
        End Get
        Set(ByVal Value As String)
            strPortLo = Value

        End Set
    End Property
#End Region
#Region "TemDel"


    ''' <summary>
    ''' [Description]TemDel
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TemDel() As String
        Get
            Return strTemDel
        End Get
        Set(ByVal Value As String)
            strTemDel = Value

        End Set
    End Property
#End Region
#Region "PayTem"


    ''' <summary>
    ''' [Description]PayTem
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PayTem() As String
        Get
            Return strPayTem
        End Get
        Set(ByVal Value As String)
            strPayTem = Value

        End Set
    End Property
#End Region
#Region "PartyPurchase"

    ''' <summary>
    ''' [Description] PartyPurchase
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PartyPurchase() As String
        Get
            Return strPartyPurchase
        End Get
        Set(ByVal Value As String)
            strPartyPurchase = Value

        End Set
    End Property
#End Region
#Region "Deleted by id"


    ''' <summary>
    ''' [Description] DeletedBy 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DeletedBy() As Integer
        Get
            Return intDeletedBy
        End Get
        Set(ByVal Value As Integer)
            intDeletedBy = Value
        End Set
    End Property
#End Region
#Region "For Duplicate OrderNo"
    ''' <summary>
    ''' This function check for the duplicate order no 
    ''' For Order 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function fnIsDuplicateOrderNo() As String
        Dim strSql As String = ""
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(clsDataLayer.DataBaseType.User, False)
            conn.Open()
        End If
        ' Each text value is put inside single quotes with embedded quotes doubled, so a value
        ' AB'C is sent as 'AB''C' and stays one literal. The arguments are strTransNo,
        ' strPartyOrderNo and strACName, followed by the company ID unquoted.
        strSql = "Execute Usp_CallDuplicatePartyOrderNo '" & Replace(strTransNo, "'", "''") & "','" & Replace(strPartyOrderNo, "'", "''") & "','" & Replace(strACName, "'", "''") & "' , " & intLoggedCompanyID
        Try
            ' The procedure's single scalar result is returned as a string, and the caller
            ' interprets its meaning.
            fnIsDuplicateOrderNo = CStr(SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql))
        Catch ex As Exception
            ' On failure the full exception text is returned with the prefix "Error:- ", so a
            ' caller can tell an error from a normal result by that prefix.
            fnIsDuplicateOrderNo = "Error:- " & ex.ToString

        End Try
        ' Close runs after both outcomes of the Try. The connection is opened outside the Try, so
        ' a failure there reaches the caller as an exception rather than an "Error:- " string.
        conn.Close()
    End Function
#End Region
#Region "GetAllDataSourceForOrder"


    ''' <summary>
    ''' [Description] GetAllDataSourceForOrder
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnGetAllDataSourceForOrder() As DataSet
        Dim strSql As String = ""
        Dim dsDataSourceForOrder As New DataSet
        ' Passes intCompanyId, a different field from the intLoggedCompanyID used by the other
        ' order methods, so that field is the one that must hold the company before this call.
        strSql = "Execute Usp_GetAllDataSourceForOrder " & intCompanyId

        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(clsDataLayer.DataBaseType.User, False)
            conn.Open()
        End If

        ' There is no Try here, so an exception from opening or querying reaches the caller
        ' directly instead of becoming Nothing.
        dsDataSourceForOrder = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        conn.Close()
        Return dsDataSourceForOrder

    End Function
#End Region
#Region "GetAllOrders"


    ''' <summary>
    ''' [Description] GetAllOrders
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnGetAllOrders() As DataTable
        Dim dsGetAllOrders As New DataTable
        Dim dsGetAllOrders1 As New DataSet
        Try
            Dim strSql As String = ""
            ' strCriteria is passed as one quoted text argument with quotes doubled, after the
            ' logged company ID.
            strSql = "USP_GetAllOrders " & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            dsGetAllOrders1 = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            ' Only the first result table is returned. If the procedure returns no table,
            ' Tables(0) throws and the catch turns that into Nothing.
            dsGetAllOrders = dsGetAllOrders1.Tables(0)
        Catch ex As Exception
            ' Nothing signals every kind of failure, so callers must test for it before binding or
            ' iterating.
            dsGetAllOrders = Nothing
        End Try
        conn.Close()
        Return dsGetAllOrders

    End Function
#End Region
#Region "GetOrderNoForPurchaseOrder"


    ''' <summary>
    ''' [Description] GetOrderNoForPurchaseOrder
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnGetOrderNoForPurchaseOrder() As Integer
        Dim strSql As String = ""
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(clsDataLayer.DataBaseType.User, False)
            conn.Open()
        End If
        strSql = "Execute  Usp_GenerateOrderNoForPurchaseOrder " & intLoggedCompanyID
        Try
            ' CInt converts the procedure's scalar result for the logged company, so a numeric
            ' result such as 42, or the text "42", gives 42.
            fnGetOrderNoForPurchaseOrder = CInt(SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql))
        Catch ex As Exception
            fnGetOrderNoForPurchaseOrder = CInt("Error:- " & ex.ToString)
        End Try
        conn.Close()
    End Function
#End Region
#Region "GetOrderDetails"


    ''' <summary>
    ''' [Description] GetOrderDetails
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnGetOrderDetails() As DataSet
        Dim strSQLOrderDetails As String
        Dim dsOrderDetails As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' Looks up the order by strTransNo, quoted with quotes doubled, together with the
            ' logged company ID.
            strSQLOrderDetails = "Usp_GetOrderDetails '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            dsOrderDetails = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQLOrderDetails)
        Catch ex As Exception
            ' Returns Nothing on failure. On success the DataSet holds however many tables the
            ' procedure returns.
            dsOrderDetails = Nothing
        End Try
        conn.Close()
        Return dsOrderDetails
    End Function
#End Region
#Region "Delete Orders"


    ''' <summary>
    ''' [Description] DeleteOrder
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnDeleteOrder() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSQLDeleteOrder As String = "Usp_DeleteOrder '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            Dim dsDelete As DataSet
            dsDelete = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQLDeleteOrder)
            ' Reads ErrMsg from the first row of the first table into StrMsg. A missing table, row
            ' or column throws, and the method then returns False.
            StrMsg = dsDelete.Tables(0).Rows(0).Item("ErrMsg").ToString
            ' True means only that the procedure ran and returned its ErrMsg row. Whether the
            ' order was removed is reported in StrMsg, which the caller should read.
            fnDeleteOrder = True
        Catch ex As Exception
            fnDeleteOrder = False
        End Try
        conn.Close()
    End Function
#End Region
#Region "GetSingleOrder"


    ''' <summary>
    ''' [Description] GetSingleOrder
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnGetSingleOrder() As DataSet
        Dim dtGetSingleOrder As New DataTable
        Dim dsGetSingleOrder As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strsqlGetSingleOrder As String = "Usp_GetSingleOrder " & "'" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            ' The whole DataSet is returned rather than one table, so the caller picks the tables
            ' it needs by index.
            dsGetSingleOrder = SqlHelper.ExecuteDataset(conn, CommandType.Text, strsqlGetSingleOrder)
        Catch ex As Exception

            ' Returns Nothing on any failure, the same contract as fnGetOrderDetails.
            dsGetSingleOrder = Nothing
        End Try
        conn.Close()

        Return dsGetSingleOrder

    End Function
#End Region
#Region "Rate as per rate per"


    ''' <summary>
    ''' For the get Rate as per rate per
    ''' In PurchaseOrderFrm
    ''' </summary>
    ''' <returns>Rate table</returns>
    ''' <remarks></remarks>
    Public Function fnGetRateAsratePer() As DataTable
        Dim dtgetratePer As DataTable = New DataTable
        Dim dsgetRatePer As DataSet = New DataSet
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' Both lookup keys are names, not IDs: the party name from strACName and the item name
            ' from strItemName, each quoted with quotes doubled.
            strSql = "Usp_GetPartywiseItemwiseRatePerWise_Rate '" & Replace(strACName, "'", "''") & "'," & "'" & Replace(strItemName, "'", "''") & "'"
            dsgetRatePer = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            ' Only the first table is kept. Any failure, including no table, makes the method
            ' return Nothing.
            dtgetratePer = dsgetRatePer.Tables(0)
        Catch ex As Exception
            dtgetratePer = Nothing
        End Try
        conn.Close()
        Return dtgetratePer
    End Function
#End Region
#Region "InsertOrder"

    Public Property POExpShipmentTime() As String
        Get
            ' Read by fnInsertOrder as one of the trailing header arguments.
            Return strPOExpShipmentTime
        End Get
        Set(ByVal Value As String)
            strPOExpShipmentTime = Value

        End Set
    End Property
    Public Property POExpPacking() As String
        Get
            Return strPOExpPacking
        End Get
        Set(ByVal Value As String)
            strPOExpPacking = Value

        End Set
    End Property

    Public Property POExpQaulityStandard() As String
        Get
            Return strPOExpQaulityStandard
        End Get
        Set(ByVal Value As String)
            strPOExpQaulityStandard = Value

        End Set
    End Property
    Public Property POExpCurrency() As String
        Get
            Return strPOExpCurrency
        End Get
        Set(ByVal Value As String)
            strPOExpCurrency = Value

        End Set
    End Property

    ''' <summary>
    ''' [Description] InsertUpdateOrder
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnInsertOrder() As Boolean

        Dim cmd As New SqlCommand
        Dim intIndex As Integer
        Dim strSql As String
        Dim tx As SqlTransaction
        Dim dsInsert As New DataSet
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(clsDataLayer.DataBaseType.User, False)
            conn.Open()
        End If
        ' The transaction begins before the Try, so a failure to start it reaches the caller.
        ' Every later statement must run on tx, because SqlClient rejects a command on conn that
        ' lacks the pending transaction.
        tx = conn.BeginTransaction("Order Transaction")

        Try
            Dim strOrdNo As String
            strOrdNo = strTransNo
            ' The header call lists its arguments by position, so their order here must match the
            ' parameter order of Usp_callSaveOrderHdr. dtTransDate is formatted "dd-MMM-yyyy" with
            ' the invariant culture, so the month name is English whatever the machine culture.
            strSql = "Usp_callSaveOrderHdr  '" & Replace(strTransNo, "'", "''") & "', " & "'" & dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & "'" & Replace(strACName, "'", "''") & "'," & "'" & Replace(strPartyOrderNo, "'", "''") & "'," & "'" & Replace(strDeliverySch, "'", "''") & "'," & "'"
            strSql = strSql & Replace(strBornBy, "'", "''") & "',"
            ' An empty dtDueDate sends an unquoted NULL. Otherwise CDate parses the text and it is
            ' re-formatted as "dd-MMM-yyyy"; text that CDate cannot parse throws, which rolls back
            ' the whole order.
            strSql = strSql & If(dtDueDate = "", "NULL,", "" & "'" & CDate(dtDueDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',")
            strSql = strSql & "'" & Replace(strValidFor, "'", "''") & "'," & "'" & Replace(strPaymentTerms, "'", "''") & "',"
            strSql = strSql & "'" & Replace(strInspectionAt, "'", "''") & "'," & "'"
            ' blnLock_Status is sent as 1 or 0 rather than True or False, so the text call carries
            ' a plain numeric flag. The user ID follows as quoted text.
            strSql = strSql & Replace(strSpecialRemark, "'", "''") & "'," & intLoggedCompanyID & "," & IIf(blnLock_Status = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "',"
            strSql = strSql & "'" & Replace(strCurr, "'", "''") & "',"
            strSql = strSql & "'" & Replace(strPlaPreCar, "'", "''") & "',"
            strSql = strSql & "'" & Replace(strPortdis1, "'", "''") & "','" & Replace(strPortLo, "'", "''") & "','" & Replace(strPrecar, "'", "''") & "','" & Replace(strVessel, "'", "''") & "'"
            strSql = strSql & ",'" & Replace(strCif, "'", "''") & "'"
            strSql = strSql & ",'" & Replace(strConFi, "'", "''") & "'"
            strSql = strSql & ",'" & Replace(strConOri, "'", "''") & "'"
            strSql = strSql & ",'" & Replace(strFiaDes, "'", "''") & "'"
            strSql = strSql & ",'" & Replace(strPartyPurchase, "'", "''") & "'"
            strSql = strSql & ",'" & Replace(strPOExpShipmentTime, "'", "''") & "'"
            strSql = strSql & ",'" & Replace(strPOExpPacking, "'", "''") & "'"
            strSql = strSql & ",'" & Replace(strPOExpQaulityStandard, "'", "''") & "'"
            strSql = strSql & ",'" & Replace(strDispThro, "'", "''") & "'"
            ' Runs on tx, so the header insert belongs to the same transaction as the detail and
            ' rate rows written below.
            dsInsert = SqlHelper.ExecuteDataset(tx, CommandType.Text, strSql)
            StrMsg = dsInsert.Tables(0).Rows(0).Item("ErrMsg").ToString
            ' strTransNo is replaced with the Ord_TransNo the procedure returns, and the rows
            ' below use this value, so they attach to the number returned rather than the one
            ' sent. The field stays changed even if a later step fails and the transaction is
            ' rolled back.
            strTransNo = dsInsert.Tables(0).Rows(0).Item("Ord_TransNo")

            With DtItemDetails
                ' Each row of DtItemDetails must have the columns Item Name, Units, Basic, Amount,
                ' Remark, Tax %, Packing, Other and BasicFrmDB; a missing column throws and rolls
                ' back the header too. An empty table commits a header with no detail rows.
                For intIndex = 0 To DtItemDetails.Rows.Count - 1
                    Dim dtRow As DataRow = DtItemDetails.Rows(intIndex)
                    strSql = "Execute Usp_SaveOrderDtl @TransNo, @ItemName, @Units, @Basic, @Amount, @Remark, @TaxPer, @Packing, @Other, @CompanyID"
                    ' Detail values are bound as parameters, so each row's values go with their
                    ' DataRow types and are not pasted into the text. The command is created with
                    ' conn and tx so it joins the open transaction.
                    Using cmdDtl As New SqlCommand(strSql, conn, tx)
                        cmdDtl.CommandType = CommandType.Text
                        cmdDtl.Parameters.AddWithValue("@TransNo", strTransNo)
                        cmdDtl.Parameters.AddWithValue("@ItemName", dtRow("Item Name"))
                        cmdDtl.Parameters.AddWithValue("@Units", dtRow("Units"))
                        cmdDtl.Parameters.AddWithValue("@Basic", dtRow("Basic"))
                        cmdDtl.Parameters.AddWithValue("@Amount", dtRow("Amount"))
                        cmdDtl.Parameters.AddWithValue("@Remark", dtRow("Remark"))
                        cmdDtl.Parameters.AddWithValue("@TaxPer", dtRow("Tax %"))
                        cmdDtl.Parameters.AddWithValue("@Packing", dtRow("Packing"))
                        cmdDtl.Parameters.AddWithValue("@Other", dtRow("Other"))
                        cmdDtl.Parameters.AddWithValue("@CompanyID", intLoggedCompanyID)
                        cmdDtl.ExecuteNonQuery()
                    End Using

                    ' After each detail row, Usp_SaveRate_PO receives the item, the party name,
                    ' the row's Basic and its BasicFrmDB value, and the user ID, all in the same
                    ' transaction.
                    strSql = "Execute Usp_SaveRate_PO @ItemName, @ACName, @Basic, @BasicFrmDB, @UserID"
                    Using cmdRate As New SqlCommand(strSql, conn, tx)
                        cmdRate.CommandType = CommandType.Text
                        cmdRate.Parameters.AddWithValue("@ItemName", dtRow("Item Name"))
                        cmdRate.Parameters.AddWithValue("@ACName", strACName)
                        cmdRate.Parameters.AddWithValue("@Basic", dtRow("Basic"))
                        cmdRate.Parameters.AddWithValue("@BasicFrmDB", dtRow("BasicFrmDB"))
                        cmdRate.Parameters.AddWithValue("@UserID", strUserID)
                        cmdRate.ExecuteNonQuery()
                    End Using
                    dtRow = Nothing
                Next

            End With

            ' The result is set to True before Commit. If Commit throws, the catch sets it back to
            ' False.
            fnInsertOrder = True
            tx.Commit()
        Catch ex As Exception
            ' strSql holds the last statement built, either the header text or the last detail or
            ' rate command, so the log records the step that was running when the failure
            ' occurred.
            SolleTix.Galnelin.DataLayer.modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnInsertOrder")
            ' Rolling back undoes the header and every detail and rate row already written for
            ' this order.
            tx.Rollback()
            fnInsertOrder = False
        End Try

        ' conn is closed after either commit or rollback, and the transaction object is then
        ' released.
        conn.Close()
        tx.Dispose()
    End Function

#End Region
End Class
