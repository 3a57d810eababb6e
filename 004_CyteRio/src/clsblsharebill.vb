Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports SolleTix.Galnelin.DataLayer

''' <summary>
''' Only the broker filter lookup lives here. The data layer is made without a database name, so
''' DBName and LoggedCompanyId must be set before fnGetBrokerForFilter, which copies them in on each
''' call. Sdate and Edate are not sent.
''' </summary>
Public Class clsBLShareBill
    Private clsdl As New clsDataLayer()
    Private strdbname As String
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property
    Private intLoggedCompanyID As Integer
    Public Property LoggedCompanyId() As Integer
        Get
            Return intLoggedCompanyID
        End Get
        Set(ByVal Value As Integer)
            intLoggedCompanyID = Value
        End Set
    End Property
    Private dtpSdate As DateTime
    Private dtpEDate As DateTime
    Public Property Sdate() As DateTime
        Get
            Sdate = dtpSdate
        End Get
        Set(ByVal value As DateTime)
            dtpSdate = value
        End Set
    End Property
    Public Property Edate() As DateTime
        Get
            Edate = dtpEDate
        End Get
        Set(ByVal value As DateTime)
            dtpEDate = value
        End Set
    End Property
    Public Function fnGetBrokerForFilter() As DataSet
        With clsdl
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Return .fnGetBrokerForFilter()
        End With
    End Function
    Public Sub New()
        MyBase.New()
    End Sub
End Class
