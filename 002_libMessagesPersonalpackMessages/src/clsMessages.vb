''' <summary>
''' Builds the user-facing text for prompts, confirmations, validation errors and status notices,
''' and returns each one as a string for the caller to display. Nearly every function and
''' parameterised property writes its result into the one shared field strMSG before returning it,
''' so an instance only holds the last message it built. Some messages read values that must be set
''' first through properties: Variable for the delete prompt, CompulsaryColumn for the single-field
''' prompt, PageSettingName and PageSize for the report-size notice, Action for the lock and
''' mobile-number texts, and Exception for the user-defined error. fnIsValidForm inspects caller
''' data: the caller fills the parallel Labels, Values and Types arrays, then gets back a list of
''' failing fields or an empty string.
''' </summary>
Public Class clsMessages
#Region "Variable Declaration"
    ''' <summary>
    ''' Parallel to strValue and intType: index a in all three describes one form field, and
    ''' fnIsValidForm walks them up to this array's upper bound.
    ''' </summary>
    Private strLabel() As String
    ''' <summary>
    ''' Raw text of each field; fnIsValidForm either trims it or reads it with Val, depending on the
    ''' matching intType entry.
    ''' </summary>
    Private strValue() As String
    ''' <summary>
    ''' Check kind per field. 0 means the value must be non-blank text, and 1 means it must read as
    ''' a non-zero number. fnIsValidForm applies no check for any other code.
    ''' </summary>
    Private intType() As Integer
    Private dtStartDate As DateTime
    Private dtEndDate As DateTime
    ''' <summary>
    ''' Shared output buffer. Almost every function overwrites it and then returns it, so its value
    ''' is whatever message was built most recently on this instance.
    ''' </summary>
    Private strMSG As String = ""
    ''' <summary>
    ''' Header that fnIsValidForm puts in front of its list, and only when at least one field fails.
    ''' </summary>
    Private strCommonMSG As String = ""
    ''' <summary>
    ''' Starts as an empty DataTable, so PeriodTable returns a non-null table until a caller assigns
    ''' Nothing to it.
    ''' </summary>
    Private dtPeriod As New DataTable
    ''' <summary>
    ''' Holds the labelled text built by the Messages setter, not the raw value passed in.
    ''' </summary>
    Private strExMSG As String
    Private strUserId As String
    ''' <summary>
    ''' Holds the labelled text from the Exception setter. fnUserDefinedErrorMSG returns it as it
    ''' is, and it stays Nothing until that setter runs.
    ''' </summary>
    Private strException As String
    Private strMenuId As String
    Private strFile As String
    ''' <summary>
    ''' Exposed read-only through ValidateCaption, so every caller gets the same caption text for
    ''' validation dialogs.
    ''' </summary>
    Private strValidateCaption As String = "Validation"
    ''' <summary>
    ''' Zero until DateDiffMonths is assigned.
    ''' </summary>
    Private inDateDiffMonths As Integer = 0
    ''' <summary>
    ''' Public field that the Variable property also wraps. fnAssureDelete inserts it into the
    ''' delete prompt, so writing through either route changes that prompt.
    ''' </summary>
    Public strVariable As String = ""
    ''' <summary>
    ''' Read by fnSingleCompulsion as the field name in its prompt; assign it through
    ''' CompulsaryColumn.
    ''' </summary>
    Private strColumn As String
    ''' <summary>
    ''' Read by fnAdjReportSize together with strPageSize; both are Nothing until assigned.
    ''' </summary>
    Private strPageSettingName As String
    Private strPageSize As String
    ''' <summary>
    ''' Starts with a space so it can follow a sentence directly. ContinuationMsg exposes it and
    ''' fnConfirmUpdateRate appends it.
    ''' </summary>
    Private strContinue As String = " Do you still wish to contiue? (Y/N)"
    Private strRestist As String = "Hence Record cannot be saved"
    Private strCompulsoryItem As String = "Atleast One Item should be selected"
    Private strCompulsoryRepType As String = "Atleast One Report Type Should be checked"
    Private strCompulsoryMainAccount As String = "Compulsory Main Account Selection"
    Private strCompulsoryBank As String = "Compulsory Bank Selection"
    Private strCompulsoryBook As String = "Compulsory *Book Selection"
    Private strCompulsoryBookAc As String = "Compulsory *Book A/c Selection"
    Private strDoubleClick As String = "DOUBLE CLICK"
    Private strcloseAllForm As String = " Please close all the Forms And Reports before Exiting"
    ''' <summary>
    ''' Read by fnEntryLockAdmin and fnInvalidNos. fnFailure has a parameter with the same name that
    ''' hides this field inside that function.
    ''' </summary>
    Private strAction As String
#End Region

#Region "Properties"
    ''' <summary>
    ''' The text set here becomes the field name in fnSingleCompulsion's prompt, so assign it before
    ''' calling that function.
    ''' </summary>
    Public Property CompulsaryColumn() As String
        Get
            Return strColumn
        End Get
        Set(ByVal Value As String)
            strColumn = Value
        End Set
    End Property
    ''' <summary>
    ''' Supplies the setting name that fnAdjReportSize prints.
    ''' </summary>
    Public Property PageSettingName() As String
        Get
            Return strPageSettingName
        End Get

        Set(ByVal Value As String)
            strPageSettingName = Value
        End Set
    End Property
    ''' <summary>
    ''' Supplies the size text that fnAdjReportSize prints next to the setting name.
    ''' </summary>
    Public Property PageSize() As String
        Get
            Return strPageSize
        End Get
        Set(ByVal Value As String)
            strPageSize = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes the same storage as the public strVariable field, so the two can be used
    ''' interchangeably.
    ''' </summary>
    Public Property Variable() As String
        Get
            Return strVariable
        End Get
        Set(ByVal Value As String)
            strVariable = Value
        End Set
    End Property
    Public Property DateDiffMonths() As Integer
        Get
            Return inDateDiffMonths
        End Get
        Set(ByVal Value As Integer)
            inDateDiffMonths = Value
        End Set
    End Property
    ''' <summary>
    ''' This and the read-only properties that follow return fixed text fragments that callers
    ''' combine with their own text; reading them leaves strMSG untouched.
    ''' </summary>
    Public ReadOnly Property ValidateCaption() As String
        Get
            Return strValidateCaption
        End Get
    End Property
    ''' <summary>
    ''' The returned text begins with a space so it can be appended straight after another sentence.
    ''' </summary>
    Public ReadOnly Property ContinuationMsg() As String
        Get
            Return strContinue
        End Get
    End Property
    Public ReadOnly Property RestrictMsg() As String
        Get
            Return strRestist
        End Get
    End Property
    Public ReadOnly Property CompulsoryItem() As String
        Get
            Return strCompulsoryItem
        End Get
    End Property
    Public ReadOnly Property CompulsoryReporyType() As String
        Get
            Return strCompulsoryRepType
        End Get
    End Property
    Public ReadOnly Property CompulsoryMainAccount() As String
        Get
            Return strCompulsoryMainAccount
        End Get
    End Property
    Public ReadOnly Property CompulsoryBank() As String
        Get
            Return strCompulsoryBank
        End Get
    End Property
    Public ReadOnly Property CompulsoryBook() As String
        Get
            Return strCompulsoryBook
        End Get
    End Property

    ''' <summary>
    ''' Default property: on an instance m, m("Name") returns "Compulsory Field(s) : Name" followed
    ''' by CRLF. It builds the text locally and leaves strMSG unchanged.
    ''' </summary>
    Default Public ReadOnly Property CompulsoryBookAc(ByVal strString As String) As String
        Get


            Return "Compulsory Field(s) : " & strString & vbCrLf

        End Get
    End Property
    Public ReadOnly Property Doubleclick() As String
        Get
            Return strDoubleClick
        End Get
    End Property
    Public ReadOnly Property CloseAllForm() As String
        Get
            Return strcloseAllForm
        End Get
    End Property
    ''' <summary>
    ''' The setter stores a labelled line. Setting "Timeout" makes the getter return
    ''' "Exception.Message is Timeout" plus CRLF, so writing a value back after reading it adds the
    ''' label a second time.
    ''' </summary>
    Public Property Messages() As String
        Get
            Return strExMSG
        End Get
        Set(ByVal Value As String)
            strExMSG = "Exception.Message is " & Value & vbCrLf
        End Set
    End Property
    ''' <summary>
    ''' Labels its value the same way as Messages. fnUserDefinedErrorMSG returns this stored text,
    ''' so assign it before calling that function.
    ''' </summary>
    Public Property Exception() As String
        Get
            Return strException
        End Get
        Set(ByVal Value As String)
            strException = "Exception.ToString is " & Value & vbCrLf
        End Set
    End Property
    ''' <summary>
    ''' The getter returns "User Id is " followed by the value and CRLF, not the bare id.
    ''' </summary>
    Public Property UserId() As String
        Get
            Return strUserId
        End Get
        Set(ByVal Value As String)
            strUserId = "User Id is " & Value & vbCrLf
        End Set
    End Property

    ''' <summary>
    ''' Labelled on set in the same way as UserId.
    ''' </summary>
    Public Property MenuId() As String
        Get
            Return strMenuId
        End Get
        Set(ByVal Value As String)
            strMenuId = "Menu Id is " & Value & vbCrLf
        End Set
    End Property
    ''' <summary>
    ''' Arrays are reference types, so only the reference is kept. Later changes to the caller's
    ''' array are seen by fnIsValidForm.
    ''' </summary>
    Public Property Labels() As String()
        Get
            Return strLabel

        End Get
        Set(ByVal Value As String())
            strLabel = Value
        End Set
    End Property

    ''' <summary>
    ''' Must have at least as many items as Labels, because fnIsValidForm indexes it by the label
    ''' position.
    ''' </summary>
    Public Property Values() As String()
        Get
            Return strValue

        End Get
        Set(ByVal Value As String())
            strValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Must have at least as many items as Labels, because fnIsValidForm indexes it by the label
    ''' position.
    ''' </summary>
    Public Property Types() As Integer()
        Get
            Return intType

        End Get
        Set(ByVal Value As Integer())

            intType = Value
        End Set
    End Property
    ''' <summary>
    ''' Kept as given; DateTime defaults to its minimum value until assigned.
    ''' </summary>
    Public Property StartDate() As DateTime
        Get
            Return dtStartDate
        End Get
        Set(ByVal Value As DateTime)
            dtStartDate = Value
        End Set
    End Property

    Public Property EndDate() As DateTime
        Get
            Return dtEndDate
        End Get
        Set(ByVal Value As DateTime)
            dtEndDate = Value
        End Set
    End Property
    ''' <summary>
    ''' Replaces the table instance itself. Assigning Nothing makes the getter return Nothing
    ''' instead of the empty table created at construction.
    ''' </summary>
    Public Property PeriodTable() As DataTable
        Get
            Return dtPeriod
        End Get
        Set(ByVal Value As DataTable)
            dtPeriod = Value
        End Set
    End Property
    ''' <summary>
    ''' Supplies the text that fnEntryLockAdmin places before "? (Y/N)" and that fnInvalidNos
    ''' appends after its text.
    ''' </summary>
    Public Property Action() As String
        Get
            Return strAction
        End Get
        Set(ByVal Value As String)
            strAction = Value
        End Set
    End Property
    Private strTranNo As String
    Public Property TransactionNo() As String
        Get
            Return strTranNo
        End Get
        Set(ByVal Value As String)
            strTranNo = Value
        End Set
    End Property
    Private strGRNNO As String
    Public Property GRNNO() As String
        Get
            Return strGRNNO
        End Get
        Set(ByVal Value As String)
            strGRNNO = Value
        End Set
    End Property
    Private strChallanNo As String
    Public Property ChallanNo() As String
        Get
            Return strChallanNo
        End Get
        Set(ByVal Value As String)
            strChallanNo = Value
        End Set
    End Property


