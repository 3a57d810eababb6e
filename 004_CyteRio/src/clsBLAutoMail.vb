' Passes e-mail settings, log entries and address book data between callers and one data layer
' created in the constructor. Each method copies the properties it needs onto that shared object
' and returns its result. Values such as UserId set by one call therefore stay on the data layer
' for later calls. None of the methods catches exceptions.
Imports System

Imports SolleTix.Galnelin
Public Class clsBLAutoMail
    Dim clsDL As SolleTix.Galnelin.DataLayer.clsDataLayer
    Private strdbname As String
    Private strUserID As String
    Private strFromEmail As String
    Private strToEmail As String
    Private strSubject As String
    Private strBodySummary As String
    Private stremailid As String
    ''' <summary>
    ''' Holds the list given to ArrEmail. The setter accepts any Array but stores it in this String
    ''' array field, so it must be given a String array or the assignment fails.
    ''' </summary>
    Private ArrEmailid As String()
    Private strACName As String


    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property

    Public Property UserId() As String
        Get
            Return strUserID
        End Get
        Set(ByVal Value As String)
            strUserID = Value
        End Set
    End Property

    Public Property FromEmail() As String
        Get
            Return strFromEmail
        End Get
        Set(ByVal value As String)
            strFromEmail = value
        End Set
    End Property

    Public Property ToEmail() As String
        Get
            Return strToEmail
        End Get
        Set(ByVal value As String)
            strToEmail = value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return strSubject
        End Get
        Set(ByVal value As String)
            strSubject = value
        End Set
    End Property


    Public Property BodySummary() As String
        Get
            Return strBodySummary
        End Get
        Set(ByVal value As String)
            strBodySummary = value
        End Set
    End Property


    Public Property Email() As String
        Get
            Return stremailid
        End Get
        Set(ByVal Value As String)
            stremailid = Value
        End Set
    End Property

    Public Property ArrEmail() As Array
        Get
            Return ArrEmailid
        End Get
        Set(ByVal Value As Array)
            ArrEmailid = Value
        End Set
    End Property

    Public Property Ac_Name() As String
        Get
            Return strACName
        End Get
        Set(ByVal Value As String)
            strACName = Value
        End Set
    End Property

    ''' <summary>
    ''' Sends only the database name and returns the data layer's DataSet as it comes.
    ''' </summary>
    Public Function fnGetEmailList() As DataSet
        Dim dt As DataSet
        With clsDL
            .DBName = strdbname
            dt = .fnGetEmailList()

        End With

        Return dt
    End Function

    ''' <summary>
    ''' Sends the database name and the user id, and returns the data layer's DataSet.
    ''' </summary>
    Public Function fngetFromEmailIdandSmtp() As DataSet
        Dim dt As DataSet
        With clsDL
            .DBName = strdbname
            .UserId = strUserID
            dt = .fngetFromEmailIdandSmtp()

        End With

        Return dt
    End Function

    ''' <summary>
    ''' Passes the sender, recipient, subject and summary as plain strings; the Boolean comes
    ''' straight from the data layer.
    ''' </summary>
    Public Function fnSaveEmailLog() As Boolean
        With clsDL
            .DBName = strdbname
            .UserId = strUserID
            .FromEmail = strFromEmail
            .ToEmail = strToEmail
            .Subject = strSubject
            .BodySummary = strBodySummary

            fnSaveEmailLog = .fnSaveEmailLog()
        End With
    End Function

    ''' <summary>
    ''' Sends both the single address in Email and the ArrEmail list, then returns the data layer's
    ''' Boolean.
    ''' </summary>
    Public Function fnSaveAddressBook() As Boolean
        With clsDL
            .DBName = strdbname
            .Email = stremailid
            .ArrEmail = ArrEmailid
            fnSaveAddressBook = .fnSaveAddressBook()
        End With
    End Function

    ''' <summary>
    ''' Looks up by Ac_Name, and the database name is the only other value sent.
    ''' </summary>
    Public Function fnGetEmailId() As DataTable
        Dim dt As DataTable
        With clsDL
            .DBName = strdbname
            .Ac_Name = strACName
            dt = .fnGetEmailId()
        End With

        Return dt
    End Function

    Public Sub New()
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer
    End Sub

End Class
