' Holds one cheque book's values, such as bank, book number, first cheque number, count, issue
' date and the table of cheque numbers, and forwards them to a data-layer object bound to a
' database in the constructor. Methods cover duplicate and presence checks, listing books and
' their cheques, saving, editing, deleting and refreshing status. Each copies just the values its
' call needs into the shared data-layer object before calling. The database comes from the
' constructor argument, and no method here sends DBName.
Imports DLPP = SolleTix.Galnelin.DataLayer

Public Class clsBLChequeBookMaster
    'variables
    Dim clsDL As DLPP.clsDataLayer
    Dim strdbname As String
    Dim intCompanyId As Integer
    Dim intId As Integer
    Dim strbankname As String
    Dim dateissue As Date
    Dim intfchno As Integer
    Dim intnos As Integer
    Dim intchbookno As Integer
    Dim strusedch As String
    Dim strcancelch As String
    Dim strremark As String
    Dim dtchequenos As DataTable
    Dim struserid As String

    Public Property DBName() As String
        Get
            Return Me.strdbname
        End Get
        Set(ByVal Value As String)
            Me.strdbname = Value
        End Set
    End Property
    Public Property CompanyId() As Integer
        Get
            Return Me.intCompanyId
        End Get
        Set(ByVal Value As Integer)
            Me.intCompanyId = Value
        End Set
    End Property
    Public Property Id() As Integer
        Get
            Return Me.intId
        End Get
        Set(ByVal Value As Integer)
            Me.intId = Value
        End Set
    End Property
    Public Property Bank() As String
        Get
            Return Me.strbankname
        End Get
        Set(ByVal Value As String)
            Me.strbankname = Value
        End Set
    End Property
    Public Property Issuedate() As Date
        Get
            Return Me.dateissue
        End Get
        Set(ByVal Value As Date)
            Me.dateissue = Value
        End Set
    End Property
    ''' <summary>
    ''' Cheque numbers are Integers, so any leading zeros a caller types are not kept.
    ''' </summary>
    Public Property FirstCheque() As Integer
        Get
            Return Me.intfchno
        End Get
        Set(ByVal Value As Integer)
            Me.intfchno = Value
        End Set
    End Property
    Public Property NosOfCh() As Integer
        Get
            Return Me.intnos
        End Get
        Set(ByVal Value As Integer)
            Me.intnos = Value
        End Set
    End Property
    Public Property Chequebookno() As Integer
        Get
            Return Me.intchbookno
        End Get
        Set(ByVal Value As Integer)
            Me.intchbookno = Value
        End Set
    End Property
    Public Property Usedch() As String
        Get
            Return Me.strusedch
        End Get
        Set(ByVal Value As String)
            Me.strusedch = Value
        End Set
    End Property
    Public Property Cancelch() As String
        Get
            Return Me.strcancelch
        End Get
        Set(ByVal Value As String)
            Me.strcancelch = Value
        End Set
    End Property
    Public Property Remark() As String
        Get
            Return Me.strremark
        End Get
        Set(ByVal Value As String)
            Me.strremark = Value
        End Set
    End Property
    ''' <summary>
    ''' Stores the caller's DataTable reference; save and edit pass that same reference on to the
    ''' data layer.
    ''' </summary>
    Public Property Chequedetails() As DataTable
        Get
            Return Me.dtchequenos
        End Get
        Set(ByVal Value As DataTable)
            Me.dtchequenos = Value
        End Set
    End Property
    Public Property UserId() As String
        Get
            Return Me.struserid
        End Get
        Set(ByVal Value As String)
            Me.struserid = Value
        End Set
    End Property

    ''' <summary>
    ''' Sends six values: bank, book number, first cheque, count, Id and company; any left unset
    ''' goes as 0 or Nothing.
    ''' </summary>
    Public Function fncheckduplicateChequebooknoAndChNo() As DataSet
        With clsDL
            .Bank = Me.strbankname
            .Chequebookno = Me.intchbookno
            .FirstCheque = Me.intfchno
            .NosOfCh = Me.intnos
            .Id = Me.intId
            .CompanyId = Me.intCompanyId
            Return .fncheckduplicateChequebooknoAndChNo()
        End With
    End Function

    ''' <summary>
    ''' Sends only bank, Id and company.
    ''' </summary>
    Public Function fncFillChqBookNo() As DataSet
        With clsDL
            .Bank = strbankname
            .Id = Me.intId
            .CompanyId = Me.intCompanyId
            Return .fncFillChqBookNo()
        End With
    End Function

    ''' <summary>
    ''' Save and edit send the same nine values, including the Chequedetails table; save also sends
    ''' Remark, which edit takes from each row. Keep the two lists in step when a field is added.
    ''' </summary>
    Public Function fnSaveChequebookdetails() As Boolean
        With clsDL
            .Bank = Me.strbankname
            .Chequebookno = Me.intchbookno
            .FirstCheque = Me.intfchno
            .NosOfCh = Me.intnos
            .Issuedate = Me.dateissue
            .CompanyId = Me.intCompanyId
            .Id = Me.intId
            .UserId = Me.struserid
            .Chequedetails = Me.dtchequenos
            .Remark = Me.strremark
            Return .fnSaveChequebookdetails()
        End With
    End Function

    ''' <summary>
    ''' Returns the data layer's Boolean directly; there is no exception handling, so failures reach
    ''' the caller.
    ''' </summary>
    Public Function fnEditchequebook() As Boolean
        With clsDL
            .Bank = Me.strbankname
            .Chequebookno = Me.intchbookno
            .FirstCheque = Me.intfchno
            .NosOfCh = Me.intnos
            .Issuedate = Me.dateissue
            .CompanyId = Me.intCompanyId
            .Id = Me.intId
            .UserId = Me.struserid
            .Chequedetails = Me.dtchequenos
            Return .fnEditchequebook()
        End With
    End Function

    ''' <summary>
    ''' Deletes by Id alone, with no company or bank, so Id must be set before the call.
    ''' </summary>
    Public Function fnDeletecheques() As Boolean
        With clsDL
            .Id = Me.intId
            Return .fnDeletecheques()
        End With
    End Function

    ''' <summary>
    ''' Lists by company only; fnFilldgvForChequeNos then takes a book's Id to list its cheques.
    ''' </summary>
    Public Function fnFilldgvForchequebook() As DataTable
        With clsDL
            .CompanyId = Me.intCompanyId
            Return .fnFilldgvForchequebook()
        End With
    End Function

    Public Function fnFilldgvForChequeNos() As DataTable
        With clsDL
            .Id = Me.intId
            Return .fnFilldgvForChequeNos()
        End With
    End Function

    ''' <summary>
    ''' Only the company and the fixed group name "Bank" are sent, so callers cannot ask for another
    ''' group through this method.
    ''' </summary>
    Public Function fnGetByGroupName() As DataTable
        With clsDL
            .CompanyId = Me.intCompanyId
            .GPName = "Bank"
            Return .fnGetByGroupName()
        End With
    End Function

    ''' <summary>
    ''' Looks up by company, book number and bank; unlike the duplicate check, Id and the cheque
    ''' range are not sent.
    ''' </summary>
    Public Function fnCheckChqBookIsPresent() As DataTable
        With clsDL
            .CompanyId = Me.intCompanyId
            .Chequebookno = Me.intchbookno
            .Bank = Me.strbankname
            Return .fncheckChqBookIsPresent()
        End With
    End Function

    ''' <summary>
    ''' Sends only the company and returns the data layer's Boolean.
    ''' </summary>
    Public Function fnRefreshUpdateStatus() As Boolean
        With clsDL
            .CompanyId = Me.intCompanyId
            Return .fnRefreshUpdateStatus()
        End With
    End Function

    ''' <summary>
    ''' Binds the data layer to the given database name with the ERP SQL database type; this is the
    ''' only place the database is chosen.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)
        clsDL = New DLPP.clsDataLayer(strdbname, DLPP.clsDataLayer.DataBaseType.ERPSQLType)
    End Sub

End Class