#End Region

#Region "Funtions"

    ''' <summary>
    ''' Puts the caller's text on its own line between two line breaks. For example, "Bank" gives
    ''' "Compulsory Selection ", CRLF, "Bank", CRLF.
    ''' </summary>
    Function fnCompulsory(ByVal str As String) As String
        strMSG = "Compulsory Selection " & vbCrLf & str & vbCrLf
        Return strMSG
    End Function


    Function fnDuplicateChallan() As String
        strMSG = "Duplicate Challan No. Found"
        Return strMSG
    End Function

    ''' <summary>
    ''' Returns fixed text and does not compare StartDate with EndDate itself.
    ''' </summary>
    Function fnInvalidEndDate() As String
        Dim a As Integer = 0
        strMSG = "Invalid End Date. End Date should  be greater than Start Date."
        Return strMSG
    End Function

    ''' <summary>
    ''' Fixed text starting with a space; it performs no date comparison.
    ''' </summary>
    Function fnInvalidToDate() As String
        Dim a As Integer = 0
        strMSG = " Bill Period End Date should not be greater than Entry Date "
        Return strMSG
    End Function
    ''' <summary>
    ''' The Doubles are converted to text with the current culture. For example, 1500.5 and 1000
    ''' give "... Rs. 1500.5 Exceeds credit limit Rs. 1000" under a culture whose decimal sign is a
    ''' point.
    ''' </summary>
    Function fnShowWarning(ByVal dblled As Double, ByVal dblcr As Double) As String
        strMSG = "Current Ledger balance Rs. " & dblled & " Exceeds credit limit Rs. " & dblcr
        Return strMSG
    End Function

    Function fnConfirmPrinterType() As String
        strMSG = "Is Currnet printer Dot Matrix?" & vbCrLf
        Return strMSG
    End Function
    ''' <summary>
    ''' The account type is appended at the very end, with no punctuation or line break after it.
    ''' </summary>
    Function fnCESS(ByVal str As String) As String
        strMSG = "Multiple Accounts should not allow for Account Type " & str
        Return strMSG
    End Function

    Function fnOverwriteData() As String
        strMSG = "Overwrite the Existing Data?"
        Return strMSG
    End Function
    ''' <summary>
    ''' Unlike fnCompulsory, keeps the caller's text on the same line as the label and ends with a
    ''' single CRLF.
    ''' </summary>
    Function fnValidTpnlCC(ByVal str As String) As String
        strMSG = "Compulsory Selection " & str & vbCrLf
        Return strMSG
    End Function

    Function fnRecordSave() As String
        strMSG = "Changes are saved successfully." & vbCrLf
        Return strMSG
    End Function
    Function fnPartyRequired() As String
        strMSG = "Please Select Party first"

        Return strMSG
    End Function
    Function fnAddFailure() As String
        strMSG = "Insert failed." & vbCrLf
        Return strMSG
    End Function

    Function fnAddSuccessful() As String
        strMSG = "Insert successful." & vbCrLf
        Return strMSG
    End Function

    Function fnValidPassword() As String
        strMSG = "Please enter a valid password." & vbCrLf
        Return strMSG
    End Function
    ''' <summary>
    ''' Builds the text in a local variable, so unlike the other functions it leaves strMSG holding
    ''' the previous message.
    ''' </summary>
    Function fnTrialExceed() As String
        Dim str As String
        str = "Wrong Password.... Too Many Trials......" & vbCrLf
        Return str
    End Function

    Function fnNotToSaveTDS() As String
        strMSG = "TDS Details will not be saved, as TDS amount is Zero." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' Three lines are appended in order, each ending in CRLF, so the confirmation question is the
    ''' last line shown.
    ''' </summary>
    Function fnAgingEdit() As String
        strMSG = "Aging Adjustment is done for this A/c" & vbCrLf
        strMSG = strMSG & "you should not edit DrCR,A/c Name and Amount can be changed upto adjusted Amount. " & vbCrLf
        strMSG = strMSG & "Breaking this rules couse Loss of Adjusted Data.Still Do You wish to Continue ?" & vbCrLf
        Return strMSG
    End Function
    ''' <summary>
    ''' The caller's word sits between "Please feed" and "details". For example, "tax" gives "Please
    ''' feed tax details ".
    ''' </summary>
    Function fnItemDetailsCompulsion(ByVal str As String) As String
        strMSG = "Please feed " & str & " details "
        Return strMSG
    End Function


    ''' <summary>
    ''' Reads strVariable, so set Variable or the public field first. An empty or unset value still
    ''' yields a prompt, with nothing between "record" and "?".
    ''' </summary>
    Function fnAssureDelete() As String
        strMSG = "Do you want to Delete the record " & strVariable & "?" & vbCrLf
        Return strMSG
    End Function

    Function fnDuplicateItem() As String
        strMSG = "Duplicate Item cannot be entered." & vbCrLf
        Return strMSG
    End Function
    '*******************saving entry number and bill number after entry insertion***********
    Function fnRecordSaveWithEntryandBillNo(ByVal strTransNo As String, ByVal strBillNo As String, Optional ByVal strCashTransNo As String = "") As String


        ' The entry number is always included, while the bill and cash-receipt parts are added
        ' only when they are non-empty. A Nothing string compares equal to "" in VB, so Nothing is
        ' skipped too.
        strMSG = "Changes are saved successfully under Entry No. " & strTransNo
        ' Example: ("15", "", "7") gives the entry line, then CRLF, then " and Cash Receipt Entry
        ' No. 7" with a closing CRLF; the bill part is left out.
        If strBillNo <> "" Then
            strMSG = strMSG & vbCrLf & " and Bill No. " & strBillNo & ""
        End If
        If strCashTransNo <> "" Then
            strMSG = strMSG & vbCrLf & " and Cash Receipt Entry No. " & strCashTransNo & vbCrLf
        End If
        Return strMSG
    End Function
    ''' <summary>
    ''' Same steps as fnRecordSaveWithEntryandBillNo; only the label of the third part differs.
    ''' </summary>
    Function fnRecordSaveWithEntryandBillNoforCashPaid(ByVal strTransNo As String, ByVal strBillNo As String, Optional ByVal strCashTransNo As String = "") As String


        strMSG = "Changes are saved successfully under Entry No. " & strTransNo
        If strBillNo <> "" Then
            strMSG = strMSG & vbCrLf & " and Bill No. " & strBillNo & ""
        End If
        If strCashTransNo <> "" Then
            strMSG = strMSG & vbCrLf & " and Cash Paid Entry No. " & strCashTransNo & vbCrLf
        End If
        Return strMSG
    End Function

    ''' <summary>
    ''' Ends with "i.e. " and a space, so any text appended to the result follows directly.
    ''' </summary>
    Function fnWarnOnNegativeBalance() As String
        Dim a As Integer = 0
        strMSG = "This a/c is having exceptional Balance i.e. "
        Return strMSG
    End Function

    ''' <summary>
    ''' Returns the text stored by the Exception setter, already labelled and ending in CRLF. Before
    ''' that setter runs, the result is Nothing.
    ''' </summary>
    Function fnUserDefinedErrorMSG() As String

        strMSG = strException
        Return strMSG
    End Function


    Function fnThrowException() As String
        strMSG = "Please Enter DataBase Name."

        Return strMSG
    End Function


    ''' <summary>
    ''' The parameter shadows the strFile field, so the field is neither read nor changed. The path
    ''' is put on its own line before the zip question.
    ''' </summary>
    Function fnBackupDatabaseMsg(ByVal strFile As String) As String
        strMSG = "Backup completed successfully." & vbCrLf & "File Path: " & strFile & vbCrLf & " Do you want to Save As Zip file?"
        Return strMSG
    End Function


    Function fnRestoreCompleted() As String
        strMSG = "Restore has been completed."

        Return strMSG
    End Function

    ''' <summary>
    ''' The parameter hides the strAction field. With the default empty value the result is "Failure
    ''' " followed by CRLF.
    ''' </summary>
    Function fnFailure(Optional ByVal strAction As String = "") As String
        strMSG = "Failure " & strAction & vbCrLf
        Return strMSG
    End Function

    Function fnInitialLength() As String
        ' Fixed text; the length check itself is not made here.
        strMSG = "Initial Length should be of 3 characters."
        Return strMSG
    End Function

    Function fnCancel() As String
        strMSG = "Do you want to cancel form ?" & vbCrLf
        Return strMSG
    End Function

    Function fnDeleteRemUser() As String
        strMSG = "Reminder User cannot be deleted as it is used in UserMaster"
        Return strMSG
    End Function

    Function fnDeleteRemUser1() As String
        strMSG = "Reminder User cannot be deleted as Record exists in Reminder Master"
        Return strMSG
    End Function
    ''' <summary>
    ''' Same meaning as fnDeleteSuccessful, but without the trailing period and CRLF.
    ''' </summary>
    Function fnDelete() As String
        strMSG = "Deleted successfully"
        Return strMSG
    End Function

    Function fnUpDate() As String
        strMSG = "Updated successfully"
        Return strMSG
    End Function

    Function fnUpDateFailed() As String
        strMSG = "Update failed"
        Return strMSG
    End Function
    Function fnDeleteFailure() As String
        strMSG = "Delete Failed"
        Return strMSG
    End Function

    Function fnAssureClose() As String
        strMSG = "Do you want to close the form ?" & vbCrLf
        Return strMSG
    End Function

    Function fnGenerate() As String
        strMSG = "Please Click Generate button"
        Return strMSG
    End Function
    ''' <summary>
    ''' Fixed text; the limit of 50 is only stated in the message and is not checked here.
    ''' </summary>
    Function fnNoofcheque() As String
        strMSG = "No.of Cheques should be less than or equal to 50"
        Return strMSG
    End Function


    ''' <summary>
    ''' Walks the three parallel arrays up to strLabel's upper bound. strLabel must be set, or
    ''' GetUpperBound throws. strValue and intType need at least as many items, or indexing throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Function fnIsValidForm() As String
        Dim a As Integer = 0
        ' Reset first so that failures from an earlier call on the same instance do not carry over
        ' into this result.
        strMSG = ""
        strCommonMSG = "Following are compulsory field/s: " & vbCrLf
        Dim intLength As Integer = strLabel.GetUpperBound(0)
        For a = 0 To intLength
            ' Slots with a Nothing label are skipped entirely. The inner checks also require a
            ' non-empty label, so an unnamed slot never appears in the list.
            If strLabel(a) Is Nothing Then
            Else
                If intType(a) = 0 Then
                    ' VB's Trim returns an empty string for Nothing, so a missing value counts as
                    ' blank.
                    If Trim(strValue(a)) = "" And strLabel(a) <> "" Then
                        strMSG = strMSG & strLabel(a) & vbCrLf
                    End If
                ElseIf intType(a) = 1 Then
                    ' Val reads only leading numeric characters. "abc", "" and "0.00" all fail,
                    ' while "12abc" passes because it reads as 12.
                    If (Val(strValue(a)) = 0D Or Val(strValue(a)) = 0D) And strLabel(a) <> "" Then
                        strMSG = strMSG & strLabel(a) & vbCrLf
                    End If
                End If
            End If
        Next
        ' The header is added only when something failed, so callers can test the result against
        ' an empty string. Example: labels {"Name","Amount"}, values {" ","0"} and types {0,1}
        ' give the header, then "Name" and "Amount", each on its own line.
        If Trim(strMSG) <> "" Then
            strMSG = strCommonMSG + strMSG
        End If
        Return strMSG
    End Function

    Function fnSaveChanges() As String
        strMSG = "Do you want to save the changes made?" & vbCrLf
        Return strMSG
    End Function

    Function fnConfirmDelete() As String
        strMSG = "Confirm Delete(Y/N)?" & vbCrLf
        Return strMSG
    End Function

    Function fnInvalidDate() As String
        Dim a As Integer = 0
        strMSG = "Invalid Date"
        Return strMSG
    End Function

    Function fnExcelOpen() As String
        strMSG = "Do you want to Open file" & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' The two sentences are joined with CRLF; the second one begins with a space.
    ''' </summary>
    Function fnDuplicateAccountInBreakup() As String
        strMSG = "Entry for this A/c is already done." & vbCrLf & _
                 " There cannot be duplicate account name entered in breakup detail"
        Return strMSG
    End Function

    ''' <summary>
    ''' Fixed text; it does not check whether the entry is locked.
    ''' </summary>
    Function fnEntryLockUser() As String
        Dim a As Integer = 0
        strMSG = "Sorry!! Nothing can be done to this entry as it is locked by Administrator"
        Return strMSG
    End Function

    Function fnDBLockUser() As String
        Dim a As Integer = 0
        strMSG = "Sorry!! Can not delete this DataBase as it is locked by Administrator"
        Return strMSG
    End Function
    Function fnDeleteSuccessful() As String
        strMSG = "Delete successful." & vbCrLf
        Return strMSG
    End Function

    Function fnSingleCompulsion() As String
        ' Reads strColumn, so set CompulsaryColumn first. If it was never set, VB concatenation
        ' treats Nothing as empty and leaves two spaces between "Select" and "first".
        strMSG = "Please Select " & strColumn & " first" & vbCrLf
        Return strMSG
    End Function
    Function fnchecklength() As String
        strMSG = "Cheque No. can be six digit"
        Return strMSG
    End Function

    Function fnUsed() As String
        strMSG = "Dependant records found, hence this record can not be deleted"
        Return strMSG
    End Function

    ''' <summary>
    ''' Parameterless overload with fixed text; the overload taking a mode builds a longer message.
    ''' </summary>
    Function fnLock() As String
        strMSG = "Locked records can not be deleted"
        Return strMSG
    End Function

    Function fnEntrySave() As String
        strMSG = "Entry saved successfully." & vbCrLf
        Return strMSG
    End Function

    Function fnDuplicateReminderUser() As String
        strMSG = "Duplicate Reminder User not allowed." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' The caller's number is placed after the label, followed by CRLF.
    ''' </summary>
    Function fnRecordSaveWithNo(ByVal strTrans As String) As String
        strMSG = "Changes are saved successfully under Entry No. " & strTrans & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' Same shape as fnRecordSaveWithNo, but labelled as a challan number.
    ''' </summary>
    Function fnRecordSaveWithChallanNo(ByVal strTrans As String) As String
        strMSG = "Changes are saved successfully under Challan No. " & strTrans & vbCrLf
        Return strMSG
    End Function

    Function fnRecordNotSave() As String
        strMSG = "Failed to save Changes." & vbCrLf
        Return strMSG
    End Function

    Function fnInvalidAmt() As String
        strMSG = "Negative Amount is not allowed"
        Return strMSG
    End Function
    ''' <summary>
    ''' Fixed text; the six-character rule is only stated here and is not checked.
    ''' </summary>
    Function fnChequeNo() As String
        strMSG = "Cheque No. can be of  6 Characters. Or blank " & vbCrLf
        Return strMSG
    End Function
    Function fnChqNo() As String
        strMSG = "Cheque No. should consist  6 Character." & vbCrLf
        Return strMSG
    End Function

    Function fnAmtCrossTallyFailed() As String
        strMSG = "Net Amount does not cross tally "
        Return strMSG
    End Function
    Function fnSameTypeRestriction() As String
        strMSG = "First Corresponding A/c Type cannot be same as of Main A/c Type" & vbCrLf
        Return strMSG
    End Function


    Function fnBreakupCompulsion() As String
        strMSG = "Please feed breakup details "
        Return strMSG
    End Function


    Function fnSameDrCrAccount() As String
        strMSG = "Debit & Credit Account Head cannot be same."
        Return strMSG
    End Function

    ''' <summary>
    ''' Inserts strAction before the "? (Y/N)" ending. If Action was never set, nothing appears
    ''' between "continue" and "?".
    ''' </summary>
    Function fnEntryLockAdmin() As String
        Dim a As Integer = 0
        strMSG = "This Entry is locked, Do you wish to continue " & strAction & "? (Y/N)"
        Return strMSG
    End Function
    Public Function fnRecordIsLocked() As String
        strMSG = "Locked records can not be edited"
        Return strMSG
    End Function

    Function fnValidateEmail() As String
        strMSG = "Please Enter Valid Email-Id"
        Return strMSG
    End Function

    Function fnValidWeb() As String
        strMSG = "Please Enter Valid Website"
        Return strMSG
    End Function
    Public Function fnNoBal() As String
        strMSG = "No Balance Found." & vbCrLf
        Return strMSG
    End Function

    Public Function fnNoChanges() As String
        strMSG = "No changes found." & vbCrLf
        Return strMSG
    End Function


    ''' <summary>
    ''' Fixed text; no dates are compared here.
    ''' </summary>
    Function fnInvalidClsDate() As String
        strMSG = "Clearing date can be greater than or equal to cheque date." & vbCrLf
        Return strMSG
    End Function
    Function fnRecordNotSelected() As String
        strMSG = "No record is selected for the action to proceed." & vbCrLf
        Return strMSG
    End Function

    Function fnDuplicateBillPrefix() As String
        strMSG = "Duplicate Billing Prefix cannot be entered." & vbCrLf
        Return strMSG
    End Function
    Function fnRestrictforEditBillPrefix() As String
        strMSG = "Billing Prefix can not be Edited " & vbCrLf
        Return strMSG
    End Function
    Function fnExcelSave() As String
        strMSG = "File exported sucessfully." & vbCrLf
        Return strMSG
    End Function

    Function fnFailExport() As String
        strMSG = "Export Failed." & vbCrLf
        Return strMSG
    End Function

    Function fnInvalideLedger() As String
        strMSG = "Atleast One Ledger should be selected" & vbCrLf
        Return strMSG
    End Function
    Function fnUnitLength() As String
        strMSG = "Unit Should be less than or equal to 5"
        Return strMSG
    End Function
    Function fnFacevalue() As String
        strMSG = "Face Value should be greater than 0"
        Return strMSG
    End Function
    Function fnMlot() As String
        strMSG = "Market Lot should be greater than 0"
        Return strMSG
    End Function
    ''' <summary>
    ''' Fixed text; it does not compare the From and To values.
    ''' </summary>
    Function fnIsValidMerge() As String
        Dim a As Integer = 0
        strMSG = "Both From and To can't be same."
        Return strMSG
    End Function
    ''' <summary>
    ''' The caller's list goes on a new line after the header; whatever line breaks it contains are
    ''' kept.
    ''' </summary>
    Function fnCannotDelete(ByVal str As String) As String
        strMSG = "Delete Failed." & vbCrLf & "Following Accounts can not be deleted as those are in use" & vbCrLf & str
        Return strMSG
    End Function
    ''' <summary>
    ''' Same layout as fnCannotDelete(String), but with a generic record heading.
    ''' </summary>
    Function fnCannotDeleteRecord(ByVal str As String) As String
        strMSG = "Delete Failed." & vbCrLf & "Following Record can not be deleted as those are in use" & vbCrLf & str
        Return strMSG
    End Function
    ''' <summary>
    ''' Same layout as fnCannotDelete(String), but with a heading for scripts and schemes.
    ''' </summary>
    Function fnCannotDeleteScript(ByVal str As String) As String
        strMSG = "Delete Failed." & vbCrLf & "Following Script/Scheme can not be deleted as those are in use" & vbCrLf & str
        Return strMSG
    End Function
    Function fnRecordNotForDeletion() As String
        strMSG = "This record cannot be deleted by any user." & vbCrLf

        Return strMSG
    End Function

    Function fnFinalAcHdWiseReport() As String
        strMSG = "Final A/c head wise report required? (Y/N)" & vbCrLf
        Return strMSG
    End Function

    Public Function fnReloginOnInventoryChange() As String
        strMSG = "The Option Maintain Inventory is being changed. To get the effect, Close & Re-login the software"
        Return strMSG
    End Function


    'In case records are there in other tables for the ID of record  in master table 
    Public Function fnRecordsFoundDeleteConfirm() As String
        Dim a As Integer = 0
        ' The three sentences are separated by CRLF, and the last one asks for confirmation
        ' without a question mark.
        strMSG = "Related record(s) exist in transactions " & vbCrLf & " Proceeding will remove all related data " & vbCrLf & " Still do you wish to Continue with Deletion"
        Return strMSG
    End Function
    Public Function fnValidateEmailId() As String
        strMSG = "Kindly enter a valid e-mail Id." & vbCrLf

        Return strMSG
    End Function


    Function fnRecordNotEditable() As String
        strMSG = "This record is not editable by any user." & vbCrLf

        Return strMSG
    End Function
    Function fnInvalidPer() As String
        strMSG = "Invalid percentage" & vbCrLf

        Return strMSG
    End Function
    Function fnChequeUsed() As String
        strMSG = "Cheque No.in selected cheque book is used. Hence record cannot be deleted"

        Return strMSG
    End Function
    Public Function fnRecordsUnavailable() As String
        strMSG = "Records are not available." & vbCrLf

        Return strMSG
    End Function
    ''' <summary>
    ''' The fixed field list is built from parts joined by CRLF, so each field name appears on its
    ''' own line.
    ''' </summary>
    Public Function fnFillDetails() As String
        strMSG = "Please Fill Any of the Following Details " & vbCrLf & _
        "Address1" & vbCrLf & "Address2" & vbCrLf & "Contact" & vbCrLf & "Person1" & vbCrLf & "City" & vbCrLf & _
        "Email-Id" & vbCrLf & "Fax" & vbCrLf & "PanNo" & vbCrLf & "Pincode" & vbCrLf & _
        "Tan No" & vbCrLf & "Telephone No." & vbCrLf
        Return strMSG
    End Function
    Public Function fnMatchPass() As String
        strMSG = "Password and Confirmation Password must be same"

        Return strMSG
    End Function

    ''' <summary>
    ''' With String operands, + concatenates just like &amp;; the caller's text goes between
    ''' "Duplicate" and "is not allowed".
    ''' </summary>
    Public Function fnDupliInDateRange(ByVal strSubMsg As String) As String
        strMSG = "Duplicate " + strSubMsg + " is not allowed " & vbCrLf
        Return strMSG
    End Function
    Public Function fnNoRowInDataGridDGV() As String
        strMSG = "There should be at least single row in data grid." & vbCrLf
        Return strMSG
    End Function
    Public Function fnDuplicateNameCat() As String
        strMSG = "Duplicate Name is not allowed." & vbCrLf
        Return strMSG
    End Function

    Public Function fnEntryLockByAdmin() As String
        strMSG = "Some/All  date range(s) are locked by the Administrator " & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' The category name starts the sentence with no text before it.
    ''' </summary>
    Public Function fnStandardCat(ByVal strcatName As String) As String
        strMSG = strcatName + " Category(s) do not exist do you wish to Regenerate?"
        Return strMSG
    End Function
    ''' <summary>
    ''' This and the four following functions give the same sentence for the monthly, fortnightly,
    ''' quarterly, six-monthly and yearly ranges.
    ''' </summary>
    Public Function fnProblemInMonthlyDateRange() As String
        strMSG = "There is some problem in generating monthly date ranges."
        Return strMSG
    End Function
    Public Function fnProblemInFortnightlyDateRange() As String
        strMSG = "There is some problem in generating Fortnightly date ranges."
        Return strMSG
    End Function
    Public Function fnProblemInQuarterlyDateRange() As String
        strMSG = "There is some problem in generating Quarterly date ranges."
        Return strMSG
    End Function
    Public Function fnProblemInSix_MonthlyDateRange() As String
        strMSG = "There is some problem in generating Six Monthly date ranges."
        Return strMSG
    End Function
    Public Function fnProblemInYearlyDateRange() As String
        strMSG = "There is some problem in generating Yearly date ranges."
        Return strMSG
    End Function

    ''' <summary>
    ''' Overload of CompulsoryMainAccount that takes a name. Unlike the parameterless one, it
    ''' overwrites strMSG. For example, "Bank" gives "Compulsory Bank Selection" plus CRLF.
    ''' </summary>
    Public ReadOnly Property CompulsoryMainAccount(ByVal strName As String) As String
        Get
            strMSG = "Compulsory " + strName + " Selection" & vbCrLf
            Return strMSG
        End Get
    End Property
    ''' <summary>
    ''' Reads strPageSettingName and strPageSize, so set PageSettingName and PageSize first; unset
    ''' values print as nothing.
    ''' </summary>
    Function fnAdjReportSize() As String
        strMSG = "Default setting not found plesae create custom setting with name :" _
                 & strPageSettingName & " and size :" & strPageSize & "." & vbCrLf
        Return strMSG
    End Function


    Function fnAmountGreater() As String
        strMSG = "Amount Should be Greater than 0"
        Return strMSG
    End Function

    Function fnStartDate() As String
        strMSG = "Policy Date Should be less than End Date of Login Period"
        Return strMSG
    End Function

    Function fnMatDate() As String
        strMSG = "Maturity Date Should be greater than Start Date of Login Period"
        Return strMSG
    End Function
    Function fnPolicyName() As String
        strMSG = "Policy Name cannot edit it has been used"
        Return strMSG
    End Function


    ''' <summary>
    ''' This and the following date messages end with "for record " and CRLF; the record identity is
    ''' not included in the text.
    ''' </summary>
    Public Function fnValidStartDate() As String
        strMSG = "Please select a valid start date for record " & vbCrLf
        Return strMSG
    End Function
    Public Function fnValidEndDate() As String
        strMSG = "Please select a valid end date for record " & vbCrLf
        Return strMSG
    End Function
    Public Function fnStartDateBetween() As String
        strMSG = "Start date should be between logged in start date and end date, for record " & vbCrLf
        Return strMSG
    End Function
    Public Function fnEndDateBetween() As String
        strMSG = "End date should be between logged in start date and end date for record " & vbCrLf
        Return strMSG
    End Function
    Public Function fnIsValidDateRangeRecord() As String
        strMSG = "Please select a valid date range for record " & vbCrLf
        Return strMSG
    End Function

    Function fnCheckCapitalAcc() As String
        strMSG = " Capital Account exists "
        Return strMSG
    End Function
    '******************************Script Maintain Message ************************************
    Public ReadOnly Property CompulsoryScript(ByVal strName As String) As String
        Get
            strMSG = "Compulsory " + strName + " Selection" & vbCrLf
            Return strMSG
        End Get
    End Property
    Function fnvalidTransaction() As String
        strMSG = "Transaction should be between login period " & vbCrLf
        Return strMSG
    End Function

    Function fnvalidApplicationDate() As String
        strMSG = "Apllication date should be less than login period " & vbCrLf
        Return strMSG
    End Function

    Function fnvalidDealDate() As String
        strMSG = "Deal date should be less than login period " & vbCrLf
        Return strMSG
    End Function

    Function fnImport() As String
        strMSG = "Imported Successfully"
        Return strMSG
    End Function

    Function fnSameName() As String
        strMSG = "Source Name and Destination Name can not be same"
        Return strMSG
    End Function

    ''' <summary>
    ''' IIf picks the verb: True gives "edited" and False gives "deleted". IIf evaluates both arms,
    ''' which here are plain literals, and its Object result is converted to text by the
    ''' concatenation.
    ''' </summary>
    Function fnHasPurchaseEntry(ByVal isedit As Boolean) As String
        strMSG = "Selected Entry has corresponding  purchase entry so entry can't be " _
                 & IIf(isedit = True, "edited", "deleted") & vbCrLf
        Return strMSG
    End Function

    Public Function fnvalidRate() As String
        strMSG = "Rate should be greater then 0" & vbCrLf
        Return strMSG
    End Function

    'Chnages to be added in the error messages for the user login closing ,password change and printing forms(1-programming issue)
    Public Function fnInvalidUserPassword()
        strMSG = "Invalid UserName or Password"
        Return strMSG
    End Function
    Public Function fnExpired() As String
        strMSG = "This User is being suspended"
        Return strMSG
    End Function
    Public Function fnLoggedIn() As String
        strMSG = "User has already Logged In"
        Return strMSG
    End Function
    Public Function fnCloseForm() As String
        strMSG = "Please Close All Forms and Reports before change"
        Return strMSG
    End Function
    Public Function fnDBNotExists() As String
        strMSG = "Database doesnot exist"
        Return strMSG
    End Function

    Public Function fnExit() As String
        strMSG = "Do you want to Exit"
        Return strMSG
    End Function

    Public Function fnInvalidPassword() As String
        strMSG = "Invalid Current Password"
        Return strMSG
    End Function

    Public Function fnConfirmPassword() As String
        strMSG = "Confirm Password mismatches with New Password"
        Return strMSG
    End Function

    Public Function fnPasswordChanged() As String
        strMSG = "Password has been changed"
        Return strMSG
    End Function

    Public Function fnPasswordChangedFailure() As String
        strMSG = "Failed to change password"

        Return strMSG
    End Function

    Public Function fnQuite() As String
        strMSG = "Do you want to exit the Application"
        Return strMSG
    End Function
    ''' <summary>
    ''' Uses exact comparison, which is case-sensitive under VB's default Option Compare Binary.
    ''' "Increase" selects "Deal"; any other value, including "increase", selects "Application".
    ''' </summary>
    Public Function fnLoginDate(ByVal Type As String) As String
        If Type = "Increase" Then

            strMSG = "Deal"
        Else
            strMSG = "Application"
        End If
        ' The shared sentence ending is appended after the chosen prefix, so only the first word
        ' differs between the two branches.
        strMSG = strMSG & " Date Should be less than current login period start date."
        Return strMSG
    End Function

    Public Function fnAppDate() As String
        strMSG = "Application Date Should be less than Closing Date"
        Return strMSG
    End Function

    ''' <summary>
    ''' The transaction number goes on the line after the label, with no trailing line break.
    ''' </summary>
    Public Function fnSaveInTransNo(ByVal str As String) As String
        strMSG = "Record has been Saved in Transaction No" & vbCrLf & str
        Return strMSG
    End Function

    ''' <summary>
    ''' Fixed text; the login-period bounds are not read here.
    ''' </summary>
    Public Function fnDate() As String
        strMSG = "Date Should be Greater than Login Period Start Date and less than Login Period End Date"
        Return strMSG
    End Function

    Public Function fnRefundQty() As String
        strMSG = "Refund quantity can not be greater than Application quantity"
        Return strMSG
    End Function

    Public Function fnRefundAmount() As String
        strMSG = "Refund amount can not be greater than Application amount"
        Return strMSG
    End Function

    Function fnEditconfirm() As String
        strMSG = "Record is locked do you want to edit"
        Return strMSG
    End Function

    ''' <summary>
    ''' Overload of fnLock that takes the blocked operation. For example, "delete" gives the lock
    ''' sentence, then CRLF, then " Hence, failed to delete" plus CRLF.
    ''' </summary>
    Public Function fnLock(ByVal strModemsg As String) As String
        strMSG = "This record is locked by Administator. " & vbCrLf & " Hence, failed to " & strModemsg & vbCrLf

        Return strMSG
    End Function
    Public Function fnMdate() As String
        strMSG = "Maturity Date should be greater than Issue Date"
        Return strMSG
    End Function
    ''' <summary>
    ''' Returns the same sentence as fnPDueDate.
    ''' </summary>
    Public Function fnMDueDate() As String
        strMSG = "Previous Premium Due Date can lay between Issue Date and Maturity date"
        Return strMSG
    End Function
    Public Function fnPDueDate() As String
        strMSG = "Previous Premium Due Date can lay between Issue Date and Maturity date"
        Return strMSG
    End Function

    Public Function fnTransactionfailure() As String
        strMSG = "Transaction Failed"
        Return strMSG
    End Function

    Function fnFailedToUpdateIsExpand() As String
        strMSG = "Failed to update Expanded List." & vbCrLf
        Return strMSG
    End Function
    ''' <summary>
    ''' The doubled quotes inside the literal print as two single-quote characters around Date +.
    ''' </summary>
    Function fnValidateDatePlus() As String
        strMSG = "Please enter ''Date +'' greater than zero" & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' The Integer is converted to text as it is, so 3 gives "( 3 ) Rows are updated." plus CRLF.
    ''' </summary>
    Function fnClsDateUpdation(ByVal intRows As Integer) As String
        strMSG = "( " & intRows & " ) Rows are updated." & vbCrLf
        Return strMSG
    End Function
    Function fnNoClsDateUpdation() As String
        strMSG = "There is no Row for updation." & vbCrLf
        Return strMSG
    End Function

    Function fnRecordUsedinEdit() As String
        strMSG = "Record is in use ,Do you want to edit?"
        Return strMSG
    End Function

    Function fnNoDataExcel() As String
        strMSG = "No data for excel transfer " & vbCrLf
        Return strMSG
    End Function

    Function fnNoDataGraf() As String
        strMSG = "No data for graph transfer " & vbCrLf
        Return strMSG
    End Function

    Function fnNoDataForPrev() As String
        strMSG = "No data for Preview " & vbCrLf
        Return strMSG
    End Function

    Public Function fnNoDataDisplay() As String
        strMSG = "No data to display" & vbCrLf
        Return strMSG
    End Function

    Public Function fnDBLocked() As String
        strMSG = "Database is locked"
        Return strMSG
    End Function

    Function fnRateandDepre() As String
        strMSG = "% can not be greater than 100 "
        Return strMSG
    End Function

    ''' <summary>
    ''' Uses the same header as fnIsValidForm, but the caller supplies the field list directly.
    ''' </summary>
    Function fnSingleLedgerRequired(ByVal str As String) As String
        strMSG = "Following are compulsory field/s: " & vbCrLf & str
        Return strMSG
    End Function

    ''' <summary>
    ''' Overload that names the duplicate subject; for example, "Scrip" gives "Duplicate Scrip
    ''' found". The parameterless overload returns generic text.
    ''' </summary>
    Function fnDuplicateRecord(ByVal str As String) As String
        strMSG = "Duplicate " & str & " found"
        Return strMSG
    End Function
    Function fnDiscardChanges() As String
        strMSG = "Discard Changes?"
        Return strMSG
    End Function
    ''' <summary>
    ''' Two lines: a statement and then a question, which a yes/no dialog can show together.
    ''' </summary>
    Function fnIsBankState() As String
        strMSG = "Cheque No. is empty." & vbCrLf
        strMSG = strMSG & "Is this entry as per Bank Statement?"
        Return strMSG
    End Function

    'this check is applicabile only when one need to validate group of lots during lot selection for share sale
    Function fnValidateLotNos() As String
        strMSG = "Only one lot can be selected."
        Return strMSG
    End Function
    ''' <summary>
    ''' Example: 15 and "Fortnightly" give "The Date Diff must be greater than 15 in case of
    ''' Fortnightly." plus CRLF.
    ''' </summary>
    Function fnInvalidPeriod(ByVal intLimit As Integer, ByVal strPeriodType As String) As String
        strMSG = "The Date Diff must be greater than " & intLimit & " in case of " & strPeriodType & "." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' Adds a download question on a second line; fnFileNotFound2 gives only the first line.
    ''' </summary>
    Function fnFileNotFound() As String
        strMSG = "File not found." & vbCrLf
        strMSG = strMSG & " Do you wish to Download?" & vbCrLf
        Return strMSG
    End Function

    Function fnFileDownLoadSuccess() As String
        strMSG = "File Downloaded Successfully." & vbCrLf

        Return strMSG
    End Function

    Function fnFileDownLoadFail() As String
        strMSG = "Unable to download file." & vbCrLf
        Return strMSG
    End Function

    Function fnInvalidFile() As String
        strMSG = "Invalid File..." & vbCrLf
        Return strMSG
    End Function

    Function fnSaveMarketRate() As String
        strMSG = "Market Rate saved successfully." & vbCrLf
        Return strMSG
    End Function

    Function fnFailSaveMarketRate() As String
        strMSG = "Failed to save Market Rate." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' The Date is converted to text with the current culture's format. strContinue already begins
    ''' with a space, and a CRLF follows it.
    ''' </summary>
    Function fnConfirmUpdateRate(ByVal dt As Date) As String
        strMSG = "Market Rate is already exists for given date. ( " & dt & " )" & vbCrLf
        strMSG = strMSG & strContinue & vbCrLf

        Return strMSG
    End Function

    Function fnvalidClosingDate() As String
        strMSG = "Application date should be greater then closing date." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' Has no As clause, so its return type is Object.
    ''' </summary>
    Function fnAmountNotMatching()
        strMSG = "Entered total amount should match with the calculated total amount." & vbCrLf
        Return strMSG
    End Function

    Function fnIsValidRate() As String
        strMSG = "Please Enter Valid Rate" & vbCrLf
        Return strMSG
    End Function

    Public Function fnSelectDate() As String
        strMSG = "Please Select atleast one date"
        Return strMSG
    End Function

    Function fnShrinkLog() As String
        strMSG = "ShrinkLog operation Successfully completed"
        Return strMSG
    End Function

    ''' <summary>
    ''' Returns the same text as fnValidateUpdateStats.
    ''' </summary>
    Function fnValidateShrinkLog() As String
        strMSG = "Please select atleast one database."
        Return strMSG
    End Function

    Function fnUpdateStats() As String
        strMSG = "Update Stats operation Successfully completed"
        Return strMSG
    End Function

    Function fnValidateUpdateStats() As String
        strMSG = "Please select atleast one database."
        Return strMSG
    End Function

    Function fnDBAccessDenied() As String
        strMSG = "Database access denied."
        Return strMSG
    End Function

    ''' <summary>
    ''' The database name closes the first line, and the confirmation question follows on the next
    ''' line.
    ''' </summary>
    Function fnDelDataBase(ByVal strdbname As String) As String
        strMSG = " Proceeding will remove all data from database name " & strdbname & vbCrLf _
                 & " Still do you wish to Continue with Deletion?"
        Return strMSG
    End Function

    Public Function fnDBSave() As String
        strMSG = "Database created successfully." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' The error text is appended on the next line with no trailing break. Adding Nothing to a
    ''' String with += leaves the header unchanged.
    ''' </summary>
    Public Function fnDBFailed(ByVal strError As String) As String
        strMSG = "Failed to create Database." & vbCrLf
        strMSG += strError
        Return strMSG
    End Function
    Public Function fnDBExist() As String
        strMSG = "Database already exist." & vbCrLf
        Return strMSG
    End Function

    Function fnValidateLotQty() As String
        strMSG = "Only 1 lot can be selected if capital gain/loss is not calculated."
        Return strMSG
    End Function

    ''' <summary>
    ''' The verb passed in completes "can not be"; for example, "edited" yields "This entry can not
    ''' be edited from here".
    ''' </summary>
    Function fnSysEntry(ByVal strAct As String) As String
        strMSG = "This entry can not be " & strAct & " from here Go to Investments - respective screen."
        Return strMSG
    End Function
    ''' <summary>
    ''' Three caller values fill the verb, the screen to go to and the entry number, in that order.
    ''' </summary>
    Function fnSysEntryfrmBCJ(ByVal strAct As String, ByVal strmod As String, ByVal strtr As String) As String
        strMSG = "This entry can not be " & strAct & " from here Go to " & strmod & " in respective entry no. " & strtr
        Return strMSG
    End Function

    Public Function fnDivValidation() As String
        strMSG = "This Details are not applicable for current transaction"
        Return strMSG
    End Function

    Function fnPolCompulsory() As String
        strMSG = "Policy Details are compulsory, To fill the details please click on Policy Entry"
        Return strMSG
    End Function

    Function fnDivCompulsory() As String
        strMSG = "Dividend Details are compulsory, To fill the details please click on Dividend"
        Return strMSG
    End Function

    'to check there is no change in sales no in lot general and Sales gLot Gen when edit achieved
    Function fnValidateSalesLotNos() As String
        strMSG = "Sales no.(s) don't match with sales no.(s) in lot(s)."
        Return strMSG
    End Function

    Function fnValidateValueLotNos() As String
        strMSG = "Value don't match with total Incoming values in lot(s)."
        Return strMSG
    End Function

    'to check when amount other than 0 (but web -) is entered as incoming there shold be something in sales no
    Function fnValidateSalesLotNosWithQty() As String
        strMSG = "No. Of Shares don't match with sales no.(s) in lot(s)."
        Return strMSG
    End Function

    'in share sales the rows displayed in lot list are changing
    Function fnRefreshlotList() As String
        strMSG = "Lot list has been changed."
        Return strMSG
    End Function

    Function fnValidateQtylotWise() As String
        strMSG = "sales no(s) in lot is greater then no(s)."
        Return strMSG
    End Function

    'Message when the log is save
    Public Function fnSaveLog() As String
        strMSG = "Log saved successfully." & vbCrLf
        Return strMSG
    End Function

    'Function called when log is failed to save 
    Public Function fnLogFailed() As String
        strMSG = "Failed to save Log." & vbCrLf
        Return strMSG
    End Function

    Public Function fnAddBookFailed() As String
        strMSG = "Failed to save Address Book" & vbCrLf
        Return strMSG
    End Function

    Public Function fnValidateRefundQty() As String
        strMSG = "Refund no.(s) can't be greater then lot no.(s)." & vbCrLf
        Return strMSG
    End Function

    Public Function fnValidateRefundAmount() As String
        strMSG = "Refund amount can't be greater then lot amount." & vbCrLf
        Return strMSG
    End Function

    Public Function fnvalidQtyAndAmount() As String
        strMSG = "Atleast one of no.(s) or amount should be greater then 0." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' Parameterless overload of fnHasDecreaseEntry with fixed text.
    ''' </summary>
    Public Function fnHasDecreaseEntry() As String
        strMSG = "This lot have Decrease entry so can not be used."

        Return strMSG
    End Function


    Public Function fnValidateAllotedQty() As String
        strMSG = "Alloted no.(s) can't be 0 as then is corresponding increase entry." & vbCrLf

        Return strMSG
    End Function
    Public Function fnHasRAEntry(ByVal isedit As Boolean) As String
        strMSG = "Selected Entry has corresponding Allotment/Refund entry so entry can't be " _
                 & IIf(isedit = True, "edited", "deleted") & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' Overload with edit flag, lot and script. The detail line is added only when strUsedLot is
    ''' non-empty, so strUsedScript appears only in that case.
    ''' </summary>
    Public Function fnHasDecreaseEntry(ByVal isedit As Boolean, ByVal strUsedLot As String, ByVal strUsedScript As String) As String
        strMSG = "Selected Entry has corresponding Increase / Decrease entry so entry can't be " _
                 & IIf(isedit = True, "edited", "deleted") & vbCrLf
        If strUsedLot <> "" Then
            strMSG = strMSG + "Entry No. : " + strUsedLot + " and Script Name : " + strUsedScript + vbCrLf
        End If
        Return strMSG
    End Function

    ''' <summary>
    ''' Same steps as the three-argument fnHasDecreaseEntry, but with the allotment/refund heading.
    ''' </summary>
    Public Function fnHasRAEntry(ByVal isedit As Boolean, ByVal strUsedLot As String, ByVal strUsedScript As String) As String
        strMSG = "Selected Entry has corresponding Allotment/Refund entry so entry can't be " _
                 & IIf(isedit = True, "edited", "deleted") & vbCrLf
        If strUsedLot <> "" Then
            strMSG = strMSG + "Entry No. : " + strUsedLot + " and Script Name : " + strUsedScript + vbCrLf
        End If
        Return strMSG
    End Function
    ''' <summary>
    ''' Chooses one of two full sentences instead of using IIf, because the edit case words the
    ''' ending differently.
    ''' </summary>
    Public Function fnHasIncreaseEntry(ByVal isedit As Boolean) As String
        If isedit Then
            strMSG = "Selected Entry has corresponding Increase entry so entry can't be edited Completly." & vbCrLf
        Else
            strMSG = "Selected Entry has corresponding Increase entry so entry can't be deleted" & vbCrLf
        End If
        Return strMSG
    End Function

    Function fnUnabletodwnld() As String
        strMSG = "Unable to download, check internet as well"
        Return strMSG
    End Function

    'Here capital gain/loss account is selected
    Public Function fnValidateCapGainLossAccount() As String
        strMSG = "Please select capital-gain Account(s) in lot."
        Return strMSG
    End Function

    Public Function fnMailSent() As String
        strMSG = "Mail Sent successfully"
        Return strMSG
    End Function

    Public Function fnPeriodLocked() As String
        strMSG = "Entry cannot Deleted as this period is locked"
        Return strMSG
    End Function


    Function fnDoneSuccess() As String
        strMSG = "SuccessFully Done.." & vbCrLf
        Return strMSG
    End Function

    Public Function fnNoComapnyAllo() As String
        strMSG = "Sorry, No Person is alloted to you"
        Return strMSG
    End Function

    'Added as Confirmation of the delete

    Public Function fnAllDelete() As String
        strMSG = "All checked records will be deleted,do you wish to continue ?"
        Return strMSG
    End Function


    'Added as Check for the Record is Present in the Master Table
    Public Function fnCheckRecordisPresent() As String
        strMSG = "Selected record is deleted, you cannot edit it"
        Return strMSG
    End Function
    Public Function fnSaveTemplate() As String
        strMSG = "Template Saved successfully"
        Return strMSG
    End Function
    Public Function fnFailTemplate() As String
        strMSG = "Failed to Save"
        Return strMSG
    End Function
    Public Function fnDeleteTemplate() As String
        strMSG = "Template Deleted successfully"
        Return strMSG
    End Function
    Public Function fnDeleteTemplateFail() As String
        strMSG = "Failed to Delete"
        Return strMSG
    End Function
    Public Function fnEditTemplate() As String
        strMSG = "Template Updated successfully"
        Return strMSG
    End Function
    Public Function fnEditTemplateFail() As String
        strMSG = "Failed to Update"
        Return strMSG
    End Function

    Public Function fnUpdatedatabase() As String
        strMSG = "Database will be updated."
        Return strMSG
    End Function
    Public Function fnUpdatedatabaseSuccessfully() As String
        strMSG = "Database updated successfully."
        Return strMSG
    End Function
    Public Function fnUpdatedatabaseFail() As String
        strMSG = "Failed to update database."
        Return strMSG
    End Function
    Public Function fnConfirmUpdatedatabase() As String
        strMSG = "There is Update for Database do you want to update database."
        Return strMSG
    End Function

    Public Function fnGroupCompany() As String
        strMSG = "Can not delete this person as this person has been assigned as a group person to others." & vbCrLf & _
                "First remove mapping from other persons & then try to delete."
        Return strMSG
    End Function
    Function fnvalidSalesAmt() As String
        strMSG = "Sales amount can't be greater then purchase amount." & vbCrLf
        Return strMSG
    End Function

    Public Function fncanGroupFlageChange() As String
        strMSG = "Can not remove Group person flag from this person as this person has been assigned as a group person to others." & vbCrLf & _
                "First remove mapping from other persons & then try to change."
        Return strMSG
    End Function

    Function fnValidateGroupCompany() As String
        strMSG = "At least one person should be marked as Group Person." & vbCrLf
        Return strMSG
    End Function

    Public Function fnToAddRecord() As String
        strMSG = "Do you want to add new record?" & vbCrLf
        Return strMSG
    End Function
    Public Function fnSaveRecords() As String
        strMSG = "All entries will be saved,want to proceed ?"
        Return strMSG
    End Function
    Public Function fnRecordsnotSaved() As String
        strMSG = "Records are not saved for specific reasons shows in remarks"
        Return strMSG
    End Function


    Function fnValidateAmountOnCompletLotSold() As String
        strMSG = "Amount should match with Lot amount."
        Return strMSG
    End Function

    ''' <summary>
    ''' The zero-balance warning is added only for a count above zero, and the backup path line is
    ''' always added at the end.
    ''' </summary>
    Public Function FnShareTransfer(ByVal intZerobalEntry As Integer, ByVal path As String) As String
        strMSG = "Share Transfered successfully." & vbCrLf
        If intZerobalEntry > 0 Then
            strMSG = strMSG & "Displayed entries can not be transferred; this will result in negative balance for current year."
        End If
        strMSG += vbCrLf & "Destination database backup : " & path
        Return strMSG
    End Function
    ''' <summary>
    ''' The new-record count is written directly before "New record added.", and the warning, when
    ''' present, follows on the same line.
    ''' </summary>
    Public Function FnShareTransfer(ByVal intZerobalEntry As Integer, ByVal intNew As Integer, ByVal path As String) As String
        strMSG = "Share Transfered successfully." & vbCrLf & intNew.ToString & "New record added."
        If intZerobalEntry > 0 Then
            strMSG = strMSG & "Displayed entries can not be transferred; this will result in negative balance for current year."
        End If
        strMSG += vbCrLf & "Destination database backup : " & path

        Return strMSG
    End Function

    ''' <summary>
    ''' The source database name comes first and the target second, followed by a question on a new
    ''' line.
    ''' </summary>
    Public Function fnTrfBalances(ByVal fdb As String, ByVal todb As String) As String
        strMSG = "Balance will be transfer from database :" & fdb & " to database :" & todb & vbCrLf & "Do you want to continue?"
        Return strMSG
    End Function

    Public Function fnTrfBRS(ByVal fdb As String, ByVal todb As String) As String
        strMSG = "BRS will be transfer from database :" & fdb & " to database :" & todb & vbCrLf & "Do you want to continue?"
        Return strMSG
    End Function

    Public Function fnTrfStock(ByVal fdb As String, ByVal todb As String) As String
        strMSG = "Stock will be transfer from database :" & fdb & " to database :" & todb & vbCrLf & "Do you want to continue?"
        Return strMSG
    End Function

    Public Function fnTransferStock() As String
        strMSG = "Transfer stock successfully." & vbCrLf
        Return strMSG
    End Function

    Public Function fnStockNotTransfer() As String
        strMSG = "Failed to Transfer stock" & vbCrLf
        Return strMSG
    End Function
    Public Function fnDBnotsame() As String
        strMSG = "Loggedin Database and Source Database should not be same"
        Return strMSG
    End Function

    Public Function fnTranferRecordBalance() As String
        strMSG = "Transfer Balance successfully." & vbCrLf
        Return strMSG
    End Function

    Public Function fnTranferRecordBalanceBRS() As String
        strMSG = "Transfer BRS successfully." & vbCrLf
        Return strMSG
    End Function

    Public Function fnBalanceNotTransferBRS() As String
        strMSG = "Failed to Transfer BRS" & vbCrLf
        Return strMSG
    End Function

    Public Function fnBalanceNotTransfer() As String
        strMSG = "Failed to Transfer Balance" & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' Both lines end in CRLF, so the question is followed by an empty last line.
    ''' </summary>
    Public Function fnTrfShares(ByVal sourceDb As String, ByVal destinationDB As String) As String
        strMSG = "Shares will be transfered from " & sourceDb & " To " & destinationDB & vbCrLf
        strMSG += "Are you sure you want transfer shares?" & vbCrLf
        Return strMSG
    End Function

    Public Function fnBackupfailedInShTransfer() As String
        strMSG = "Unable to backup destination database." & vbCrLf & "Failed to Transfer Shares."
        Return strMSG
    End Function

    Public Function fnShareTransferFailed() As String
        strMSG = "Failed to Transfer Shares." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' The company list goes on a new line after the sentence.
    ''' </summary>
    Public Function fnShowMissingCompany(ByVal strCompany As String) As String
        strMSG = "Balance For following companies will not be transfered as they are not present In source." & vbCrLf & strCompany
        Return strMSG
    End Function
    Public Function fnShowMissingCompanyBRS(ByVal strCompany As String) As String
        strMSG = "BRS For following companies will not be transfered as they are not present In source." & vbCrLf & strCompany
        Return strMSG
    End Function
    ''' <summary>
    ''' Returns the same text as fnShowMissingCompany.
    ''' </summary>
    Public Function fnShowMissingCompanyInShare(ByVal strCompany As String) As String
        strMSG = "Balance For following companies will not be transfered as they are not present In source." & vbCrLf & strCompany
        Return strMSG
    End Function

    Public Function fnDuplicateRecord() As String
        strMSG = "Record Already exist." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' The scrip list follows the header, which ends in CRLF.
    ''' </summary>
    Public Function fnValidatePurSaleQty(ByVal strItem As String) As String
        strMSG = "Trading Purchase and Sales qty should be same for Scrip Name(s) : " & vbCrLf
        strMSG = strMSG & strItem
        Return strMSG
    End Function


    Function fnTaxCompulsion() As String
        strMSG = "Please feed tax details "
        Return strMSG
    End Function
    Public Function fnLogedinfirstyr() As String
        strMSG = "You have loggedin on first year" & vbCrLf & "cannot transfer"
        Return strMSG
    End Function

    Public Function fnUpdateStatus() As String
        strMSG = "Used Status updated successfully"
        Return strMSG
    End Function

    Public Function fnfailUpdateStatus() As String
        strMSG = "Failed to updated "

        Return strMSG
    End Function

    Function fnMatchAmt() As String
        strMSG = "Broker Bill Amount don't match with Total Amount."
        Return strMSG
    End Function

    Function fnvalidDealDateWitEntryDt() As String
        strMSG = "Deal date can not be greater than Transaction Date" & vbCrLf
        Return strMSG
    End Function

    Function fnValidGLAC() As String
        strMSG = "Please select a valid GL A/c" & vbCrLf
        Return strMSG
    End Function

    Function fnCompulsoryInMaster(ByVal strFields As String) As String
        strMSG = "Please Fill data in Account master for " & vbCrLf & strFields
        Return strMSG
    End Function

    ''' <summary>
    ''' Overload with lot and script; unlike the three-argument form, both parts always appear.
    ''' </summary>
    Function fnHasDecreaseEntry(ByVal strUsedLot As String, ByVal strUsedScript As String) As String
        strMSG = "Following Entry has corresponding Decrease entry so entry can't be deletd." & vbCrLf
        strMSG = strMSG + "Lot No : " + strUsedLot + " and Script Name : " + strUsedScript + vbCrLf
        Return strMSG
    End Function
    ''' <summary>
    ''' strType is lower-cased first, so "SB" and "sb" both match, while a Nothing strType throws on
    ''' ToLower. Any other value sets nothing, so strMSG's previous contents are returned.
    ''' </summary>
    Function fnSysEntryInv(ByVal strAct As String, ByVal strType As String) As String
        Select Case strType.ToLower
            Case "sb"
                strMSG = "This entry can not be " & strAct & " from here Go to Broker Bill Entry."
            Case "id"
                strMSG = "This entry can not be " & strAct & " from here Go to Increase & Decrease Quantity Entry."
        End Select
        Return strMSG
    End Function
    Public Function fnConfirmSubject() As String
        strMSG = "Do you want to send mail without subject?" & vbCrLf
        Return strMSG
    End Function

    Public Function fnSelectReportSet() As String
        strMSG = "Please select Report set to delete."
        Return strMSG
    End Function

    Public Function fnReportSetSavedSuccessfully() As String
        strMSG = "Report set saved successfully."
        Return strMSG
    End Function

    Public Function fnReportNameExists() As String
        strMSG = "Report set name already exists."
        Return strMSG
    End Function

    Public Function fnValidateReportExists() As String
        strMSG = "Report already exists."
        Return strMSG
    End Function

    Public Function fnsysdefined() As String
        strMSG = "System defined entry cannot be deleted"

        Return strMSG
    End Function

    Public Function fnZipFile() As String
        strMSG = "File Export completed successfully." & vbCrLf
        strMSG = strMSG & "Do you want to zip Export File(s)?"
        Return strMSG
    End Function

    Public Function fnFileExoprted() As String
        strMSG = "Export files(s) ziped successfully."
        Return strMSG
    End Function

    ''' <summary>
    ''' Overload of fnCannotDelete: strIm fills the script name and str fills the decrease entry
    ''' number.
    ''' </summary>
    Public Function fnCannotDelete(ByVal strIm As String, ByVal str As String) As String
        strMSG = "selected Entry can't be edited." & vbCrLf
        strMSG = strMSG & "Following Entry has corresponding Decrease entry " & _
        vbCrLf & "For Script Name : " & strIm & " and Decrease Entry No. " & str
        Return strMSG
    End Function

    Public Function fnValidateScript() As String
        strMSG = "Please select script in lot(s)."
        Return strMSG
    End Function

    Public Function fnValidateIncommingQty() As String
        strMSG = "Incoming qty should be greater than 0."
        Return strMSG
    End Function

    Public Function fnValidateSaleQuantity() As String
        strMSG = "Quantity in hand should be greater than sale quantity."
        Return strMSG
    End Function

    Public Function fnValidateIncomingValue() As String
        strMSG = "Amount in hand should be greater or equal to Incoming value"
        Return strMSG
    End Function

    Public Function fnValidateIncommingValue() As String
        strMSG = "Incoming Value should be greater than 0."
        Return strMSG
    End Function

    Public Function fnValidateQuantity() As String
        strMSG = "Sale Quantity should match in lot sale Quantity."
        Return strMSG
    End Function

    Public Function fnValidateReportSetName() As String
        strMSG = "Report set name can't be ""Create New Report Set...""."
        Return strMSG
    End Function

    Public Function fnReportNameSavedSuccessfully() As String
        strMSG = "Report name saved successfully."
        Return strMSG
    End Function

    Public Function fnValidateReportName() As String
        strMSG = "Report name already exits."
        Return strMSG
    End Function

    Public Function fnValidateReportSet() As String
        strMSG = "Report Set already exits."
        Return strMSG
    End Function


    ''' <summary>
    ''' Adds one line per row of dtDeleted, read from the Shh_TRHTransNo and Shh_ScriptName columns,
    ''' which must exist. An empty table gives only the header line, and a Nothing table throws when
    ''' Rows is read.
    ''' </summary>
    Public Function fnHasCorrespondingEntry(ByVal blnIsEdit As Boolean, ByVal dtDeleted As Data.DataTable) As String
        strMSG = "Following Entry has corresponding decrease entry so entry can't be "
        ' Picks the ending of the header sentence before the row lines are appended.
        If blnIsEdit = True Then
            strMSG += "edited completely." & vbCrLf
        Else
            strMSG += "deletded." & vbCrLf
        End If
        For i As Integer = 0 To dtDeleted.Rows.Count - 1
            Dim dr As DataRow = dtDeleted.Rows(i)
            With dr
                strMSG += "Lot No : " & dr("Shh_TRHTransNo") & " and Script Name : " & dr("Shh_ScriptName") & "" & vbCrLf
            End With
            ' Only clears the local reference; the row stays in the table.
            dr = Nothing
        Next
        Return strMSG
    End Function

    Public Function fnConfirmReportNameDelete() As String
        strMSG = "This Report Name will deleted from all respective Report set, " & vbCrLf
        strMSG += "want to continue/are you sure?"
        Return strMSG
    End Function

    Public Function fnCurrentUse(ByVal strdbname As String) As String
        strMSG = strdbname & " Database currently in use."
        Return strMSG
    End Function

    Public Function fnExportFailed() As String
        strMSG = "Unable to export pdf file."

        Return strMSG
    End Function
    ''' <summary>
    ''' Has no As clause, so it returns Object. The due date uses the dd-MMM-yyyy pattern with the
    ''' month abbreviated in the current culture, and the premium Double is converted with the
    ''' current culture too.
    ''' </summary>
    Public Function fnReminder(ByVal strpolno As String, ByVal strpolname As String, ByVal dtpduedate As Date, ByVal dblpre As Double)
        strMSG = "Policy No.:- " & strpolno & vbCrLf & "Policyname:- " & strpolname & vbCrLf & "Due Date:- " & Format(dtpduedate, "dd-MMM-yyyy") & vbCrLf & "Premium:- " & dblpre
        Return strMSG
    End Function

    Function fnWantToSave() As String
        strMSG = "Do Want to Save the Changes?" & vbCrLf
        Return strMSG
    End Function
    Function fnNoDetails() As String
        strMSG = "There is no any details to save the Template." & vbCrLf
        Return strMSG
    End Function
    Function fnSelect(ByVal str As String) As String
        strMSG = "Please select " & str & vbCrLf
        Return strMSG
    End Function
    ''' <summary>
    ''' Two sentences on separate lines, using + on Strings to join them.
    ''' </summary>
    Function fnDemoversion() As String
        strMSG = "This is fully functional unregistered version for evaluation use only." & vbCrLf
        strMSG = strMSG + "User can make entries in start date and end date of the month."
        Return strMSG
    End Function
    Public Function fnDemoversionForBrokerBill() As String
        strMSG = "This is fully functional unregistered version for evaluation use only." & vbCrLf
        strMSG = strMSG + "User can save only top 5 entries."
        Return strMSG
    End Function
    Function fnDuplicateBSECode() As String
        strMSG = "BSE Code Already exist." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' The header ends in CRLF and another CRLF is added, so a blank line separates it from the
    ''' caller's list.
    ''' </summary>
    Function fnDuplicateBSECodefromMarketentry(ByVal str As String) As String
        strMSG = "Duplicate BSE Code found in Scripts:" & vbCrLf
        strMSG = strMSG & vbCrLf & str
        Return strMSG
    End Function

    ''' <summary>
    ''' The two names are joined around "Should be less than", with the minimum first; for example,
    ''' "From" and "To".
    ''' </summary>
    Function fnMinLessMax(ByVal strMin As String, ByVal strMax As String) As String
        strMSG = strMin + " Should be less than " + strMax + vbCrLf
        Return strMSG
    End Function

    Function fnLocalReportNotSet() As String
        strMSG = "Local Report Path not Set." & vbCrLf
        Return strMSG
    End Function

    Function fnReprotDataSource() As String
        strMSG = "Report dataset not set." & vbCrLf
        Return strMSG
    End Function

    Function fnInvalidPrevDate() As String
        Dim a As Integer = 0
        strMSG = "Invalid Previous Year Date."
        Return strMSG
    End Function
    Public Function fnPrevDBNotExists() As String
        strMSG = "Previous year database doesnot exist"
        Return strMSG
    End Function

    Function fnRegisteredsuccess() As String
        strMSG = "Product has been registered successfully."

        Return strMSG
    End Function

    Function fnRegisterationFailed() As String
        strMSG = "Product registered failed."
        Return strMSG
    End Function

    ''' <summary>
    ''' The path sits on its own line between the heading and the closing instruction.
    ''' </summary>
    Function fnSerialFile(ByVal strPath As String) As String
        strMSG = "Serial details are saved in file " & vbCrLf & _
                 strPath & vbCrLf & _
                 "mail this file to support@softwarevendor.example."
        Return strMSG
    End Function

    ''' <summary>
    ''' Same layout as fnSerialFile, but without the closing instruction line.
    ''' </summary>
    Function fnkeyFile(ByVal strPath As String) As String
        strMSG = "key details are saved in file " & vbCrLf & _
                 strPath
        Return strMSG
    End Function


    Function fncantdeluser() As String
        strMSG = "User has already loggedin, cannot delete"

        Return strMSG
    End Function

    Public Function fmSetUpNotFound() As String
        strMSG = "Sqlexpress setup cannot be found please select file manually."
        Return strMSG
    End Function

    Public Function fmSetUpFound() As String
        strMSG = "Sqlexpress setup found click ""Next"" to continue setup."
        Return strMSG
    End Function

    Public Function fmFileSearchCancel() As String
        strMSG = "Search for Sqlexpress cancelled,select file manually."
        Return strMSG
    End Function

    'Message when the NAV is save
    Public Function fnSaveNAV() As String
        strMSG = "NAV saved successfully." & vbCrLf
        Return strMSG
    End Function

    'Function called when NAV is failed to save 
    Public Function fnFailSaveNAV() As String
        strMSG = "Failed to save NAV." & vbCrLf
        Return strMSG
    End Function

    Public Function fnFileEmpty() As String
        strMSG = "NAV File is empty." & vbCrLf
        Return strMSG
    End Function

    Public Function fnGrpMsg() As String
        strMSG = "This choice works only where multiple groups are created for persons." & vbCrLf _
              & "Here only one group is found so better take backup of this database & restore whereever required." & vbCrLf
        Return strMSG
    End Function

    Function fnOverwriteFile() As String
        strMSG = "Overwrite the Existing File?"
        Return strMSG
    End Function
    ''' <summary>
    ''' The two account names are joined by " And " before the closing text.
    ''' </summary>
    Function fnCheckTaxHead(ByVal strMainAcHead As String, ByVal strTaxHead As String) As String
        strMSG = strMainAcHead + " And " + strTaxHead + " Can not be same."
        Return strMSG
    End Function
    ''' <summary>
    ''' A statement and then a continue question, on two lines.
    ''' </summary>
    Public Function fnSaveCashHead() As String
        strMSG = "Entry Can not be save in Cash Receipt as there is no Cash A/c in Account master. " & vbCrLf
        strMSG = strMSG + "Still do you wish to Continue?"
        Return strMSG
    End Function
    Public Function fnFinalAmtCanNotBeZero() As String
        strMSG = "Total Amount should be greater than zero." & vbCrLf
        Return strMSG
    End Function
    Public Function fnNoUpdate() As String
        strMSG = "There is no update present." & vbCrLf
        Return strMSG
    End Function
    Function fnInvalidBalance() As String
        strMSG = "Invalid Balances"
        Return strMSG
    End Function
    Function fnAccountRequired() As String
        strMSG = "Please Select A/c first"
        Return strMSG
    End Function
    Function fnFifo() As String
        strMSG = "Adjusting as per FIFO will remove the Prior Adjustment(s),Still Do You wish to Continue ?" & vbCrLf
        Return strMSG
    End Function
    Public Function fnCancelChanges() As String
        strMSG = "Do you want to cancel the changes made?" & vbCrLf
        Return strMSG
    End Function

    'Challan and Bill Changes
    Public Function fnRestrictToEdit() As String
        Dim a As Integer = 0
        strMSG = "This Entry can not be Edited as its Sales bill has been made."
        Return strMSG
    End Function

    Public Function fnDuplicateChallanNo() As String
        strMSG = "Duplicate Challan number cannot be entered." & vbCrLf
        Return strMSG
    End Function
    Public Function fnRestrictToDeleteChallan() As String
        Dim a As Integer = 0
        strMSG = "This Entry can not be deleted as its Sales bill has been made."
        Return strMSG
    End Function
    Public Function fnInvalidChallanDate() As String
        Dim a As Integer = 0
        strMSG = "Challan Date can not be less than Transaction Date." & vbCrLf
        Return strMSG
    End Function

    Function fnExpAgingEdit() As String
        strMSG = "Aging Adjustment is done for this A/c" & vbCrLf
        strMSG = strMSG & "changing  the A/c couse Loss of Adjusted Data.Still Do You wish to Continue ?" & vbCrLf
        Return strMSG
    End Function

    Function fnRefreshAdjustMent() As String
        strMSG = "Adjustment details needs to be refreshing....." & vbCrLf
        Return strMSG
    End Function


    Function fnBalAmt() As String
        strMSG = "Balance Amount should not be Negative " & vbCrLf
        Return strMSG
    End Function

    Function fnOverwriteNarr() As String
        strMSG = "Overwrite the Existing Narration.?"
        Return strMSG
    End Function
    Function fnAgingNotAllow() As String
        strMSG = "Aging Not Allowed" & vbCrLf
        Return strMSG
    End Function

    Function fnAssureDeleteAllRecords() As String
        strMSG = "Do you want to Delete all records." & vbCrLf
        Return strMSG
    End Function

    Function fnBillAmtGrOs() As String
        strMSG = "Os Amt Can not be greater than Bill Amt " & vbCrLf
        Return strMSG
    End Function
    ''' <summary>
    ''' The account names are inserted in the middle of the sentence, before "should be tally."
    ''' </summary>
    Function fnOsAmtTally(ByVal strName As String) As String
        strMSG = "BreakUp Os. Amount and Opening Bal Amt For The Account Name(s): " + strName + " should be tally." & vbCrLf
        Return strMSG
    End Function

    Public Function FnSelectSecurityType() As String
        strMSG = "Select Security type\Sector for all Script." & vbCrLf
        Return strMSG
    End Function


    ''' <summary>
    ''' The count comes first; for example, 4 gives "4 Script(s) Imported successfully." plus CRLF.
    ''' </summary>
    Public Function FnImportScript(ByVal intCount As Integer) As String
        strMSG = intCount & " Script(s) Imported successfully." & vbCrLf
        Return strMSG
    End Function

    Function fnDayRangeContinue() As String
        strMSG = "Do not skip blank Day Range. It should be in Sequence."

        Return strMSG
    End Function

    ''' <summary>
    ''' txtDay2 is named first, then txtDay1.
    ''' </summary>
    Function fnDayRang(ByVal txtDay1 As String, ByVal txtDay2 As String) As String
        strMSG = "Value of " + txtDay2 + "must be greater than value of " + txtDay1 + "." & vbCrLf
        Return strMSG
    End Function

    Function fnAscDayRange() As String
        strMSG = "Day Range Must be Asending."
        Return strMSG
    End Function


    Function fnSelectDateRange() As String
        strMSG = "Please select at least single date range" & vbCrLf
        Return strMSG
    End Function

    Function fnUpdateSuccessful() As String
        strMSG = "Update successful." & vbCrLf
        Return strMSG
    End Function

    Function fnUpdateFailure() As String
        strMSG = "Update failed." & vbCrLf
        Return strMSG
    End Function

    Public Function FnSelectGroupType() As String
        strMSG = "Select Security Group\Account Type for all Account(s)." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' The count leads the sentence, in the same way as FnImportScript.
    ''' </summary>
    Public Function FnImportAccount(ByVal intCount As Integer) As String
        strMSG = intCount & " Account(s) Imported successfully." & vbCrLf
        Return strMSG
    End Function

    Public Function FnselectGroup() As String
        strMSG = "1 st row should be Group." & vbCrLf
        Return strMSG

    End Function

    Public Function FnSelectAccount() As String
        strMSG = "Select Account(s) for all records." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' The count sits inside the sentence, between "for" and "Account(s)".
    ''' </summary>
    Public Function FnImportOPBalance(ByVal intCount As Integer) As String
        strMSG = "Opening balnace for " & intCount & " Account(s) updated successfully." & vbCrLf
        Return strMSG
    End Function


    Public Function FnSelectScriptDPType() As String
        strMSG = "Select Script\Dp or Deal Date for all records." & vbCrLf
        Return strMSG
    End Function

    Public Function FnSelectQty() As String
        strMSG = "Quantity can't be 0." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' The count leads the sentence, followed by CRLF.
    ''' </summary>
    Public Function FnImportOPShare(ByVal intCount As Integer) As String
        strMSG = intCount & " Opening share entries saved successfully." & vbCrLf
        Return strMSG
    End Function


    Public Function fnFailToAgingRepair() As String
        strMSG = "Fail to do Aging Repair." & vbCrLf
        Return strMSG
    End Function


    ''' <summary>
    ''' The count leads the sentence, followed by CRLF.
    ''' </summary>
    Public Function FnupdateAccountMaster(ByVal intCount As Integer) As String
        strMSG = intCount & " Account Type(s) for entries saved successfully." & vbCrLf
        Return strMSG
    End Function

    Public Function fnSingleTradngAccount() As String
        strMSG = "Only one ""Trading Gain/Loss Account"" Allowed." & vbCrLf
        Return strMSG
    End Function

    Function fnValidateAccountType() As String
        strMSG = "Account Type Can't be blank" & vbCrLf
        Return strMSG
    End Function

    Public Function FnDaybookSaved(ByVal intCount As Integer) As String
        strMSG = intCount & " record(s) saved successfully." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' Two counts on two lines: saved first, then failed; for example, 8 and 2.
    ''' </summary>
    Public Function FnDaybookSavedFailed(ByVal intSaved As Integer, ByVal intFailed As Integer) As String
        strMSG = intSaved & " record(s) saved successfully." & vbCrLf & intFailed & " record(s) failed to save."
        Return strMSG
    End Function


    Public Function fnFileNotFound2() As String
        strMSG = "File not found." & vbCrLf
        Return strMSG
    End Function

    Function fnNoError() As String
        strMSG = "No error found" & vbCrLf
        Return strMSG
    End Function

    Public Function fnNoCaptitalAccount() As String
        strMSG = "Capital A/c not found" & vbCrLf & "Mark proper A/c as Capital A/c in ""Account Master"""
        Return strMSG
    End Function

    Public Function fnDuplicateAcName() As String
        strMSG = "Duplication in mapped A/c name." & vbCrLf
        Return strMSG
    End Function

    Public Function FnValidateDealDate() As String
        strMSG = "Deal date cannot be greater then period start date." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' The caller's type label starts the sentence, joined with + like the other Tally message.
    ''' </summary>
    Public Function FnTallyExportSuccessfully(ByVal type As String) As String
        strMSG = type + " exported successfully." & vbCrLf
        Return strMSG
    End Function

    ''' <summary>
    ''' The error part is added only when ActualError is not empty. In VB a Nothing string equals
    ''' String.Empty here, so Nothing is skipped too.
    ''' </summary>
    Public Function FnTallyExportFailed(ByVal type As String, ByVal ActualError As String) As String
        strMSG = type + " exported Failed." & vbCrLf
        If ActualError <> String.Empty Then
            strMSG = strMSG + "Error :- " + ActualError
        End If
        Return strMSG
    End Function

    ''' <summary>
    ''' The header already ends in CRLF and another one is added, so the error text follows after a
    ''' blank line.
    ''' </summary>
    Public Function FnLicenseServerFailed(ByVal ActualError As String) As String
        strMSG = "Failed to update Licence server." & vbCrLf
        If ActualError <> String.Empty Then
            strMSG = strMSG + vbCrLf + "Error :- " + ActualError + ""
        End If
        Return strMSG
    End Function

    Public Function FnDuplicateSettlementNO() As String
        strMSG = "Duplicate Settlement No." & vbCrLf
        Return strMSG
    End Function

    Public Function FnReGenCapGain() As String
        strMSG = "Capital Gain re generated successfully." & vbCrLf
        Return strMSG
    End Function

    Public Function FnReGenCapGainFailed() As String
        strMSG = "Capital Gain re generation failed." & vbCrLf
        Return strMSG
    End Function

    Public Function FnEmptyAcHead() As String
        strMSG = "A/c Head empty in entries details." & vbCrLf
        Return strMSG
    End Function

    Public Function FnUpdatePPMasters() As String
        strMSG = "Updating PPMasters Database." & vbCrLf
        Return strMSG
    End Function
    Public Function FnUpdatePPMastersDone() As String
        strMSG = "PPMasters Database Updated Successfully." & vbCrLf
        Return strMSG
    End Function
    Public Function FnUpdatePPMastersFailed() As String
        strMSG = "PPMasters Database Updated Failed." & vbCrLf
        Return strMSG
    End Function
    Public Function FnFeedBreakUpdetails() As String

        strMSG = "Please feed breakup details "
        Return strMSG
    End Function

    Public Function FnFeedQtyOrVal() As String

        strMSG = "Please feed either Qty or Value "
        Return strMSG
    End Function

    Public Function fnDuplicateMapedItem() As String
        strMSG = "Duplication in Script Mapping." & vbCrLf
        Return strMSG
    End Function

    Public Function fnInvalidImportId() As String
        strMSG = "Invalid Import Company." & vbCrLf
        Return strMSG
    End Function
    Function fnMessageOnChqRecNote() As String
        strMSG = "Do you Want to send SMS to client?"
        Return strMSG
    End Function
    Function fnNotMessagingCompany() As String
        strMSG = "Current company is not set as Messaging Company." & vbCrLf
        Return strMSG
    End Function
    Function fnCompulsoryPDC() As String
        strMSG = "Compulsory To Select PDC." & vbCrLf
        Return strMSG
    End Function
    Function fnAddDIVIDENDAccount() As String
        strMSG = "DIVIDEND do not exists." & vbCrLf & "Add DIVIDEND account with type Dividend." & vbCrLf
        Return strMSG
    End Function
    Function fnSetTypeDIVIDEND() As String
        strMSG = "Set Account type as ""DIVIDEND"" for account ""DIVIDEND""." & vbCrLf
        Return strMSG
    End Function
    ''' <summary>
    ''' Reports success and failure in one text, so one dialog covers both outcomes.
    ''' </summary>
    Public Function fnUnableToRunPostDatabaseFile() As String
        strMSG = "Database created successfully." & vbCrLf & "Unable to run post database create script." & vbCrLf
        Return strMSG
    End Function
    Function fnBrokerAcount() As String
        strMSG = "Broker A/c Head doesn't exists." & vbCrLf
        Return strMSG
    End Function
    ''' <summary>
    ''' Appends strAction directly after "numbers" with no space, then CRLF. If Action is unset,
    ''' only the base sentence remains.
    ''' </summary>
    Function fnInvalidNos() As String
        strMSG = "Invalid mobile numbers" & strAction & vbCrLf
        Return strMSG
    End Function

    Function fnSMSSent() As String
        strMSG = "Message has been added in log and it will send shortly"
        Return strMSG
    End Function
#End Region

End Class
