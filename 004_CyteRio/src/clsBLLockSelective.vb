' Wraps selective-lock reads and saves for one company. It uses a data layer bound at construction
' to the given database name as a SQL database. Each method copies CompanyId onto that instance
' first; the save and the check also copy UserId, and the save copies the lock table as well.
' fnEditSelectiveLock sends whichever table was last assigned to SelectiveLockTable, so that
' property has to be filled before saving.
Imports SolleTix.Galnelin.DataLayer

Public Class clsBLLockSelective
    Private Dl As clsDataLayer
    Private dtSelectiveLock As DataTable
    Private intUserId As Integer
    Private intCompanyId As Integer
    Public Property SelectiveLockTable() As DataTable
        Get
            Return dtSelectiveLock
        End Get
        Set(ByVal Value As DataTable)
            dtSelectiveLock = New DataTable
            dtSelectiveLock = Value
        End Set
    End Property
    Public Property UserId() As Integer
        Get
            Return intUserId
        End Get
        Set(ByVal Value As Integer)
            intUserId = Value
        End Set
    End Property
    Public Property CompanyId() As Integer
        Get
            Return intCompanyId
        End Get
        Set(ByVal Value As Integer)
            intCompanyId = Value
        End Set
    End Property
    Public Function fnGetSelectiveLock() As DataTable
        Dim tblSelectiveLock As New DataTable
        With Dl
            .CompanyId = intCompanyId
        End With
        Return Dl.fnGetSelectiveLock
    End Function
    Public Function fnEditSelectiveLock() As Boolean
        With Dl
            ' UserId is held as an Integer but sent as text, so 12 goes across as "12".
            .UserId = CStr(intUserId)
            .CompanyId = intCompanyId
            .SelectiveLockTable = dtSelectiveLock
        End With
        Return Dl.fnSaveSelectiveLock
    End Function
    Public Sub New(ByVal strdbname As String)
        Dl = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname, SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.SqlDataBase)
    End Sub

    ''' <summary>
    ''' Returns nothing: it sends UserId and CompanyId and then runs the data layer's
    ''' fnChecSelectiveLock on the same instance.
    ''' </summary>
    Public Sub fnChecSelectiveLock()
        With Dl
            .UserId = CStr(intUserId)
            .CompanyId = intCompanyId
            .fnChecSelectiveLock()
        End With
    End Sub
End Class
