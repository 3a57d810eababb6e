Imports SolleTix.Galnelin.DataLayer


''' <summary>
''' The properties gather one user's fields. Each fn method copies the fields it needs onto a single
''' shared data layer and calls the layer method of the same name. Save and edit send the full field
''' set; the lookups send only name and/or id.
''' </summary>
Public Class clsBLUserMaster

    ''' <summary>
    ''' Built in New with the SqlServer type. fnFillModuleList replaces it with a parameterless
    ''' clsDataLayer, and every later call on this object goes through that replacement. Values
    ''' assigned to it persist from one call to the next.
    ''' </summary>
    Private Dl As clsDataLayer
    ''' <summary>
    ''' Passed to the layer as _ArrCom by both save and edit. This class neither reads nor checks
    ''' its contents.
    ''' </summary>
    Private arrCom() As String

    Private blnIsSSL As Boolean
    Private stremailid As String
    Private strSmtp As String

    Private strdbname As String
    Private strUserMasterId As String
    Private strUId As String
    Private strname As String
    Private strDesignation As String
    Private strRole As String
    Private dateExpiry As Date
    ''' <summary>
    ''' This backs the Suspen property, not Expiry; the Expiry date is held in dateExpiry. Both are
    ''' passed to the layer under the Suspen and Expiry names.
    ''' </summary>
    Private blnExpiry As Boolean
    Private strPassword As String
    Private dtUserAccess As DataTable


    Private stremailpass As String
    Private strReminderUser As String
    Private strSignText1 As String
    Private strSignText2 As String
    Private strSignText3 As String
    Private strSignText4 As String
    Private strSignText5 As String
    Private strSignTextImg As String
    Private strSignText6 As String
    Private strSignText7 As String
    Private strSignText8 As String
    Private strSignText9 As String
    Private strSignText10 As String
    Private strUserMobNo As String
    Private strProjectDesignation As String
    ''' <summary>
    ''' Passed through without rounding or a range check. It is 0 if never set.
    ''' </summary>
    Private dblRatePerHour As Double

    Public Property _ArrCom() As String()
        Get
            Return arrCom
        End Get
        Set(value As String())
            arrCom = value
        End Set
    End Property

    Public Property SSL() As Boolean
        Get
            Return blnIsSSL
        End Get
        Set(ByVal value As Boolean)
            blnIsSSL = value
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
    Public Property Smtp() As String
        Get
            Return strSmtp
        End Get
        Set(ByVal Value As String)
            strSmtp = Value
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

    Public Property UserMasterId() As String

        Get
            Return strUserMasterId
        End Get
        Set(value As String)
            strUserMasterId = value
        End Set
    End Property

    Public Property UId() As String
        Get
            Return strUId
        End Get
        Set(ByVal Value As String)
            strUId = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return strname
        End Get
        Set(ByVal Value As String)
            strname = Value
        End Set
    End Property
    Public Property Designation() As String
        Get
            Return strDesignation
        End Get
        Set(ByVal Value As String)
            strDesignation = Value
        End Set
    End Property
    Public Property Role() As String
        Get
            Return strRole
        End Get
        Set(ByVal Value As String)
            strRole = Value
        End Set
    End Property
    Public Property Expiry() As Date
        Get
            Return dateExpiry
        End Get
        Set(ByVal Value As Date)
            dateExpiry = Value
        End Set
    End Property
    Public Property Suspen() As Boolean
        Get
            Return blnExpiry
        End Get
        Set(ByVal Value As Boolean)
            blnExpiry = Value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return strPassword
        End Get
        Set(ByVal Value As String)
            strPassword = Value
        End Set
    End Property
    Public Property UserAccess() As DataTable
        Get
            Return dtUserAccess
        End Get
        Set(ByVal value As DataTable)
            dtUserAccess = value
        End Set
    End Property

    Public Property EmailPass() As String

        Get
            Return stremailpass
        End Get
        Set(value As String)
            stremailpass = value
        End Set
    End Property

    Public Property ReminderUser() As String
        Get
            Return strReminderUser
        End Get
        Set(value As String)
            strReminderUser = value
        End Set
    End Property

    Public Property SignText1() As String
        Get
            Return strSignText1
        End Get
        Set(value As String)
            strSignText1 = value
        End Set
    End Property

    Public Property SignText2() As String
        Get
            Return strSignText2
        End Get
        Set(value As String)
            strSignText2 = value
        End Set
    End Property

    Public Property SignText3() As String
        Get
            Return strSignText3
        End Get
        Set(value As String)
            strSignText3 = value
        End Set
    End Property

    Public Property SignText4() As String
        Get
            Return strSignText4
        End Get
        Set(value As String)
            strSignText4 = value
        End Set
    End Property

    Public Property SignText5() As String
        Get
            Return strSignText5
        End Get
        Set(value As String)
            strSignText5 = value
        End Set
    End Property
    Public Property SignTextImg() As String
        Get
            Return strSignTextImg
        End Get
        Set(value As String)
            strSignTextImg = value
        End Set
    End Property

    Public Property SignText6() As String
        Get
            Return strSignText6
        End Get
        Set(value As String)
            strSignText6 = value
        End Set
    End Property
    Public Property SignText7() As String
        Get
            Return strSignText7
        End Get
        Set(value As String)
            strSignText7 = value
        End Set
    End Property
    Public Property SignText8() As String
        Get
            Return strSignText8
        End Get
        Set(value As String)
            strSignText8 = value
        End Set
    End Property
    Public Property SignText9() As String
        Get
            Return strSignText9
        End Get
        Set(value As String)
            strSignText9 = value
        End Set
    End Property
    Public Property SignText10() As String
        Get
            Return strSignText10
        End Get
        Set(value As String)
            strSignText10 = value
        End Set
    End Property

    Public Property UserMobNo() As String
        Get
            Return strUserMobNo
        End Get
        Set(value As String)
            strUserMobNo = value
        End Set
    End Property

    Public Property ProjectDesignation() As String
        Get
            Return strProjectDesignation
        End Get
        Set(value As String)
            strProjectDesignation = value
        End Set
    End Property

    Public Property RatePerHour() As Double

        Get
            Return dblRatePerHour
        End Get
        Set(value As Double)
            dblRatePerHour = value
        End Set
    End Property

    ''' <summary>
    ''' Assigns nothing before the call, so it relies on the database chosen when Dl was built, or
    ''' on a DBName left by an earlier call. Exceptions are logged with Trace.TraceError and become
    ''' a Nothing return.
    ''' </summary>
    Public Function fnGetReminderUsers() As DataTable
        Try
            Return Dl.fnGetReminderUsers()
        Catch ex As Exception
            System.Diagnostics.Trace.TraceError("fnGetReminderUsers: " & ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets DBName, then uses the same catch-and-return-Nothing pattern. Most methods below have no
    ''' Try block and let exceptions reach the caller.
    ''' </summary>
    Public Function fnGetProjectDesignation() As DataTable
        Try
            With Dl
                .DBName = strdbname
                Return .fnGetProjectDesignation()
            End With
        Catch ex As Exception
            System.Diagnostics.Trace.TraceError("fnGetProjectDesignation: " & ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only DBName is sent. There is no error handling, so a data-layer exception propagates to the
    ''' caller.
    ''' </summary>
    Public Function fnGetUserDetails() As DataSet
        With Dl
            .DBName = strdbname
            Return .fnGetUserDetails
        End With
    End Function

    ''' <summary>
    ''' Creates a fresh data layer on every call, discarding the previous one. Only DBName and Name
    ''' are set on the new instance, so fields assigned to the old layer by earlier calls are not
    ''' carried over.
    ''' </summary>
    Public Function fnFillModuleList() As DataTable
        Dl = New clsDataLayer
        With Dl
            .DBName = strdbname
            .Name = strname
            Return .fnFillModuleList
        End With
    End Function
    ''' <summary>
    ''' Set UserMasterId before calling. Name is not sent, so any Name left on Dl by an earlier call
    ''' is still there.
    ''' </summary>
    Public Function fnGetUserAccess() As DataTable
        With Dl
            .DBName = strdbname
            .UserMasterId = strUserMasterId

            Return .fnGetUserAccess()
        End With
    End Function
    ''' <summary>
    ''' Sends only the name, with no id. The table is returned as is, and the caller decides from
    ''' its rows whether the name is taken.
    ''' </summary>
    Public Function fnCheckDuplicateUser() As DataTable
        With Dl
            .DBName = strdbname
            .Name = strname
            Return .fnCheckDuplicateUser()
        End With
    End Function
    ''' <summary>
    ''' Copies every user field except UserMasterId onto Dl and returns the layer's Boolean. Because
    ''' Dl is shared, a UserMasterId left by an earlier edit, lookup or delete call is still set on
    ''' it during the save. Fields never assigned go across as Nothing, False, zero or the default
    ''' Date.
    ''' </summary>
    Public Function fnSaveUserMaster() As Boolean
        With Dl
            .DBName = strdbname
            .Name = strname
            .Designation = strDesignation
            .Password = strPassword
            .Role = strRole
            .Suspen = blnExpiry
            .Expiry = dateExpiry
            .UserId = strUId
            .Email = stremailid
            ._ArrCom = arrCom
            .Smtp = strSmtp
            .SSL = blnIsSSL
            .EmailPass = stremailpass
            .UserAccess = dtUserAccess
            .ReminderUser = strReminderUser
            .SignText1 = strSignText1
            .SignText2 = strSignText2
            .SignText3 = strSignText3
            .SignText4 = strSignText4
            .SignText5 = strSignText5
            .SignTextImg = strSignTextImg

            .SignText6 = strSignText6
            .SignText7 = strSignText7
            .SignText8 = strSignText8
            .SignText9 = strSignText9
            .SignText10 = strSignText10
            .UserMobNo = strUserMobNo
            .ProjectDesignation = strProjectDesignation
            .RatePerHour = dblRatePerHour

            Return .fnSaveUserMaster()
        End With
    End Function
    ''' <summary>
    ''' Same as fnCheckDuplicateUser, except it also sends UserMasterId, so the layer receives the
    ''' id of the record being edited along with the name.
    ''' </summary>
    Public Function fnCheckDuplicateUserInEdit() As DataTable
        With Dl
            .DBName = strdbname
            .Name = strname
            .UserMasterId = strUserMasterId
            Return .fnCheckDuplicateUserInEdit()
        End With
    End Function
    ''' <summary>
    ''' Sends the same field list as fnSaveUserMaster plus UserMasterId. A field added to only one
    ''' of the two methods would be stored on save but not on edit, or the reverse.
    ''' </summary>
    Public Function fnEditUserMaster() As Boolean
        With Dl
            .DBName = strdbname
            .UserMasterId = strUserMasterId
            .Name = strname
            .Designation = strDesignation
            .Password = strPassword
            .Role = strRole
            ._ArrCom = arrCom
            .Suspen = blnExpiry
            .Expiry = dateExpiry
            .UserId = strUId
            .Email = stremailid
            .Smtp = strSmtp
            .SSL = blnIsSSL
            .EmailPass = stremailpass
            .UserAccess = dtUserAccess
            .ReminderUser = strReminderUser
            .SignText1 = strSignText1
            .SignText2 = strSignText2
            .SignText3 = strSignText3
            .SignText4 = strSignText4
            .SignText5 = strSignText5
            .SignTextImg = strSignTextImg

            .SignText6 = strSignText6
            .SignText7 = strSignText7
            .SignText8 = strSignText8
            .SignText9 = strSignText9
            .SignText10 = strSignText10
            .UserMobNo = strUserMobNo
            .ProjectDesignation = strProjectDesignation
            .RatePerHour = dblRatePerHour

            Return .fnEditUserMaster()
        End With
    End Function
    ''' <summary>
    ''' Sends DBName, Name and UserMasterId. The result is a DataSet, so the layer can return
    ''' several tables at once. Exceptions propagate.
    ''' </summary>
    Public Function fnCheckUserUsed() As DataSet
        With Dl
            .DBName = strdbname
            .Name = strname
            .UserMasterId = strUserMasterId
            Return .fnCheckUserUsed()
        End With
    End Function

    ''' <summary>
    ''' Takes the same three inputs as fnCheckUserUsed but returns a single table.
    ''' </summary>
    Public Function fnCheckUserIsPresent() As DataTable
        With Dl
            .DBName = strdbname
            .Name = strname
            .UserMasterId = strUserMasterId
            Return .fnCheckUserIsPresent()
        End With
    End Function

    ''' <summary>
    ''' Only UserMasterId identifies the user to delete; Name is not sent. Returns the layer's
    ''' Boolean, and exceptions propagate.
    ''' </summary>
    Public Function fnDeleteUser() As Boolean
        With Dl
            .DBName = strdbname
            .UserMasterId = strUserMasterId
            Return .fnDeleteUser()
        End With
    End Function

    ''' <summary>
    ''' Me. is needed because the parameter has the same name as the field. Without it, the
    ''' assignment would write to the parameter and the DBName property would stay Nothing.
    ''' </summary>
    Public Sub New(strdbname As String)
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SqlServer)
        Me.strdbname = strdbname
    End Sub
End Class
