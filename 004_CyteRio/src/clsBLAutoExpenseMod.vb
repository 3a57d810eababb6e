' Carries auto-expense entry data between the caller and the data layer. Lookup methods fetch
' expense heads, cash and bank heads, holidays, cost centres and earlier narrations, and
' fnSaveTrans sends a full entry to be saved. New creates the data layer field, but
' fnGetExpenseHead, fnGetCPCashHead, fnGetHoliDates and fnGetCostCenter each replace it with a
' fresh object. The other methods reuse whatever object is current, so values set on it reach them
' until a replacing method runs. The save, narration and help methods have no handler, so their
' exceptions reach the caller.
Imports System
Imports System.Linq


Imports SolleTix.Galnelin
Public Class clsBLAutoExpenseMod

    '******************************************************************************************************************************************************
    ' PURPOSE:  Class for Auto Expense Presentaion Layer

    Dim clsDL As SolleTix.Galnelin.DataLayer.clsDataLayer


    ''' <summary>
    ''' The methods send this field as LoggedCompanyId, and as LoggedInCompanyId in the narration
    ''' methods, rather than the LoggedInCompanyId property.
    ''' </summary>
    Private intComID As Integer
    Public Property CompanyID() As Integer
        Get
            Return intComID
        End Get
        Set(ByVal Value As Integer)
            intComID = Value
        End Set
    End Property


    Private intPeriodID As Integer
    Public Property PeriodID() As Integer
        Get
            Return intPeriodID
        End Get
        Set(ByVal Value As Integer)
            intPeriodID = Value
        End Set
    End Property


    ''' <summary>
    ''' Sent as Doc_ID by the cash-head lookup, the save and fnGetDataSourceForAutoExpense.
    ''' </summary>
    Private intDocID As Integer
    Public Property DocID() As Integer
        Get
            Return intDocID
        End Get
        Set(ByVal Value As Integer)
            intDocID = Value
        End Set
    End Property


    ''' <summary>
    ''' The save uses only the date part, because .Date drops the time of day.
    ''' </summary>
    Private dtTransDate As DateTime
    Public Property TransactionDate() As DateTime
        Get
            Return dtTransDate
        End Get
        Set(ByVal Value As DateTime)
            dtTransDate = Value
        End Set
    End Property


    Private StrUser As String
    Public Property User() As String
        Get
            Return StrUser
        End Get
        Set(ByVal Value As String)
            StrUser = Value
        End Set
    End Property


    Private strDRCR As String
    Public Property DR_CR() As String
        Get
            Return strDRCR
        End Get
        Set(ByVal Value As String)
            strDRCR = Value
        End Set
    End Property


    Private strPrevDRCR As String
    Public Property PrevDR_CR() As String
        Get
            Return strPrevDRCR
        End Get
        Set(ByVal Value As String)
            strPrevDRCR = Value
        End Set
    End Property


    Private dblAmount As Double
    Public Property Amount() As Double
        Get
            Return dblAmount
        End Get
        Set(ByVal Value As Double)
            dblAmount = Value
        End Set
    End Property


    Private strACName As String
    Public Property Ac_Name() As String
        Get
            Return strACName
        End Get
        Set(ByVal Value As String)
            strACName = Value
        End Set
    End Property


    Private dtEntryDetails As DataTable
    Public Property EntryTable() As DataTable
        Get
            Return dtEntryDetails
        End Get
        Set(ByVal Value As DataTable)
            dtEntryDetails = Value
        End Set
    End Property


    ''' <summary>
    ''' Group company id, which only the save sends, as GrpCompanyId.
    ''' </summary>
    Private intGrpCompanyId As Integer
    Public Property GrpCompanyId() As Integer
        Get
            Return intGrpCompanyId
        End Get
        Set(ByVal Value As Integer)
            intGrpCompanyId = Value
        End Set
    End Property


    ''' <summary>
    ''' Most lookups write the exception text here on failure, and each save that returns copies the
    ''' data layer's Message here. It is not cleared between calls, so it holds the text from the
    ''' latest such call.
    ''' </summary>
    Private StrMsg As String
    Public Property Message() As String
        Get
            Return StrMsg
        End Get
        Set(ByVal Value As String)
            StrMsg = Value
        End Set
    End Property


    ''' <summary>
    ''' Filled from the data layer's TransNo after fnSaveTrans returns; this class never sends it.
    ''' </summary>
    Private strTransactionNo As String
    Public Property TransactionNo() As String
        Get
            Return strTransactionNo
        End Get
        Set(ByVal Value As String)
            strTransactionNo = Value
        End Set
    End Property


    Private strPaidTo As String
    Public Property Paid_To() As String
        Get
            Return strPaidTo
        End Get
        Set(ByVal Value As String)
            strPaidTo = Value
        End Set
    End Property


    Private dtFromDt As Date
    Public Property FromDt() As Date
        Get
            Return dtFromDt
        End Get
        Set(ByVal Value As Date)
            dtFromDt = Value
        End Set
    End Property


    ''' <summary>
    ''' Passed through as StartIndex, in the save only.
    ''' </summary>
    Private intStartIndex As Integer
    Public Property StartIndex() As Integer
        Get
            Return intStartIndex
        End Get
        Set(ByVal Value As Integer)
            intStartIndex = Value
        End Set
    End Property


    Private dtEndDt As Date
    Public Property EndDt() As Date
        Get
            Return dtEndDt
        End Get
        Set(ByVal value As Date)
            dtEndDt = value
        End Set
    End Property


    '************************************************************************************************************************************************
    ' PURPOSE: This Function is use to fetch values in for ac_name combobox
    '************************************************************************************************************************************************
    Public Function fnGetExpenseHead() As DataTable
        ' On an exception the table becomes Nothing, but unlike the other lookups Message keeps
        ' its old value.
        Dim dt As New DataTable
        Try
            ' Replaces the shared data layer, so settings left on the old object by earlier calls
            ' are gone for later methods that reuse clsDL.
            clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer
            With clsDL
                .LoggedCompanyId = intComID
                .DBName = strDBName
                dt = .fnGetExpenseHead()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try

        Return dt
    End Function


    '************************************************************************************************************************************************
    ' PURPOSE: This Function is use to fetch values in for cash_head  and bank_head 
    '************************************************************************************************************************************************

    Public Function fnGetCPCashHead() As DataTable
        Dim dt As New DataTable
        Try
            ' Starts a fresh data layer like fnGetExpenseHead, and also sends the logged period
            ' and the document id.
            clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer
            With clsDL
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                .Doc_ID = intDocID
                .DBName = strDBName
                dt = .fnGetCPCashHead()
            End With
        Catch ex As Exception
            StrMsg = ex.Message
            dt = Nothing
        End Try

        Return dt
    End Function


    '************************************************************************************************************************************************
    ' PURPOSE: This Function will save the entry in database.
    '******************************************************************************************************************************************************
    Public Function fnSaveTrans() As Boolean

        With clsDL
            ' The transaction number is cleared before saving and read back at the end, so
            ' TransactionNo gets whatever number the data layer holds after fnSaveAutoExp.
            .TransNo = ""
            .DBName = strDBName
            .Doc_ID = intDocID
            .TransactionDate = dtTransDate.Date
            ' These cheque values taken from the transaction date are replaced further down by
            ' ChequeNo, ChequeDate and ChequeClearingDate, so the later assignments are the ones
            ' the save receives.
            .ChequeNo = ""
            .ChequeDate = dtTransDate.Date
            .ChequeClearingDate = dtTransDate.Date
            .Paid_To = strPaidTo

            .IsMemo = False
            .AuditRemark = ""
            .Lock_Status = False

            .UserId = StrUser
            .LoggedCompanyId = intComID
            .GrpCompanyId = intGrpCompanyId
            .LoggedPeriodId = intPeriodID
            .DR_CR = strDRCR
            .PrevDR_CR = strPrevDRCR

            .Amount = dblAmount
            ' Previous amount, surcharge, narration, place and audit remark are always sent as
            ' zero or empty; the Narration property of this class is not passed.
            .PrevAmount = 0.0
            .Narration = ""
            .Ac_Name = strACName
            ' The previous account name and main cost centre come from MainAc_Name and MainCCName,
            ' which are set apart from Ac_Name.
            .PrevAcName = strMainACName
            .MainCC = strMainCCName
            .EntryTable = dtEntryDetails
            .SurChargeAmount = 0.0
            .Place = ""
            .ChequeNo = strChequeNo
            .ChequeDate = dtChqDate
            .ChequeClearingDate = dtChqClDate
            .GrTransNo = strGrTransNo
            .StartIndex = intStartIndex

            ' The Boolean result comes from the data layer, and Message and TransactionNo are
            ' copied only when the call returns, since no handler surrounds it.
            fnSaveTrans = .fnSaveAutoExp()
            StrMsg = .Message
            strTransactionNo = .TransNo
        End With
    End Function


    Public Function fnGetHoliDates() As DataTable
        Dim dt As New DataTable
        ' The fresh data layer is created outside the Try, so a failure in its constructor is not
        ' turned into Nothing.
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer
        Try
            With clsDL
                ' Sends the FromDt to EndDt range and the database name; no company id goes
                ' across.
                .StartDate = dtFromDt
                .EndDate = dtEndDt
                .DBName = strDBName
                dt = .fnGetHoliDates()

            End With
        Catch ex As Exception
            StrMsg = ex.Message
            dt = Nothing
        End Try

        Return dt
    End Function


    Private strMainACName As String
    Public Property MainAc_Name() As String
        Get
            Return strMainACName
        End Get
        Set(ByVal Value As String)
            strMainACName = Value
        End Set
    End Property


    Private strMainCCName As String
    Public Property MainCCName() As String
        Get
            Return strMainCCName
        End Get
        Set(ByVal Value As String)
            strMainCCName = Value
        End Set
    End Property


    Private strDBName As String
    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal Value As String)
            strDBName = Value
        End Set
    End Property


    Private strGrTransNo As String
    Public Property GrTransNo() As String
        Get
            Return strGrTransNo
        End Get
        Set(ByVal Value As String)
            strGrTransNo = Value
        End Set
    End Property


    Private strChequeNo As String
    Public Property ChequeNo() As String
        Get
            Return strChequeNo
        End Get
        Set(ByVal Value As String)
            strChequeNo = Value
        End Set
    End Property


    ''' <summary>
    ''' The cheque dates are held as strings, not dates, and are sent in that form.
    ''' </summary>
    Private dtChqDate As String
    Public Property ChequeDate() As String
        Get
            Return dtChqDate
        End Get
        Set(ByVal Value As String)
            dtChqDate = Value
        End Set
    End Property


    Private dtChqClDate As String
    Public Property ChequeClearingDate() As String
        Get
            Return dtChqClDate
        End Get
        Set(ByVal Value As String)
            dtChqClDate = Value
        End Set
    End Property
    '************************************************************************************************************************************************
    ' PURPOSE : to get a cost centre id from Datalayer
    '******************************************************************************************************************************************************
    Public Function fnGetCostCenter() As DataTable

        ' Also created outside the Try. Only the database name is sent, and the result is assigned
        ' through the function name.
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer
        Try
            With clsDL
                .DBName = strDBName
                fnGetCostCenter = .fnGetCostCenter()
            End With
        Catch ex As Exception
            StrMsg = ex.Message
            fnGetCostCenter = Nothing
        End Try

    End Function
    Private blnNarComPeriod As Boolean
    Public Property ConsiderComPeriodForNar() As Boolean
        Get
            Return blnNarComPeriod
        End Get
        Set(ByVal Value As Boolean)
            blnNarComPeriod = Value
        End Set
    End Property
    ''' <summary>
    ''' Reuses the current data layer rather than building one, so it sees whatever earlier calls
    ''' left on it; it sends the date range, company, database and document id.
    ''' </summary>
    Public Function fnGetDataSourceForAutoExpense() As DataSet
        Try
            With clsDL
                .StartDate = dtFromDt
                .EndDate = dtEndDt
                .LoggedCompanyId = intComID
                .DBName = strDBName
                .Doc_ID = intDocID
                fnGetDataSourceForAutoExpense = .fnGetDataSourceForAutoExpense()
            End With
        Catch ex As Exception
            StrMsg = ex.Message
            fnGetDataSourceForAutoExpense = Nothing
        End Try
    End Function

    Private intLoggedInCompanyId As Integer
    Public Property LoggedInCompanyId() As Integer
        Get
            Return intLoggedInCompanyId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInCompanyId = Value
        End Set
    End Property
    Private strNarration As String
    Public Property Narration() As String
        Get
            Return strNarration
        End Get
        Set(ByVal Value As String)
            strNarration = Value
        End Set
    End Property
    Private strType As String
    Public Property Type() As String
        Get
            Return strType
        End Get
        Set(ByVal Value As String)
            strType = Value
        End Set
    End Property
    ''' <summary>
    ''' Gives a data layer to the methods that reuse clsDL without creating one, such as
    ''' fnSaveTrans.
    ''' </summary>
    Sub New()
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer
    End Sub

    ''' <summary>
    ''' Sends CompanyID as LoggedInCompanyId and no account; prcGetPreviousAcEntry differs only by
    ''' also sending Ac_Name.
    ''' </summary>
    Public Sub prcGetPreviousEntry()
        Dim dtTemp As New DataTable

        With clsDL
            .DBName = strDBName
            .LoggedInCompanyId = intComID
            dtTemp = .fnGetPreviousEntry()
        End With
        ' Only the first row is read, and an empty result sets the narration to an empty string. A
        ' DBNull in DBH_Narration also gives an empty string.
        If dtTemp.Rows.Count > 0 Then
            strNarration = dtTemp.Rows(0)("DBH_Narration").ToString()
        Else
            strNarration = ""
        End If
    End Sub


    ''' <summary>
    ''' The narration read here replaces any Narration value the caller set before.
    ''' </summary>
    Public Sub prcGetPreviousAcEntry()
        Dim dtTemp As New DataTable
        With clsDL
            .DBName = strDBName
            .Ac_Name = strACName
            .LoggedInCompanyId = intComID
            dtTemp = .fnGetPreviousAcEntry()
        End With
        If dtTemp.Rows.Count > 0 Then
            strNarration = dtTemp.Rows(0)("DBH_Narration").ToString()
        Else
            strNarration = ""
        End If
    End Sub


    ''' <summary>
    ''' Sends only the database name on the current data layer; an exception is not caught here.
    ''' </summary>
    Public Function fnGetHelpFromMaster() As DataTable
        Dim dt As New DataTable
        With clsDL
            .DBName = strDBName
            dt = .fnGetHelpFromMaster()
        End With
        Return dt
    End Function
End Class
