' Holds parameter values set by callers and passes them to a shared clsDataLayer instance whose
' fetch and duplicate-check methods do the database work. Every query method first copies
' strdbname onto DL.DBName, so DBName must be set before any query is called. Each method then
' copies only the fields that query needs onto DL. fnGetTypes, fnGetTypeDetails and
' fnGetReasonGroup catch exceptions and return an empty table. fnDuplicateHeading returns False on
' an exception. The other query methods let exceptions reach the caller.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLParameter
    ''' <summary>
    ''' One data layer instance is reused by most calls, so values one method sets on it (Type,
    ''' Name, Id and so on) are still set when the next method runs. Only the constructor and
    ''' fnGetDataForTdsCombo replace the instance.
    ''' </summary>
    Dim DL As clsDataLayer = New clsDataLayer
    ''' <summary>
    ''' Receives ex.Message when fnGetTypes, fnGetTypeDetails or fnGetReasonGroup catch an
    ''' exception. No method here clears it afterwards.
    ''' </summary>
    Dim strErrMsg As String
    Dim strType As String
    Dim intID As Integer
    Dim strParamName As String
    Dim strParamShortName As String
    Dim strParamOrgName As String
    Dim strReasonGroup As String
    Dim strRemark As String
    Dim dblAreaSFT As Double
    Dim dtActiveStartDate As Date
    ''' <summary>
    ''' Declared as String rather than Date, so ParamActiveEndDate stores whatever text the caller
    ''' assigns without any date conversion.
    ''' </summary>
    Dim dtActiveEndDate As String
    Dim blnLockStatus As Boolean
    Dim intUserID As Integer
    Dim dtCreatedDate As Date
    Dim intOrderNo As Integer
    Dim dtModifiedDate As Date
    Dim strName As String
    Dim strDoWhat As String
    Dim strdbname As String
    Dim intDecimalPoints As Integer
    Dim strParamCHHeadNo As String
    Dim strParamNameOfGoods As String
    Dim blnIsMain As Boolean
    Dim strOpStock As String
    Dim strClStock As String
    Dim strStockInHand As String
    Dim intLoggedCompanyID As Integer
    Dim intLoggedPeriodID As Integer
    Dim strTdsAc As String
    Dim blnShowAllGodown As Boolean

    Public Property DBName As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property

    Public Property DecimalPoints As Integer
        Get
            Return intDecimalPoints
        End Get
        Set(ByVal value As Integer)
            intDecimalPoints = value
        End Set
    End Property

    ''' <summary>
    ''' Read only by fnDuplicateHeading, which passes it to DL.DoWhate together with the name, short
    ''' name and original name.
    ''' </summary>
    Public Property DoWhate As String
        Get
            Return strDoWhat
        End Get
        Set(ByVal value As String)
            strDoWhat = value
        End Set
    End Property

    Public Property ParamID() As Integer
        Get
            Return intID
        End Get
        Set(ByVal Value As Integer)
            intID = Value
        End Set
    End Property

    ''' <summary>
    ''' Chooses the branch in fnGetTypeDetails. It is also copied to DL.Type by fnGetTypeDetails,
    ''' fnIsDuplicateParameter and fnGetOrderNoForParameter.
    ''' </summary>
    Public Property ParamType() As String
        Get
            Return strType
        End Get
        Set(ByVal Value As String)
            strType = Value
        End Set
    End Property

    Public Property ParamOrgName() As String
        Get
            Return strParamOrgName
        End Get
        Set(ByVal Value As String)
            strParamOrgName = Value
        End Set
    End Property

    Public Property ReasonGroup() As String
        Get
            Return strReasonGroup
        End Get
        Set(ByVal Value As String)
            strReasonGroup = Value
        End Set
    End Property

    Public Property ParamName() As String
        Get
            Return strParamName
        End Get
        Set(ByVal Value As String)
            strParamName = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return strName
        End Get
        Set(ByVal Value As String)
            strName = Value
        End Set
    End Property

    Public Property ParamShortName() As String
        Get
            Return strParamShortName
        End Get
        Set(ByVal Value As String)
            strParamShortName = Value
        End Set
    End Property

    Public Property ParamRemark() As String
        Get
            Return strRemark
        End Get
        Set(ByVal Value As String)
            strRemark = Value
        End Set
    End Property

    Public Property ParamAreaSFT() As Double
        Get
            Return dblAreaSFT
        End Get
        Set(ByVal Value As Double)
            dblAreaSFT = Value
        End Set
    End Property

    Public Property ParamActiveStartDate() As Date
        Get
            Return dtActiveStartDate
        End Get
        Set(ByVal Value As Date)
            dtActiveStartDate = Value
        End Set
    End Property

    Public Property ParamActiveEndDate() As String
        Get
            Return dtActiveEndDate
        End Get
        Set(ByVal Value As String)
            dtActiveEndDate = Value
        End Set
    End Property

    Public Property ParamLockStatus() As Boolean
        Get
            Return blnLockStatus
        End Get
        Set(ByVal Value As Boolean)
            blnLockStatus = Value
        End Set
    End Property

    Public Property ParamCreatedDate() As Date
        Get
            Return dtCreatedDate
        End Get
        Set(ByVal Value As Date)
            dtCreatedDate = Value
        End Set
    End Property

    Public Property ParamOrderNo() As Integer
        Get
            Return intOrderNo
        End Get
        Set(ByVal Value As Integer)
            intOrderNo = Value
        End Set
    End Property

    Public Property ParamCHHeadNo() As String
        Get
            Return strParamCHHeadNo
        End Get
        Set(ByVal Value As String)
            strParamCHHeadNo = Value
        End Set
    End Property

    Public Property ParamNameOfGoods() As String
        Get
            Return strParamNameOfGoods
        End Get
        Set(ByVal Value As String)
            strParamNameOfGoods = Value
        End Set
    End Property

    Public Property UserId() As Integer
        Get
            Return intUserID
        End Get
        Set(ByVal Value As Integer)
            intUserID = Value
        End Set
    End Property

    Public Property ParamModifiedDate() As Date
        Get
            Return dtModifiedDate
        End Get
        Set(ByVal Value As Date)
            dtModifiedDate = Value
        End Set
    End Property

    Public Sub main()
        ' Loads .NET Remoting settings from the configuration file of the current AppDomain.
        ' Nothing in this class calls it, so it only takes effect when a caller invokes it
        ' explicitly.
        System.Runtime.Remoting.RemotingConfiguration.Configure(System.AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, True)
    End Sub

    Public Property IsMain() As Boolean
        Get
            Return blnIsMain
        End Get
        Set(ByVal Value As Boolean)
            blnIsMain = Value
        End Set
    End Property


    Public Property OpStock As String
        Get
            Return strOpStock
        End Get
        Set(ByVal value As String)
            strOpStock = value
        End Set
    End Property

    Public Property ClStock As String
        Get
            Return strClStock
        End Get
        Set(ByVal value As String)
            strClStock = value
        End Set
    End Property

    Public Property StockInHand As String
        Get
            Return strStockInHand
        End Get
        Set(ByVal value As String)
            strStockInHand = value
        End Set
    End Property
    ''' <summary>
    ''' Read only by fnGetStockAc, which passes it with LoggedPeriodId to the data layer.
    ''' </summary>
    Public Property LoggedCompanyId As Integer
        Get
            Return intLoggedCompanyID
        End Get
        Set(ByVal value As Integer)
            intLoggedCompanyID = value
        End Set
    End Property
    Public Property LoggedPeriodId As Integer
        Get
            Return intLoggedPeriodID
        End Get
        Set(ByVal value As Integer)
            intLoggedPeriodID = value
        End Set
    End Property
    Public Property TdsAc As String
        Get
            Return strTdsAc
        End Get
        Set(ByVal value As String)
            strTdsAc = value
        End Set
    End Property


    Public Property ShowAllGodown As Boolean
        Get
            Return blnShowAllGodown
        End Get
        Set(ByVal value As Boolean)
            blnShowAllGodown = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the database name on DL and returns the data layer's type list.
    ''' </summary>
    Public Function fnGetTypes() As DataTable

        ' Pre-assigning an empty table means a caught exception still returns a non-null result.
        fnGetTypes = New DataTable
        Try
            DL.DBName = strdbname
            fnGetTypes = DL.fnGetTypesDL
        Catch ex As Exception
            strErrMsg = ex.Message
        End Try

    End Function
    Private strSTDCode As String
    Public Property STDCode As String
        Get
            Return strSTDCode
        End Get
        Set(ByVal value As String)
            strSTDCode = value
        End Set
    End Property
    ''' <summary>
    ''' Matches strType against two-letter codes and calls the matching data layer fetch. Codes with
    ''' no branch, and the "SC" and "HM" branches, which contain no call, return the empty table
    ''' assigned at the start. Because DL.Type is set before the branch, the chosen fetch also sees
    ''' the type.
    ''' </summary>
    Public Function fnGetTypeDetails() As DataTable
        fnGetTypeDetails = New DataTable
        Try
            With DL
                DL.DBName = strdbname
                .Type = strType
                If strType = "TN" Then
                    fnGetTypeDetails = .fnGetTypeDtlDLTN
                ElseIf strType = "IG" Then
                    fnGetTypeDetails = .fnGetTypeDtlDLIG
                ElseIf strType = "NR" Then
                    fnGetTypeDetails = .fnGetTypeDtlDLNR
                ElseIf strType = "UN" Then
                    fnGetTypeDetails = .fnGetTypeDtlDLUN
                ElseIf strType = "GD" Then
                    ' This fetch returns a DataSet rather than a table, so only its first table is
                    ' returned. If the set is empty, indexing Tables(0) throws and the catch
                    ' returns the empty table.
                    fnGetTypeDetails = .fnGetTypeDtlDLGD.Tables(0)
                ElseIf strType = "SL" Then
                    fnGetTypeDetails = .fnGetTypeDtlDLSL
                ElseIf strType = "IS" Then
                    fnGetTypeDetails = .fnGetTypeDtlDLIS

                ElseIf strType = "CI" Then
                    fnGetTypeDetails = .fnGetTypeDtlDLCI

                ElseIf strType = "ST" Then
                    fnGetTypeDetails = .fnGetTypeDtlDLST
                ElseIf strType = "DO" Then
                    fnGetTypeDetails = .fnGetTypeDtlDLDO
                ElseIf strType = "AR" Then
                    fnGetTypeDetails = .fnGetTypeDtlDLAR
                ElseIf strType = "SC" Then
                ElseIf strType = "OD" Then
                    ' "OD" is read from fnGetOsDayMaster rather than from one of the
                    ' fnGetTypeDtlDL methods.
                    fnGetTypeDetails = .fnGetOsDayMaster
                ElseIf strType = "HM" Then
                End If
            End With
        Catch ex As Exception
            strErrMsg = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Passes the logged company and period to the data layer and returns its DataSet. There is no
    ''' Try block here, so a failure in the data layer reaches the caller rather than producing an
    ''' empty set.
    ''' </summary>
    Public Function fnGetStockAc() As DataSet

        fnGetStockAc = New DataSet
        With DL
            DL.DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            .LoggedPeriodId = intLoggedPeriodID
            fnGetStockAc = .fnGetStockAc

        End With
    End Function
    ''' <summary>
    ''' Maps a screen code to another type's list. For example, str = "IS" returns the data layer's
    ''' IG list and str = "CI" returns its ST list. Any other code returns an empty table. DL.Type
    ''' is not set here, so DL keeps whatever Type an earlier call left on it.
    ''' </summary>
    Public Function fnGetReasonGroup(ByVal str As String) As DataTable
        fnGetReasonGroup = New DataTable
        Try
            With DL
                DL.DBName = strdbname
                If str = "IS" Then
                    fnGetReasonGroup = .fnGetTypeDtlDLIG
                ElseIf str = "CI" Then
                    fnGetReasonGroup = .fnGetTypeDtlDLST
                End If
            End With
        Catch ex As Exception
            strErrMsg = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Sends id, short name, name, order number and type to the data layer's duplicate check and
    ''' returns its string result unchanged. The meaning of that string is decided by the data
    ''' layer.
    ''' </summary>
    Public Function fnIsDuplicateParameter() As String
        With DL
            DL.DBName = strdbname
            .Id = intID
            .ShortName = strParamShortName
            .Name = strParamName
            .OrderNo = intOrderNo
            .Type = strType
            fnIsDuplicateParameter = .fnIsDuplicateParameter
        End With
    End Function
    ''' <summary>
    ''' The data layer result is turned into text and then into an Integer. For example, "12"
    ''' becomes 12, while non-numeric text throws an InvalidCastException that is not caught here.
    ''' </summary>
    Public Function fnGetOrderNoForParameter() As Integer
        With DL
            DL.DBName = strdbname
            .Type = strType
            fnGetOrderNoForParameter = CInt(CStr(.fnGetOrderNoforParameter))
        End With
    End Function
    ''' <summary>
    ''' Replaces DL with a new instance before querying, so only DBName is set on it. Any Type, Name
    ''' or company values set by earlier calls are dropped for this and every later call.
    ''' </summary>
    Public Function fnGetDataForTdsCombo() As DataTable
        DL = New clsDataLayer

        With DL
            DL.DBName = strdbname
            fnGetDataForTdsCombo = .fnGetDataForTdsCombo
        End With
    End Function
    ''' <summary>
    ''' Passes name, short name, original name and DoWhate to the data layer's heading check. Any
    ''' exception returns False, which callers see the same as "not a duplicate".
    ''' </summary>
    Public Function fnDuplicateHeading() As Boolean
        Try
            With DL
                DL.DBName = strdbname
                .Name = strParamName
                .ShortName = strParamShortName
                .OrgName = strParamOrgName
                .DoWhate = strDoWhat
                Return .fnDuplicateHeading
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The field initializer has already created a clsDataLayer. This line replaces it with a
    ''' second new instance before any property can be set.
    ''' </summary>
    Public Sub New()
        DL = New clsDataLayer
    End Sub
End Class
