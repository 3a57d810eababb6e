' Holds one date range, or a whole table of them, and passes it to the data layer to read, add,
' update, save in a batch or delete by type. The data layer is created once in New without a
' database name, so each method first copies DBName onto it, and DBName must be set before any
' call. The add and update methods send the fields one by one and also as a single row built by
' fnDateRangeRow. fnAddEditDateRange instead sends the DateRange and DeleteRows tables as the
' caller set them. The two read methods return Nothing on failure; the write methods return False.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLDateRangeMaster
    'need a dl for calling methods
    Dim Dl As clsDataLayer
#Region "Private Members"
    Private strRangeName As String
    Private strType As String
    Private intOrderNo As Integer
    Private dtpSTDate As Date
    Private dtpEDDate As Date
    Private blnLock As Boolean
    ''' <summary>
    ''' Held as an Integer and passed as the data layer's UserId by the add, update and batch-save
    ''' methods.
    ''' </summary>
    Private intUserID As Integer

    ''' <summary>
    ''' Sent as separate values only by fnUpdateDateRange. fnAddDateRange still puts them in the row
    ''' from fnDateRangeRow, as default dates and Nothing when never set.
    ''' </summary>
    Private dtpPrevSTDate As Date
    Private dtpPrevEDDate As Date
    Private strPrevType As String
    ''' <summary>
    ''' Inputs used only by fnAddEditDateRange, which ignores the single-range fields apart from
    ''' DBName and UserID.
    ''' </summary>
    Private dtDateRange As DataTable
    Private dtDelRow As DataTable

    Private strdbname As String
#End Region
#Region "Property Blocks"
    Public Property RangeName() As String
        Get
            Return strRangeName
        End Get

        Set(ByVal Value As String)
            strRangeName = Value
        End Set
    End Property

    Public Property Type() As String
        Get
            Return strType
        End Get

        Set(ByVal Value As String)
            strType = Value
        End Set
    End Property

    Public Property OrderNo() As Integer
        Get
            Return intOrderNo
        End Get

        Set(ByVal Value As Integer)
            intOrderNo = Value
        End Set
    End Property

    Public Property StartDate() As Date
        Get
            Return dtpSTDate
        End Get

        Set(ByVal Value As Date)
            dtpSTDate = Value
        End Set
    End Property

    Public Property EndDate() As Date
        Get
            Return dtpEDDate
        End Get

        Set(ByVal Value As Date)
            dtpEDDate = Value
        End Set
    End Property
    Public Property LockStatus() As Boolean
        Get
            Return blnLock
        End Get
        Set(ByVal Value As Boolean)
            blnLock = Value
        End Set
    End Property
    Public Property UserID() As Integer
        Get
            Return intUserID

        End Get
        Set(ByVal Value As Integer)
            intUserID = Value
        End Set
    End Property
    Public Property PrevStartDate() As Date
        Get
            Return dtpPrevSTDate
        End Get
        Set(ByVal Value As Date)
            dtpPrevSTDate = Value
        End Set
    End Property
    Public Property PrevEndDate() As Date
        Get
            Return dtpPrevEDDate
        End Get
        Set(ByVal Value As Date)
            dtpPrevEDDate = Value
        End Set
    End Property
    Public Property PrevType() As String
        Get
            Return strPrevType
        End Get

        Set(ByVal Value As String)
            strPrevType = Value
        End Set
    End Property
    Public Property DateRange() As DataTable
        Get
            Return dtDateRange
        End Get
        Set(ByVal Value As DataTable)
            dtDateRange = Value
        End Set
    End Property

    Public Property DeleteRows() As DataTable
        Get
            Return dtDelRow
        End Get
        Set(ByVal Value As DataTable)
            dtDelRow = Value
        End Set
    End Property
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property
#End Region
#Region "Public methods"
    ''' <summary>
    ''' Filters by Type, which is sent as DRType. On any exception the result is Nothing, not an
    ''' empty table, so callers must check for Nothing before reading rows.
    ''' </summary>
    Public Function fnGetDateRangeMatser() As DataTable
        Dim dt As New DataTable
        Try
            With Dl
                .DBName = strdbname
                .DRType = strType
                dt = .fnGetDateRangeMatser()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Needs only DBName; like fnGetDateRangeMatser, it returns Nothing on failure.
    ''' </summary>
    Public Function fnGetType() As DataTable
        Dim dt As New DataTable
        Try
            With Dl
                .DBName = strdbname
                dt = .fnGetType()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' The row argument is built from this class's fields after the assignments above, so it
    ''' carries the same values as the separate properties; an exception in either step returns
    ''' False.
    ''' </summary>
    Public Function fnAddDateRange() As Boolean
        Try
            With Dl
                .DBName = strdbname
                .DRType = strType
                .StartDate = dtpSTDate
                .EndDate = dtpEDDate
                .RangeName = strRangeName
                .OrdNo = intOrderNo
                .LockStatus = blnLock
                .UserId = intUserID
                Return .fnAddDateRange(fnDateRangeRow())
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The same as fnAddDateRange plus the three Prev values, which the add path sends only inside
    ''' the row.
    ''' </summary>
    Public Function fnUpdateDateRange() As Boolean
        Try
            With Dl
                .DBName = strdbname
                .DRType = strType
                .StartDate = dtpSTDate
                .EndDate = dtpEDDate
                .PrevType = strPrevType
                .PrevStartDate = dtpPrevSTDate
                .PrevEndDate = dtpPrevEDDate
                .RangeName = strRangeName
                .OrdNo = intOrderNo
                .LockStatus = blnLock
                .UserId = intUserID
                Return .fnUpdateDateRange(fnDateRangeRow())
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The fields above as one row of the date-range table that fnAddEditDateRange hands over
    ''' (the previous type and dates included, for an update).
    ''' </summary>
    Private Function fnDateRangeRow() As DataRow
        ' A fresh table on each call, so the returned row is that table's only row. Columns added
        ' by name alone are String; the rest carry the type given.
        Dim dt As New DataTable
        With dt.Columns
            .Add("Type") : .Add("Start Date", GetType(Date)) : .Add("End Date", GetType(Date)) : .Add("Range Name")
            .Add("Order No", GetType(Integer)) : .Add("Lock", GetType(Boolean))
            .Add("PrevType") : .Add("PrevStartDate", GetType(Date)) : .Add("PrevEndDate", GetType(Date))
        End With
        ' Values are matched to columns by position, so this order must follow the column order
        ' above: for example, the fifth value, intOrderNo, lands in the Integer 'Order No' column.
        Return dt.Rows.Add(strType, dtpSTDate, dtpEDDate, strRangeName, intOrderNo, blnLock, strPrevType, dtpPrevSTDate, dtpPrevEDDate)
    End Function

    ''' <summary>
    ''' Sends the whole DateRange table together with DeleteRows in a single call. Neither table is
    ''' checked here, so an unset table goes through as Nothing.
    ''' </summary>
    Public Function fnAddEditDateRange() As Boolean
        Try
            With Dl
                .DBName = strdbname
                .DR = dtDateRange
                .UserId = intUserID
                .DeleteRows = dtDelRow
                Return .fnAddEditDateRange
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The type goes onto the data layer's Type property here, whereas the other methods set
    ''' DRType.
    ''' </summary>
    Public Function fnDeleteByType() As Boolean
        Try
            With Dl
                .DBName = strdbname
                .Type = strType
                Return .fnDeleteByType
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' No database name is given at construction; DBName is applied on each call instead.
    ''' </summary>
    Public Sub New()
        Dl = New clsDataLayer()
    End Sub
End Class
