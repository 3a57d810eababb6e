' Forwards the master-form values to a single data-layer object and returns whatever that layer
' returns. A caller constructs the class with a database name, sets FormType and the fields it
' needs, then calls a method. Each method copies only the fields its branch uses onto Dl and calls
' the Dl routine for the current code: "PO", "SE", "NA" or "GM". Which fields are sent, and which
' field identifies a row, differs by code. A code outside the four makes a method return Nothing,
' or False for the Boolean ones.
Imports SolleTix
''' <summary>
''' Class for Policy Master, Sector Master and Narration Master 
''' </summary>
Public Class clsBLPolicy_Sector_NarrMaster

#Region "Variable Decleration"
    ''' <summary>
    ''' Created once in the constructor and reused by every method. Because each method sets only
    ''' the properties its branch needs, any other property on Dl keeps whatever value an earlier
    ''' call left there.
    ''' </summary>
    Dim Dl As Galnelin.DataLayer.clsDataLayer

    ''' <summary>
    ''' The branch selector for every dispatching method. If it is unset or matches none of "PO",
    ''' "SE", "NA" or "GM", no data-layer routine is called.
    ''' </summary>
    Private strFormType As String
    ''' <summary>
    ''' Gets or sets Formtype
    ''' </summary>
    ''' <Returns>FormType</Returns>
    ''' <history>
    ''' 05/06/2012
    '''</history>
    Public Property FormType() As String
        Get
            Return strFormType
        End Get
        Set(Value As String)
            strFormType = Value
        End Set
    End Property

    ''' <summary>
    ''' No method reads this field. The data layer gets its database only from the constructor
    ''' argument, so setting DBName after construction does not change which database Dl uses.
    ''' </summary>
    Private strdbname As String
    ''' <summary>
    ''' Gets or sets DBName
    ''' </summary>
    ''' <Returns>DBName</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(Value As String)
            strdbname = Value
        End Set
    End Property
    ''' <summary>
    ''' Sent to the data layer only by fnSave and fnEditDetails, and on every branch of both.
    ''' </summary>
    Private struserId As String
    ''' <summary>
    ''' Gets or sets UserID
    ''' </summary>
    ''' <Returns>UserID</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property UserId() As String
        Get
            Return struserId
        End Get
        Set(Value As String)
            struserId = Value
        End Set
    End Property
    ''' <summary>
    ''' Copied to Dl only by fnSave and fnEditDetails, before the FormType branch, so it is sent
    ''' whatever the code is.
    ''' </summary>
    Private strremark As String
    ''' <summary>
    ''' Gets or sets Remark
    ''' </summary>
    ''' <Returns>Remark</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property Remark() As String
        Get
            Return strremark
        End Get
        Set(Value As String)
            strremark = Value
        End Set
    End Property
    ''' <summary>
    ''' Identifies the row for the PO, SE and NA branches of the edit-duplicate check, lock check,
    ''' delete and edit. The GM branches of the edit-duplicate check, lock check and delete do not
    ''' send it.
    ''' </summary>
    Private intId As Integer
    ''' <summary>
    ''' Gets or sets Id
    ''' </summary>
    ''' <Returns>Id</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property Id() As Integer
        Get
            Return intId
        End Get
        Set(Value As Integer)
            intId = Value
        End Set
    End Property
    Private strname As String
    ''' <summary>
    ''' Gets or sets Name
    ''' </summary>
    ''' <Returns>Name</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property Name() As String
        Get
            Return strname
        End Get
        Set(Value As String)
            strname = Value
        End Set
    End Property
    Private strShortName As String
    ''' <summary>
    ''' Gets or sets Sort Name
    ''' </summary>
    ''' <Returns>ShortName</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property ShortNAme() As String
        Get
            Return strShortName
        End Get
        Set(Value As String)
            strShortName = Value
        End Set
    End Property
    ''' <summary>
    ''' Sent only by the PO branches of fnSave and fnEditDetails and the GM branch of fnEditDetails.
    ''' </summary>
    Private strDuration As String
    ''' <summary>
    ''' Gets or sets duration
    ''' </summary>
    ''' <Returns>Duration</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property Duration() As String
        Get
            Return strDuration
        End Get
        Set(Value As String)
            strDuration = Value
        End Set
    End Property
    ''' <summary>
    ''' Sent on every save and edit call, before the branch is chosen.
    ''' </summary>
    Private blnlock As Boolean
    ''' <summary>
    '''  Gets or sets LoCk
    ''' </summary>
    ''' <Returns>LoCk</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property Lock() As Boolean
        Get

            Return blnlock
        End Get
        Set(Value As Boolean)
            blnlock = Value
        End Set
    End Property

    ''' <summary>
    ''' Read only by GM branches. There it stands where Id stands for the other codes: in the
    ''' edit-duplicate check, the lock check, delete and edit.
    ''' </summary>
    Private strOrg_Name As String
    ''' <summary>
    ''' Gets or sets org_Name
    ''' </summary>
    ''' <Returns>org_Name</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property Org_Name() As String
        Get
            Return strOrg_Name
        End Get
        Set(Value As String)
            strOrg_Name = Value
        End Set
    End Property
#End Region

    ''' <summary>
    '''  Calls Functions and Creates Parameterised Constructor
    ''' </summary>
    ''' <Returns>Dl</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Sub New(ByVal strdbname As String)
        MyBase.New()
        ' The constructor parameter shadows the strdbname field, so the field stays Nothing. BLPP
        ' is the database type passed to the data layer together with the given name.
        Dl = New Galnelin.DataLayer.clsDataLayer(strdbname, Galnelin.DataLayer.clsDataLayer.DataBaseType.BLPP)
    End Sub

    ''' <summary>
    ''' Calls Functions and Fills DataGrid
    ''' </summary>
    ''' <Returns>Dl.fnFillDgv()/Dl.Dl.fnFillDgvForSector()</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fnfillDgv() As DataTable
        ' Copies no fields to Dl, so the table returned depends only on FormType and the database
        ' chosen at construction.
        With Dl
            If strFormType = "PO" Then
                Return .fnFillDgvForPolicy()
            ElseIf strFormType = "SE" Then
                Return .fnFillDgvForSector()
            ElseIf strFormType = "NA" Then
                Return .fnFillDgvForNarr()
            ElseIf strFormType = "GM" Then
                Return .fnFillDgvForGroupMaster()
            End If
        End With

    End Function
    ''' <summary>
    ''' Calls Functions and Checks Duplicate Name
    ''' </summary>
    ''' <Returns>Dl.fnCheckduplicateForPolicy()/Dl.fnCheckduplicateForSector()</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fnCheckDuplicateName() As DataTable
        ' Sends Name for every code. The NA and GM branches also send ShortName, so those checks
        ' have both values available.
        With Dl
            If strFormType = "PO" Then
                .Name = strname
                Return .fnCheckduplicateForPolicy()
            ElseIf strFormType = "SE" Then
                .Name = strname
                Return .fnCheckduplicateForSector()
            ElseIf strFormType = "NA" Then
                .Name = strname
                .ShortName = strShortName
                Return .fnCheckduplicateForNarr()
            ElseIf strFormType = "GM" Then
                .Name = strname
                .ShortName = strShortName
                Return .fnCheckduplicateForGroupMaster()
            End If
        End With
    End Function
    ''' <summary>
    ''' Calls Functions  Save
    ''' </summary>
    ''' <Returns>True</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fnSave() As Boolean
        ' The four common fields go to Dl before the branch. If FormType matches no code, they are
        ' still set, no save runs, and the function returns False, the default Boolean. The SE
        ' branch sends neither ShortName nor Duration.
        With Dl
            .Name = strname
            .Lock = blnlock
            .Remark = strremark
            .UserId = struserId
            If strFormType = "PO" Then
                .Duration = strDuration
                Return .fnSavePolicy()
            ElseIf strFormType = "SE" Then
                Return .fnSaveSector()
            ElseIf strFormType = "NA" Then
                .ShortName = strShortName
                Return .fnSaveNarr()
            ElseIf strFormType = "GM" Then
                .ShortName = strShortName
                Return .fnSaveItemGroupMaster()
            End If
        End With
    End Function
    ''' <summary>
    ''' Calls Functions Checks dup Name in Edit
    ''' </summary>
    ''' <Returns>  Dl.fnCheckduplicatePolicyInEdit/Dl.fnCheckduplicateSectorInEdit</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fnCheckduplicateNameInEdit() As DataTable
        ' PO, SE and NA send Id so the data layer knows which existing row is being edited. GM
        ' sends Org_Name together with Name and ShortName.
        With Dl
            If strFormType = "PO" Then
                .Name = strname
                .Id = intId
                Return .fnCheckduplicatePolicyInEdit()
            ElseIf strFormType = "SE" Then
                .Id = intId
                .Name = strname
                Return .fnCheckduplicateSectorInEdit()
            ElseIf strFormType = "NA" Then
                .Id = intId
                .Name = strname
                .ShortName = strShortName
                Return .fnCheckduplicateNarrInEdit()
            ElseIf strFormType = "GM" Then
                .Org_Name = strOrg_Name
                .Name = strname
                .ShortName = strShortName
                Return .fnCheckduplicateGroupInEdit()
            End If
        End With
    End Function
    ''' <summary>
    ''' Calls Functions and Edit Details
    ''' </summary>
    ''' <Returns>Dl.fnEditPolicy()/Dl.fnEditSector()</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fnEditDetails() As Boolean
        ' Same pattern as fnSave, with Id also set up front. The GM branch sends the most fields:
        ' ShortName, Org_Name and Duration.
        With Dl
            .Id = intId
            .Name = strname
            .Lock = blnlock
            .Remark = strremark
            .UserId = struserId
            If strFormType = "PO" Then
                .Duration = strDuration
                Return .fnEditPolicy()
            ElseIf strFormType = "SE" Then
                Return .fnEditSector()
            ElseIf strFormType = "NA" Then
                .ShortName = strShortName
                Return .fnEditNarr()
            ElseIf strFormType = "GM" Then
                .ShortName = strShortName
                .Org_Name = strOrg_Name
                .Duration = strDuration
                Return .fnEditGroupMaster()
            End If
        End With
    End Function

    ''' <summary>
    ''' Only the PO code is handled; with any other FormType the method returns Nothing without
    ''' calling the data layer.
    ''' </summary>
    Public Function fnCheckPolicyUsedInOpBal() As DataTable
        With Dl
            If strFormType = "PO" Then
                .Name = strname
                Return .fnCheckPolicyUsedInOpBal()
            End If
        End With
    End Function
    ''' <summary>
    ''' Calls Functions and Funtions CheckDetails Used
    ''' </summary>
    ''' <Returns> Dl.fncheckPolicyUsed()/Dl.fncheckSectorUsed()</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fncheckDetailsUsed() As DataSet
        ' Handles only PO and SE, sending Name. For NA, GM or any other code it returns Nothing,
        ' so callers need to handle a missing DataSet.
        With Dl
            If strFormType = "PO" Then
                .Name = strname
                Return .fncheckPolicyUsed()
            ElseIf strFormType = "SE" Then
                .Name = strname
                Return .fncheckSectorUsed()
            End If
        End With
    End Function
    ''' <summary>
    ''' Calls Functions and Fill check lockstatues
    ''' </summary>
    ''' <Returns>Dl.fncheckLockstatusForPolicy()/Dl.fncheckLockstatusForSector()</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fncheckLockstatus() As DataTable
        ' PO, SE and NA look up lock status by Id. GM sends Org_Name instead and leaves Id as it
        ' was on Dl.
        With Dl
            If strFormType = "PO" Then
                .Id = intId
                Return .fncheckLockstatusForPolicy()
            ElseIf strFormType = "SE" Then
                .Id = intId
                Return .fncheckLockstatusForSector()
            ElseIf strFormType = "NA" Then
                .Id = intId
                Return .fncheckLockstatusForNarr()
            ElseIf strFormType = "GM" Then
                .Org_Name = strOrg_Name
                Return .fncheckLockstatusForGroupMaster()
            End If
        End With
    End Function
    ''' <summary>
    ''' Calls Functions and Delete
    ''' </summary>
    ''' <Returns>Dl.fnDeletePolicy()/Dl.fnDeleteSector()</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fnDelete() As Boolean
        ' Returns False without deleting when FormType matches no code. The GM branch identifies
        ' the record by Name and Org_Name rather than Id.
        With Dl
            If strFormType = "PO" Then
                .Id = intId
                Return .fnDeletePolicy()
            ElseIf strFormType = "SE" Then
                .Id = intId
                Return .fnDeleteSector()
            ElseIf strFormType = "NA" Then
                .Id = intId
                Return .fnDeleteNarr()
            ElseIf strFormType = "GM" Then
                .Name = strname
                .Org_Name = strOrg_Name
                Return .fnDeleteGpMaster()
            End If
        End With
    End Function

    ''' <summary>
    ''' Calls Functions and checks Name in Transaction
    ''' </summary>
    ''' <Returns> Dl.fncheckPolicyIsPresent()/Dl.fncheckSectorIsPresent()</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fnCheckNameIsPresent() As DataTable
        ' All four codes send Name, and NA and GM also send ShortName, the same fields as
        ' fnCheckDuplicateName, but they call the IsPresent routines. An unknown code returns
        ' Nothing.
        With Dl
            If strFormType = "PO" Then
                .Name = strname
                Return .fncheckPolicyIsPresent()
            ElseIf strFormType = "SE" Then
                .Name = strname
                Return .fncheckSectorIsPresent()
            ElseIf strFormType = "NA" Then
                .Name = strname
                .ShortName = strShortName
                Return .fncheckNarrationIsPresent()
            ElseIf strFormType = "GM" Then
                .Name = strname
                .ShortName = strShortName
                Return .fncheckGroupIsPresent()
            End If
        End With
    End Function

End Class
