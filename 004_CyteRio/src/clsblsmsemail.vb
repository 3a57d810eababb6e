' Queues SMS or e-mail messages and fetches the account, e-mail, signature and report data used
' with them. All calls go through one clsDataLayer made without a database name, so DBName must be
' set before any call; every function copies strdbname onto the data layer first. fnAddSMSToQue
' splits MsgTo on commas and adds one queue entry per recipient, cleaning each number with
' PrcRemoveSpace. The other functions are single lookups.
Imports SolleTix.Galnelin.DataLayer
Public Class clsblSmsEmail
    Private clsDl As New clsDataLayer()
    Private strMsg As String
    Public Property Msg() As String
        Get
            Msg = strMsg
        End Get
        Set(ByVal value As String)
            strMsg = value
        End Set
    End Property
    Private strTo As String
    Public Property MsgTo() As String
        Get
            MsgTo = strTo
        End Get
        Set(ByVal value As String)
            strTo = value
        End Set
    End Property
    Private strUserID As String
    Public Property UserID() As String
        Get
            UserID = strUserID
        End Get
        Set(ByVal value As String)
            strUserID = value
        End Set
    End Property
    Private intPriority As String
    Public Property Priority() As Integer
        Get
            Priority = intPriority
        End Get
        Set(ByVal value As Integer)
            intPriority = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at 0 and is sent as Ref with every queued entry unless changed.
    ''' </summary>
    Private intRef As Integer = 0
    Public Property Ref() As Integer
        Get
            Ref = intRef
        End Get
        Set(ByVal value As Integer)
            intRef = value
        End Set
    End Property
    Private strdbname As String
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property
    Private strQueAttchPath As String
    Public Property AttchPath() As String
        Get
            AttchPath = strQueAttchPath
        End Get
        Set(ByVal value As String)
            strQueAttchPath = value
        End Set
    End Property
    Private blnQueHasAtt As Boolean
    Public Property HasAtt() As Boolean
        Get
            HasAtt = blnQueHasAtt
        End Get
        Set(ByVal value As Boolean)
            blnQueHasAtt = value
        End Set
    End Property
    Private blnQueSent As Boolean
    Public Property Sent() As Boolean
        Get
            Sent = blnQueSent
        End Get
        Set(ByVal value As Boolean)
            blnQueSent = value
        End Set
    End Property
    Private strSubject As String
    Public Property Subject() As String
        Get
            Subject = strSubject
        End Get
        Set(ByVal value As String)
            strSubject = value
        End Set
    End Property
    Private intMessageType As Integer
    Public Property MessageType() As Integer
        Get
            Return intMessageType
        End Get
        Set(ByVal value As Integer)
            intMessageType = value
        End Set
    End Property
    Private intCompanyId As Integer
    Public Property LoggedInCompanyId() As Integer
        Get
            LoggedInCompanyId = intCompanyId
        End Get
        Set(ByVal value As Integer)
            intCompanyId = value
        End Set
    End Property
#Region "SMS"
    ''' <summary>
    ''' Returns only the status of the last entry queued, because each pass overwrites intStatus.
    ''' Every entry gets its own Now() as QueInTime, Status False, an empty FailedMsg and the shared
    ''' message fields. For MsgTo "0981 2, 0777", Split gives "0981 2" and " 0777", which become
    ''' "9812" and "777". An empty MsgTo still yields one entry with an empty recipient, and a MsgTo
    ''' of Nothing throws at Split.
    ''' </summary>
    Public Function fnAddSMSToQue() As Integer
        Dim intStatus As Integer
        Dim strNo() As Object
        With clsDl
            strNo = strTo.Split(",")
            For i As Integer = 0 To strNo.Length - 1
                .DBName = strdbname
                .QueMsg = strMsg
                .MsgTo = PrcRemoveSpace(strNo(i))
                .Status = False
                .QueInTime = Now()
                .QueOutTime = Nothing
                .FailedMsg = ""
                .MessageType = intMessageType
                .Sent = blnQueSent
                .AttchPath = strQueAttchPath
                .HasAtt = blnQueHasAtt
                .MessagePriority = intPriority
                .Subject = strSubject
                .UserId = strUserID
                .Ref = intRef
                intStatus = .FnAddToQue()
            Next
        End With
        Return intStatus
    End Function
    Public Function fnGetAccountListForSMSNew() As DataTable
        With clsDl
            .DBName = strdbname
            Return .fnGetAccountListForSMSNew
        End With
    End Function

    ''' <summary>
    ''' Unlike the other lookups here, this also sends the company id.
    ''' </summary>
    Public Function fnGetAccountDetailsForSMS() As DataTable
        With clsDl
            .DBName = strdbname
            .LoggedInCompanyId = intCompanyId
            Return .fnGetAccountDetailsForSMS
        End With
    End Function

#End Region
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Removes every space, then drops a single leading zero. For example, "0 987 6" becomes
    ''' "09876" and then "9876", while "00123" keeps one zero and becomes "0123". An empty string
    ''' comes back empty.
    ''' </summary>
    Public Function PrcRemoveSpace(ByVal strNo As String) As String
        strNo = strNo.Replace(" ", "")
        If strNo.StartsWith("0") Then
            strNo = strNo.Substring(1, strNo.Length - 1)
        End If
        Return strNo
    End Function

    Public Function fnGetSMSLink() As String
        With clsDl
            .DBName = strdbname
            Return .fnGetSMSLink()
        End With
    End Function
    'for mailing customer list
    Public Function fnGetAccountListForSMS() As DataTable
        ' Calls the same data-layer method as fnGetAccountListForSMSNew, so both functions return
        ' the same list.
        Dim dt As DataTable
        With clsDl
            .DBName = strdbname
            dt = .fnGetAccountListForSMSNew
        End With
        Return dt
    End Function
    Public Function fnGetEmailList() As DataSet
        Dim ds As DataSet
        With clsDl
            .DBName = strdbname
            ds = .fnGetEmailList
        End With
        Return ds
    End Function

    ''' <summary>
    ''' Sends UserID along with the database name.
    ''' </summary>
    Public Function fnGetSignatureDetails() As DataSet
        With clsDl
            .DBName = strdbname
            .UserId = strUserID
            Return .fnGetSignatureDetails()
        End With
    End Function

    ''' <summary>
    ''' Any exception is returned as Nothing rather than raised.
    ''' </summary>
    Public Function fnGetReportSourceForuserMaster() As DataTable
        Try
            Dim dt As DataTable
            With clsDl
                .DBName = strdbname
                dt = .fnGetReportSourceForuserMaster
            End With
            Return dt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Apart from DBName, the data layer gets this method's parameters rather than the class
    ''' fields. On failure a new plain Exception carrying only the message is thrown, so the
    ''' original exception type and inner details are not passed on.
    ''' </summary>
    Public Function FnGetReportForMessage(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal blnAllMachine As Boolean, ByVal intMessageType As Integer, ByVal strcrit As String) As DataTable
        Try
            With clsDl
                .DBName = strdbname
                Return .FnGetReportForMessage(startDate, endDate, blnAllMachine, intMessageType, strcrit)
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
