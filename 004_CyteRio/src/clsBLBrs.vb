' Supports bank reconciliation for one bank account, named by BankAcName. It covers opening
' entries (save, update, delete and a duplicate-cheque check), loading transactions for a date
' range, saving changed clearing dates in bulk, and computing the closing balance and report data.
' Each method copies its inputs from the private fields onto the data-layer object created in the
' constructor and returns that layer's result. Callers set company, account, dates and similar
' properties first, because the methods read only the fields. fnSaveBRS is the only method with
' logic of its own: it loops over ChangedEntries and counts failed rows in FailuerCounter.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLBrs

#Region "Declarations"
    ''' <summary>
    ''' Data-layer object created once, with the database name and the LogMaster type, and used by
    ''' every method in this class.
    ''' </summary>
    Private clsDLBrs As clsDataLayer
#End Region

#Region "Properties"
    Public Property LogInPeriodID() As Integer
        Get
            Return intPeriodID
        End Get
        Set(value As Integer)
            intPeriodID = value
        End Set
    End Property
    Public Property LogInCompanyID() As Integer
        Get
            Return intComID
        End Get
        Set(value As Integer)
            intComID = value
        End Set
    End Property

    Public Property Type() As String
        Get
            Return strType
        End Get
        Set(value As String)
            strType = value
        End Set
    End Property

    Public Property EndDate() As Date
        Get
            Return dtEndDate
        End Get
        Set(value As Date)
            dtEndDate = value
        End Set
    End Property

    Public Property StartDate() As Date
        Get
            Return dtStartDate
        End Get
        Set(value As Date)
            dtStartDate = value
        End Set
    End Property

    Public Property BankAcID() As Integer
        Get
            Return intBankAcID
        End Get
        Set(value As Integer)
            intBankAcID = value
        End Set
    End Property

    Public Property BankAcName() As String
        Get
            Return StrBankAcName
        End Get
        Set(value As String)
            StrBankAcName = value
        End Set
    End Property

    ''' <summary>
    ''' The rows fnSaveBRS walks through. Each row must have the columns "Trh_Id", "Entry No",
    ''' "Clearing Date" and "cheque No". If a column is missing, DataRow.Item throws
    ''' ArgumentException when it is read.
    ''' </summary>
    Public Property ChangedEntries() As DataTable
        Get
            Return dtChangedEntries
        End Get
        Set(value As DataTable)
            dtChangedEntries = value
        End Set
    End Property

    ''' <summary>
    ''' Reset to 0 at the start of fnSaveBRS and increased once for each row whose save returns
    ''' False.
    ''' </summary>
    Public Property FailuerCounter() As Integer
        Get
            Return intFailuerCounter
        End Get
        Set(value As Integer)
            intFailuerCounter = value
        End Set
    End Property

    Public Property UserId() As Integer
        Get
            Return intUserId
        End Get
        Set(value As Integer)
            intUserId = value
        End Set
    End Property

    Public Property ChequeNo() As String
        Get
            Return strChequeNo
        End Get
        Set(value As String)
            strChequeNo = value
        End Set
    End Property

    ''' <summary>
    ''' Held and sent as text rather than Date, and so is ChequeClearingDate. fnSaveBRS sets an
    ''' empty string for a missing clearing date.
    ''' </summary>
    Public Property ChequeDate() As String
        Get
            Return dtChqDate
        End Get
        Set(value As String)
            dtChqDate = value
        End Set
    End Property

    Public Property ChequeClearingDate() As String
        Get
            Return dtChqClDate
        End Get
        Set(value As String)
            dtChqClDate = value
        End Set
    End Property

    Public Property DR_CR() As String
        Get
            Return strDRCR
        End Get
        Set(value As String)
            strDRCR = value
        End Set
    End Property

    Public Property Paid_To() As String
        Get
            Return strPaidTo
        End Get
        Set(value As String)
            strPaidTo = value
        End Set
    End Property

    Public Property Amount() As Double
        Get
            Return dblAmount
        End Get
        Set(value As Double)
            dblAmount = value
        End Set
    End Property

    Public Property AsOnDate() As Date
        Get
            Return dtAsOnDate
        End Get
        Set(value As Date)
            dtAsOnDate = value
        End Set
    End Property
    Public Property ID() As Integer
        Get
            Return intID
        End Get
        Set(ByVal value As Integer)
            intID = value
        End Set
    End Property
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property
    Public Property GrpCompanyId() As Integer
        Get
            Return intGrpCompanyId
        End Get
        Set(ByVal value As Integer)
            intGrpCompanyId = value
        End Set
    End Property
    ''' <summary>
    ''' Needs LogInCompanyID, LogInPeriodID and Type; the bank list returned depends on all three.
    ''' </summary>
    Public Function fnGetBankAccounts() As DataTable
        Dim dtEntry As New DataTable
        Dim dlBrs As clsDataLayer = clsDLBrs
        dlBrs.LoggedCompanyId = intComID
        dlBrs.LoggedPeriodId = intPeriodID
        dlBrs.Type = strType
        dtEntry = dlBrs.fnGetBankAccounts
        Return dtEntry
    End Function

    'Starts For Opening BRS
    Public Property Memo() As String
        Get
            Return strMemo
        End Get
        Set(ByVal value As String)
            strMemo = value
        End Set
    End Property
    ''' <summary>
    ''' Creates an opening entry for the account named in BankAcName, as at AsOnDate. It sends every
    ''' cheque field along with user, company, group company and database name.
    ''' </summary>
    Public Function fnSaveOpeningBRS() As Boolean
        Dim dlBrs As clsDataLayer = clsDLBrs
        dlBrs.AsOnDate = dtAsOnDate
        dlBrs.Ac_Name = StrBankAcName
        dlBrs.ChequeNo = strChequeNo
        dlBrs.ChequeDate = dtChqDate
        dlBrs.ChequeClearingDate = dtChqClDate
        dlBrs.DR_CR = strDRCR
        dlBrs.Paid_To = strPaidTo
        dlBrs.Amount = dblAmount
        dlBrs.UserId = intUserId
        dlBrs.LoggedCompanyId = intComID
        dlBrs.DBName = strdbname
        dlBrs.GrpCompanyId = intGrpCompanyId
        Return dlBrs.fnSaveOpeningBRS
    End Function
    ''' <summary>
    ''' Changes the entry chosen by ID. Unlike the save, it does not send the bank account name, so
    ''' the row to change is identified by ID alone.
    ''' </summary>
    Public Function fnUpdateBRS() As Boolean
        Dim dlBrs As clsDataLayer = clsDLBrs
        dlBrs.AsOnDate = dtAsOnDate
        dlBrs.ChequeNo = strChequeNo
        dlBrs.ChequeDate = dtChqDate
        dlBrs.ChequeClearingDate = dtChqClDate
        dlBrs.DR_CR = strDRCR
        dlBrs.Paid_To = strPaidTo
        dlBrs.Amount = dblAmount
        dlBrs.UserId = intUserId
        dlBrs.LoggedCompanyId = intComID
        dlBrs.GrpCompanyId = intGrpCompanyId
        dlBrs.Id = intID
        dlBrs.DBName = strdbname
        Return dlBrs.fnUpdateBRS
    End Function
    ''' <summary>
    ''' Deletes by ID in the database named by DBName; no other field is sent.
    ''' </summary>
    Public Function fnDeleteBRS() As Boolean
        Dim dlBrs As clsDataLayer = clsDLBrs
        dlBrs.Id = intID
        dlBrs.DBName = strdbname
        Return dlBrs.fnDeleteBRS
    End Function
    ''' <summary>
    ''' Loads the opening entries for BankAcName within LogInCompanyID.
    ''' </summary>
    Public Function fnGetForBRS() As DataTable
        Dim dtEntry As New DataTable
        Dim dlBrs As clsDataLayer = clsDLBrs
        dlBrs.DBName = strdbname
        dlBrs.Ac_Name = StrBankAcName
        dlBrs.LoggedCompanyId = intComID
        dtEntry = dlBrs.fnGetForBRS
        Return dtEntry
    End Function

    ''' <summary>
    ''' Sends the bank account name to the data layer's Bank value instead of Ac_Name, together with
    ''' ID and the cheque number. It returns the data layer's string result unchanged.
    ''' </summary>
    Public Function fnIsDuplicateCheaqueNo() As String
        Dim dlBrs As clsDataLayer = clsDLBrs
        dlBrs.Id = intID
        dlBrs.LoggedCompanyId = intComID
        dlBrs.ChequeNo = strChequeNo
        dlBrs.DBName = strdbname
        dlBrs.Bank = StrBankAcName
        Return dlBrs.fnIsDuplicateCheaqueNo
    End Function

    'Ends For Opening BRS

    Public Function fnSaveBRS() As Boolean
        ' Counting starts from zero, so after the loop the counter reflects only this call.
        intFailuerCounter = 0
        Dim flag As Boolean
        ' If ChangedEntries has no rows, the loop body never runs and the method returns False,
        ' the default value of flag. A Nothing table throws before the loop starts.
        For i As Integer = 0 To dtChangedEntries.Rows.Count - 1
            Dim dlBRS As clsDataLayer = clsDLBrs
            dlBRS.TransHdrID = dtChangedEntries.Rows(i).Item("Trh_Id")
            dlBRS.TransNo = dtChangedEntries.Rows(i).Item("Entry No")
            ' A missing clearing date is sent as an empty string, because DBNull cannot be
            ' assigned to the String value.
            If IsDBNull(dtChangedEntries.Rows(i).Item("Clearing Date")) Then
                dlBRS.ChequeClearingDate = ""
            Else
                dlBRS.ChequeClearingDate = dtChangedEntries.Rows(i).Item("Clearing Date")
            End If
            ' ToString turns a DBNull cheque number into an empty string, so no separate null
            ' check is needed here.
            dlBRS.ChequeNo = dtChangedEntries.Rows(i).Item("cheque No").ToString()
            dlBRS.LoggedCompanyId = intComID
            dlBRS.Ac_Name = StrBankAcName
            flag = dlBRS.fnSaveTransForBRS
            ' One failed row does not stop the loop; the remaining rows are still saved. Example:
            ' with three rows where only the second fails, the counter ends at 1.
            If flag = False Then
                intFailuerCounter += 1
            End If
        Next
        ' flag holds only the last row's result. In the three-row example above it is True even
        ' though one row failed, so callers should check FailuerCounter as well.
        Return flag
    End Function


    ''' <summary>
    ''' Loads the account's transactions between StartDate and EndDate, filtered by Type, for the
    ''' reconciliation grid.
    ''' </summary>
    Public Function fnGetTransForBRS() As DataTable
        Dim dtEntry As New DataTable
        Dim dlBrs As clsDataLayer = clsDLBrs
        dlBrs.LoggedCompanyId = intComID
        dlBrs.Ac_Name = StrBankAcName
        dlBrs.StartDate = dtStartDate
        dlBrs.EndDate = dtEndDate
        dlBrs.Type = strType
        dtEntry = dlBrs.fnGetTransForBRS
        Return dtEntry
    End Function

    ''' <summary>
    ''' Sends account, date range, company, period and Memo. The data layer computes the closing
    ''' balance and this method returns it as-is.
    ''' </summary>
    Public Function fnCalculateCurrentBalance() As Double
        Dim dlBrs As clsDataLayer = clsDLBrs
        dlBrs.Ac_Name = StrBankAcName
        dlBrs.EndDate = dtEndDate
        dlBrs.StartDate = dtStartDate
        dlBrs.LoggedCompanyId = intComID
        dlBrs.LoggedPeriodId = intPeriodID
        dlBrs.Memo = strMemo
        Return dlBrs.fnCalculateClsBalanceBRS
    End Function
    ''' <summary>
    ''' Sends the same account, date, company, period and Type values as the transaction load, and
    ''' returns the table used for the report.
    ''' </summary>
    Public Function fnGetReportSource() As DataTable
        Dim dlBrs As clsDataLayer = clsDLBrs
        dlBrs.LoggedCompanyId = intComID
        dlBrs.Ac_Name = StrBankAcName
        dlBrs.StartDate = dtStartDate
        dlBrs.EndDate = dtEndDate
        dlBrs.LoggedCompanyId = intComID
        dlBrs.LoggedPeriodId = intPeriodID
        dlBrs.Type = strType
        Return dlBrs.fnGetReportSourceForBRS
    End Function
#End Region


#Region "Private Member"
    Private intPeriodID As Integer
    Private intComID As Integer
    Private strType As String
    Private dtEndDate As Date
    Private dtStartDate As Date
    Private intBankAcID As Integer
    Private StrBankAcName As String
    Private dtChangedEntries As DataTable
    Private intFailuerCounter As Integer
    Private intUserId As Integer
    'For Opening BRS
    Private strChequeNo As String
    Private dtChqDate As String
    Private dtChqClDate As String
    Private strDRCR As String
    Private strPaidTo As String
    Private dblAmount As Double
    Private dtAsOnDate As Date

    Private intID As Integer
    Private strdbname As String
    Private intGrpCompanyId As Integer
    Private strMemo As String
#End Region

    ''' <summary>
    ''' The database name chosen here is fixed for this object. The DBName property does not change
    ''' it; it only supplies a separate value that some methods send.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)
        clsDLBrs = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.LogMaster)
    End Sub

End Class
