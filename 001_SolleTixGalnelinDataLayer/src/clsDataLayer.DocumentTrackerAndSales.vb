' Reads and writes document-tracker records, category lists, NAV rows and sales, billing and tax
' lookups, mostly through stored procedures, while a long run of properties holds the values those
' calls send. Callers set the properties first, such as track ID, title, category, account name,
' transaction number and date range, and then call one method, which reads the backing fields as
' it builds its statement. Every method uses the shared connection conn and closes it in its
' Finally block. Most attach the user database only when conn is closed, while FnupdateStart and
' fnGetDocTracker attach without that check. Failures mostly come back as False, Nothing, an empty
' string or text starting with "Error:- ", so callers test return values; FnupdateStart and
' fnGetCategory let exceptions through instead.
Option Explicit On
Imports System.Data.SqlClient
Imports SolleTix.Common
Imports libDAAB

Partial Public Class clsDataLayer

    ''' <summary>
    ''' Runs one master-database procedure with the serial and description held in strSerial and
    ''' strdsc. It attaches the master database, not the user one, and closes conn if it is open so
    ''' that the following Open does not fail on an already open connection. With no Catch, any
    ''' failure reaches the caller after Finally closes conn.
    ''' </summary>
    Public Sub FnupdateStart()
        Try
            fnAttachConnection(DataBaseType.Master, False)
            If conn.State = ConnectionState.Open Then conn.Close()
            conn.Open()
            Dim guid = System.Guid.NewGuid().ToString
            ' Each value is wrapped in single quotes with any inner quote doubled, so ab'c is sent
            ' as 'ab''c' and stays one literal.
            strQry = "Execute  sbMaster.usp_updateStartForSerial  '" & Replace(strSerial, "'", "''") & "', '" & Replace(strdsc, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)
        Finally

            conn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Sends the added and modified rows of dtTemp to Usp_SaveNAV inside one transaction, so on any
    ''' error the rollback undoes every row already sent. Returns True after commit, or False after
    ''' logging and rolling back.
    ''' </summary>
    Public Function fnSaveNAV() As Boolean
        Dim tx As SqlTransaction
        Try
            ' If the caller left conn open, it is used as it stands and is still closed by Finally
            ' after commit or rollback. Only a closed connection is re-attached to the user
            ' database.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tx = conn.BeginTransaction("Update NAV")

            Dim da As New SqlDataAdapter
            With da
                ' One command serves as both InsertCommand and UpdateCommand, so new and edited
                ' rows reach the same procedure. No DeleteCommand is set, so dtTemp must hold no
                ' deleted rows, or the adapter raises an error that ends in the rollback.
                Dim cmdInsert As New SqlCommand("Usp_SaveNAV", conn, tx)
                .InsertCommand = cmdInsert
                .InsertCommand.CommandType = CommandType.StoredProcedure

                .UpdateCommand = cmdInsert
                .UpdateCommand.CommandType = CommandType.StoredProcedure

                With cmdInsert.Parameters
                    ' The last argument of each Add is the source column in dtTemp, so for every
                    ' row the adapter copies NAV_ScriptCode, Nav_date and Nav_Rate into @Script,
                    ' @Date and @Rate. The date travels as an integer, not a DateTime.
                    .Add("@Script", SqlDbType.VarChar, 50, "NAV_ScriptCode")
                    .Add("@Date", SqlDbType.Int, 10, "Nav_date")
                    .Add("@Rate", SqlDbType.Decimal, 20, "Nav_Rate")
                End With
                ' Update sends only rows whose RowState is Added or Modified. A table that was
                ' loaded and never edited sends nothing, yet still commits and returns True.
                .Update(dtTemp)
            End With
            tx.Commit()
            Return True

        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveNAV")
            ' tx is still Nothing when the failure comes before BeginTransaction, for example when
            ' Open fails, so the check keeps Rollback from raising a second error inside the
            ' Catch.
            If tx IsNot Nothing Then tx.Rollback()
            Return False
        Finally

            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' intTrackId is the track ID that fnSaveDocTracker, fnEditDocument, fnDeleteDocument and
    ''' fnIsDuplicateDocumentTitle send.
    ''' </summary>
    Public Property TrackID() As Integer
        Get
            Return intTrackId
        End Get
        Set(ByVal Value As Integer)
            intTrackId = Value
        End Set
    End Property

    ''' <summary>
    ''' CatetgoryID holds the numeric category sent by fnAddNewDocument and fnEditDocument. The
    ''' Catetgory text property feeds fnSaveDocTracker and the duplicate-title check instead, and
    ''' setting one does not change the other.
    ''' </summary>
    Public Property CatetgoryID() As Integer
        Get
            Return intCategoryID
        End Get
        Set(ByVal Value As Integer)
            intCategoryID = Value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return strTitle
        End Get
        Set(ByVal Value As String)
            strTitle = Value
        End Set
    End Property

    Public Property Catetgory() As String
        Get
            Return strCatetgory
        End Get
        Set(ByVal Value As String)
            strCatetgory = Value
        End Set
    End Property

    Public Property SubCatetgory() As String
        Get
            Return strSubCatetgory
        End Get
        Set(ByVal Value As String)
            strSubCatetgory = Value
        End Set
    End Property

    ''' <summary>
    ''' fnSaveDocTracker sends pdate as an unquoted yyyyMMdd number, so its time of day is dropped;
    ''' day 9 of month 3 becomes yyyy0309.
    ''' </summary>
    Public Property pdate() As DateTime
        Get
            Return dtpdate
        End Get
        Set(ByVal Value As DateTime)
            dtpdate = Value
        End Set
    End Property


    ''' <summary>
    ''' FileName reaches the database only through fnSaveDocTracker. fnAddNewDocument and
    ''' fnEditDocument send the file path but not this name.
    ''' </summary>
    Public Property FileName() As String
        Get
            Return strFileName
        End Get
        Set(ByVal Value As String)
            strFileName = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the first table of the category procedure's result. A result with no tables makes
    ''' Tables(0) raise, and that failure also goes to the caller.
    ''' </summary>
    Public Function fnGetCategory() As DataTable

        ' No Catch: a failure reaches the caller, which keeps its message in ErrorMessage.
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Return SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "usp_GetCategory").Tables(0)
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Returns every table of the document-tracker data-source procedure, or Nothing on any
    ''' failure. Unlike most methods here, it attaches the user database and opens conn without
    ''' first checking whether conn is already open.
    ''' </summary>
    Public Function fnGetDocTracker() As DataSet
        Dim ds As New DataSet
        Dim dtDocTracker As New DataTable

        Try

            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
            ds = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "usp_GetDataSourceForDocTracker")
        Catch ex As Exception
            ' The exception is dropped without logging, so Nothing is the only sign of failure and
            ' callers must test for it.
            ds = Nothing

        Finally
            conn.Close()
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Saves the document-tracker record built from the properties in one transaction. Returns True
    ''' after commit; on failure it logs the exception with the statement text, rolls back if a
    ''' transaction was begun, and returns False.
    ''' </summary>
    Public Function fnSaveDocTracker() As Boolean
        Dim tx As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tx = conn.BeginTransaction("Update Doc Tracker")

            ' Arguments go in this order: track ID, date as an unquoted yyyyMMdd number, then the
            ' quoted category, subcategory, title, file path, remarks, user ID and file name, each
            ' with single quotes doubled. A field that is Nothing concatenates as an empty string
            ' and arrives as ''. strSql is set before execution, so a failure while executing logs
            ' this statement.
            strSql = "Usp_SaveDocTracker " & intTrackId & "," & Format(dtpdate, "yyyyMMdd") & ",'" & Replace(strCatetgory, "'", "''") & "','" & Replace(strSubCatetgory, "'", "''") & "','" & Replace(strTitle, "'", "''") & "','" & Replace(strfilepath, "'", "''") & "','" & Replace(strRemarks, "'", "''") & "','" & Replace(strUserID, "'", "''") & "','" & Replace(strFileName, "'", "''") & "'"
            ' Passing tx rather than conn makes SqlHelper run the command inside the transaction.
            ' SqlClient refuses a command on this connection that lacks the open transaction.
            SqlHelper.ExecuteNonQuery(tx, CommandType.Text, strSql)

            tx.Commit()
            Return True

        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveDocTracker")
            If tx IsNot Nothing Then tx.Rollback()
            Return False
        Finally

            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new document through named parameters, so no quote doubling is needed. Any Nothing
    ''' string becomes "" before sending, and the category goes as the integer intCategoryID. There
    ''' is no transaction and no logging, and any error just returns False.
    ''' </summary>
    Public Function fnAddNewDocument() As Boolean
        Dim Sql As String = ""
        Sql = "Execute usp_addNewDocument @Title , @CategoryID, @FilePath, @Remarks, "
        Sql &= "@UserID"

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()

            End If
            ' A SqlParameter built from a name and a value takes its type from the value, here a
            ' string. The category ID is typed explicitly as Int.
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, Sql,
                New SqlParameter("@Title", If(strTitle, "")),
                New SqlParameter("@CategoryID", SqlDbType.Int) With {.Value = intCategoryID},
                New SqlParameter("@FilePath", If(strfilepath, "")),
                New SqlParameter("@Remarks", If(strRemarks, "")),
                New SqlParameter("@UserID", If(strUserID, "")))

            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try


    End Function

    Public Function fnEditDocument() As Boolean
        Dim Sql As String = ""
        Sql = "Execute Usp_UpdateDocument @Title , @CategoryID, @FilePath, @Remarks, "
        Sql &= "@UserID, @TrackID"

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()

            End If
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, Sql,
                New SqlParameter("@Title", If(strTitle, "")),
                New SqlParameter("@CategoryID", SqlDbType.Int) With {.Value = intCategoryID},
                New SqlParameter("@FilePath", If(strfilepath, "")),
                New SqlParameter("@Remarks", If(strRemarks, "")),
                New SqlParameter("@UserID", If(strUserID, "")),
                New SqlParameter("@TrackID", SqlDbType.Int) With {.Value = intTrackId})

            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try


    End Function

    ''' <summary>
    ''' Deletes the document for intTrackId and keeps the procedure's scalar result in strErrMsg. A
    ''' blank result returns True; any other text returns False and stays in strErrMsg for the
    ''' caller to read.
    ''' </summary>
    Public Function fnDeleteDocument() As Boolean
        Dim Sql As String = ""
        Sql = "Execute Usp_deleteDocument " & intTrackId

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()

            End If
            ' A procedure that returns no row gives Nothing, which Trim turns into "", so that
            ' case also counts as success. A result of three spaces likewise trims to "" and
            ' returns True.
            strErrMsg = SqlHelper.ExecuteScalar(conn, CommandType.Text, Sql)
            If Trim(strErrMsg) = "" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' An exception returns False without touching strErrMsg, so it may still hold text
            ' from an earlier call.
            Return False
        Finally
            conn.Close()
        End Try


    End Function
    ''' <summary>
    ''' Returns the scalar the duplicate-title procedure yields for track ID, title, category and
    ''' subcategory, in that order. On an exception it returns "Error:- " plus the full exception
    ''' text, so callers must tell that prefix apart from an ordinary answer.
    ''' </summary>
    Public Function fnIsDuplicateDocumentTitle() As String
        Dim strCheck As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()

            End If
            strCheck = "Execute usp_CallDuplicateDocumentTitle " & intTrackId & ",'" & Replace(strTitle, "'", "''") & "','" & Replace(strCatetgory, "'", "''") & "','" & Replace(strSubCatetgory, "'", "''") & "'"
            ' The scalar is converted to String on return; a procedure that returns no row yields
            ' Nothing.
            Return SqlHelper.ExecuteScalar(conn, CommandType.Text, strCheck)
        Catch ex As Exception
            Return "Error:- " & ex.ToString
        Finally
            conn.Close()
        End Try

    End Function

    Public Property Org_prefix() As String
        Get
            Return strOrg_Prefix
        End Get
        Set(ByVal Value As String)
            strOrg_Prefix = Value
        End Set
    End Property

    Public Property ExcisePer() As Double
        Get
            Return dblExcisePer
        End Get
        Set(ByVal Value As Double)
            dblExcisePer = Value
        End Set
    End Property

    Public Property DiscPer() As Double
        Get
            Return dblDiscPer
        End Get
        Set(ByVal Value As Double)
            dblDiscPer = Value
        End Set
    End Property

    Public Property Current_Prefix() As String
        Get
            Return strCurrent_Prefix
        End Get
        Set(ByVal Value As String)
            strCurrent_Prefix = Value
        End Set
    End Property

    Public Property No() As Integer
        Get
            Return intNo
        End Get
        Set(ByVal Value As Integer)
            intNo = Value
        End Set
    End Property

    Public Property CashRecd() As Boolean
        Get
            Return blnCashRecd
        End Get
        Set(ByVal Value As Boolean)
            blnCashRecd = Value
        End Set
    End Property

    Public Property CashTransNo() As String
        Get
            Return strCashTransNo
        End Get
        Set(ByVal Value As String)
            strCashTransNo = Value
        End Set
    End Property

    Public Property CashAc() As String
        Get
            Return strCashAc
        End Get
        Set(ByVal Value As String)
            strCashAc = Value
        End Set
    End Property

    ''' <summary>
    ''' Compnay reads and writes strCompany, a field separate from pbstrCompany behind CompanyMAH,
    ''' so the two properties can hold different values.
    ''' </summary>
    Public Property Compnay() As String
        Get
            Return strCompany
        End Get
        Set(ByVal Value As String)
            strCompany = Value
        End Set
    End Property

    Public Property OrgTransNo() As String
        Get
            Return strOrgTransNo
        End Get
        Set(ByVal Value As String)
            strOrgTransNo = Value
        End Set
    End Property

    ''' <summary>
    ''' The table properties store and return references. Editing a table returned by RollDetails,
    ''' ItemDetails or OrderDetails changes the very table this object holds.
    ''' </summary>
    Public Property RollDetails() As DataTable
        Get
            Return DtRollDetails
        End Get
        Set(ByVal Value As DataTable)
            DtRollDetails = Value
        End Set
    End Property

    Public Property ItemDetails() As DataTable
        Get
            Return DtItemDetails
        End Get
        Set(ByVal Value As DataTable)
            DtItemDetails = Value
        End Set
    End Property
    Public Property OrderDetails() As DataTable
        Get
            Return DtOrderDetails
        End Get
        Set(ByVal Value As DataTable)
            DtOrderDetails = Value
        End Set
    End Property

    Public Property ItemType() As String
        Get
            Return strItemType
        End Get
        Set(ByVal Value As String)
            strItemType = Value
        End Set
    End Property

    Public Property JobType() As String
        Get
            Return strJobType
        End Get
        Set(ByVal Value As String)
            strJobType = Value
        End Set
    End Property

    Public Property LRNO() As String
        Get
            Return strLRNO
        End Get
        Set(ByVal Value As String)
            strLRNO = Value
        End Set
    End Property

    Public Property LRDate() As DateTime
        Get
            Return dtLRDate
        End Get
        Set(ByVal Value As DateTime)
            dtLRDate = Value
        End Set
    End Property

    Public Property VehicleNo() As String
        Get
            Return strVehNo
        End Get
        Set(ByVal Value As String)
            strVehNo = Value
        End Set
    End Property

    Public Property IssueTime() As Double
        Get
            Return dblIssueTime
        End Get
        Set(ByVal Value As Double)
            dblIssueTime = Value
        End Set
    End Property

    Public Property DespathThrough() As String
        Get
            Return strDespThrou
        End Get
        Set(ByVal Value As String)
            strDespThrou = Value
        End Set
    End Property

    Public Property FrieghtDetails() As String
        Get
            Return strFrieghtDetails
        End Get
        Set(ByVal Value As String)
            strFrieghtDetails = Value
        End Set
    End Property

    Public Property AgainstFormNo() As String
        Get
            Return strAgainstFormNo
        End Get
        Set(ByVal Value As String)
            strAgainstFormNo = Value
        End Set
    End Property

    Public Property ExciseHead() As String
        Get
            Return strExciseHead
        End Get
        Set(ByVal Value As String)
            strExciseHead = Value
        End Set
    End Property

    Public Property TaxHead() As String
        Get
            Return strTaxHead
        End Get
        Set(ByVal Value As String)
            strTaxHead = Value
        End Set
    End Property

    Public Property PreTaxHead() As String
        Get
            Return strPreTaxHead
        End Get
        Set(ByVal Value As String)
            strPreTaxHead = Value
        End Set
    End Property

    Public Property ProTaxHead() As String
        Get
            Return strProTaxHead
        End Get
        Set(ByVal Value As String)
            strProTaxHead = Value
        End Set
    End Property

    Public Property TaxAmt1() As Double
        Get
            Return dblTaxAmt1
        End Get
        Set(ByVal Value As Double)
            dblTaxAmt1 = Value
        End Set
    End Property
    Public Property TaxAmt2() As Double
        Get
            Return dblTaxAmt2
        End Get
        Set(ByVal Value As Double)
            dblTaxAmt2 = Value
        End Set
    End Property

    Public Property Reason() As String
        Get
            Return strReason
        End Get
        Set(ByVal Value As String)
            strReason = Value
        End Set
    End Property

    Public Property BelongsTo() As String
        Get
            Return strBelongsTo
        End Get
        Set(ByVal Value As String)
            strBelongsTo = Value
        End Set
    End Property

    Public Property IsSupplyPreGST() As Boolean
        Get
            Return blnIsSupplyPreGST
        End Get
        Set(ByVal Value As Boolean)
            blnIsSupplyPreGST = Value
        End Set
    End Property

    Public Property RefInvNo() As String
        Get
            Return strRefInvNo
        End Get
        Set(ByVal Value As String)
            strRefInvNo = Value
        End Set
    End Property

    Public Property RefInvDate() As DateTime
        Get
            Return dtRefInvDate
        End Get
        Set(ByVal Value As DateTime)
            dtRefInvDate = Value
        End Set
    End Property

    Public Property ExciseAmount() As Double
        Get
            Return dblExciseAmt
        End Get
        Set(ByVal Value As Double)
            dblExciseAmt = Value
        End Set
    End Property

    Public Property CessAmt() As Double
        Get
            Return dblCessAmt
        End Get
        Set(ByVal Value As Double)
            dblCessAmt = Value
        End Set
    End Property

    Public Property HECessAmt() As Double
        Get
            Return dblHECessAmt
        End Get
        Set(ByVal Value As Double)
            dblHECessAmt = Value
        End Set
    End Property

    Public Property PreTaxAmt() As Double
        Get
            Return dblPreTaxAmt
        End Get
        Set(ByVal Value As Double)
            dblPreTaxAmt = Value
        End Set
    End Property

    Public Property ProTaxAmt() As Double
        Get
            Return dblProTaxAmt
        End Get
        Set(ByVal Value As Double)
            dblProTaxAmt = Value
        End Set
    End Property

    Public Property TaxAmt() As Double
        Get
            Return dblTaxAmt
        End Get
        Set(ByVal Value As Double)
            dblTaxAmt = Value
        End Set
    End Property

    Public Property KasarAmt() As Double
        Get
            Return dblKasarAmt
        End Get
        Set(ByVal Value As Double)
            dblKasarAmt = Value
        End Set
    End Property

    Public Property GRNDetails() As DataTable
        Get
            Return DtGRNDetails
        End Get
        Set(ByVal Value As DataTable)
            DtGRNDetails = Value
        End Set
    End Property
    Public Property GRNNos() As String
        Get
            Return strGRNNos
        End Get
        Set(ByVal Value As String)
            strGRNNos = Value
        End Set
    End Property

    Public Property BillNo() As String
        Get
            Return strBillNo
        End Get
        Set(ByVal Value As String)
            strBillNo = Value
        End Set
    End Property

    'Changes happend in Ver 21.31

    Public Property SalesHead() As String
        Get
            Return strSalesHead
        End Get
        Set(ByVal Value As String)
            strSalesHead = Value
        End Set
    End Property

    Public Property HdrAmt() As Double
        Get
            Return dblHdrAmt
        End Get
        Set(ByVal Value As Double)
            dblHdrAmt = Value
        End Set
    End Property

    Public Property TaxDltDt() As DataTable
        Get
            Return dtTaxDltDt
        End Get
        Set(ByVal Value As DataTable)
            dtTaxDltDt = Value
        End Set
    End Property

    Public Property PrevAmt() As Double
        Get
            Return dblPrevAmt
        End Get
        Set(ByVal Value As Double)
            dblPrevAmt = Value
        End Set
    End Property

    Public Property DueDateInvoice() As Integer
        Get
            Return dtDueDateInvoice
        End Get
        Set(ByVal Value As Integer)
            dtDueDateInvoice = Value
        End Set
    End Property


    'Changes happend in Ver 22.176
    Public Property BillDate() As String
        Get
            Return dtBillDate
        End Get
        Set(ByVal Value As String)
            dtBillDate = Value
        End Set
    End Property
    'Changes happend in Ver 22.180
    Public Property CreditedDate() As DateTime
        Get
            Return dtCreditedDate
        End Get
        Set(ByVal Value As DateTime)
            dtCreditedDate = Value
        End Set
    End Property
    Public Property isLrDate() As Boolean
        Get
            Return isLrDateChecked
        End Get
        Set(ByVal Value As Boolean)
            isLrDateChecked = Value
        End Set
    End Property


    Public Property PreTaxDRCR() As String
        Get
            Return strPreTaxDRCR
        End Get
        Set(ByVal Value As String)
            strPreTaxDRCR = Value
        End Set
    End Property

    Public Property ProTaxDRCR() As String
        Get
            Return strProTaxDRCR
        End Get
        Set(ByVal Value As String)
            strProTaxDRCR = Value
        End Set
    End Property


    Public Property PreTaxPer() As Double
        Get
            Return dblPretaxPer
        End Get
        Set(ByVal Value As Double)
            dblPretaxPer = Value
        End Set
    End Property

    Public Property ProTaxPer() As Double
        Get
            Return dblProtaxPer
        End Get
        Set(ByVal Value As Double)
            dblProtaxPer = Value
        End Set
    End Property

    Public Property KasarHead() As String
        Get
            Return strKasarHead
        End Get
        Set(ByVal Value As String)
            strKasarHead = Value
        End Set
    End Property

    Public Property KasarDRCR() As String
        Get
            Return strKasarDRCR
        End Get
        Set(ByVal Value As String)
            strKasarDRCR = Value
        End Set
    End Property

    Public Property CompanyMAH() As String
        Get
            Return pbstrCompany
        End Get
        Set(ByVal Value As String)
            pbstrCompany = Value
        End Set
    End Property

    Public Property EX_GpNo() As String
        Get
            Return strEx_GpNo
        End Get
        Set(ByVal Value As String)
            strEx_GpNo = Value
        End Set
    End Property

    Public Property EX_Basic() As Double
        Get
            Return dblEx_Basic
        End Get
        Set(ByVal Value As Double)
            dblEx_Basic = Value
        End Set
    End Property

    Public Property Ex_BedPerc() As Double
        Get
            Return dblEx_BedPerc
        End Get
        Set(ByVal Value As Double)
            dblEx_BedPerc = Value
        End Set
    End Property

    Public Property Ex_Bed() As Double
        Get
            Return dblEx_Bed
        End Get
        Set(ByVal Value As Double)
            dblEx_Bed = Value
        End Set
    End Property

    Public Property Ex_CessPerc() As Double
        Get
            Return dblEx_CessPerc
        End Get
        Set(ByVal Value As Double)
            dblEx_CessPerc = Value
        End Set
    End Property

    Public Property Ex_Cess() As Double
        Get
            Return dblEx_Cess
        End Get
        Set(ByVal Value As Double)
            dblEx_Cess = Value
        End Set
    End Property

    Public Property Ex_HseCessPerc() As Double
        Get
            Return dblEx_HseCessPerc
        End Get
        Set(ByVal Value As Double)
            dblEx_HseCessPerc = Value
        End Set
    End Property

    Public Property EX_HseCess() As Double
        Get
            Return dblEX_HseCess
        End Get
        Set(ByVal Value As Double)
            dblEX_HseCess = Value
        End Set
    End Property

    Public Property Ex_OthDuty() As Double
        Get
            Return dblEx_OthDuty
        End Get
        Set(ByVal Value As Double)
            dblEx_OthDuty = Value
        End Set
    End Property

    Public Property Ex_Particulars() As String
        Get
            Return strEx_Particulars
        End Get
        Set(ByVal Value As String)
            strEx_Particulars = Value
        End Set
    End Property

    Public Property Ex_CHSHNo() As String
        Get
            Return strEx_CHSHNo
        End Get
        Set(ByVal Value As String)
            strEx_CHSHNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns every table the combo data-source procedure yields for the logged-in company ID and
    ''' intDocID, or Nothing on any failure. Both values are concatenated as plain numbers, so no
    ''' quoting is involved.
    ''' </summary>
    Public Function fngetDataSourceForCombo() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_GetAllDataSourceforCombo " & intLoggedCompanyID & "," & intDocID
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ' Function Added in ver 2.1

    Public Function fngetDispThrough() As String
        ' Returns the single value the procedure gives for the account name in strACName and the
        ' logged-in company, or "" on an error. A procedure with no row yields Nothing rather than
        ' "".
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Usp_getDispThrou '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
            Return SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return ""
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Returns the grid tables for the company, intDocID, the date range and strCriteria, or
    ''' Nothing on any failure.
    ''' </summary>
    Public Function fngetDataSourceForSaleExpPurGrid() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Dates are sent as quoted dd-MMM-yyyy text whose month abbreviation comes from the
            ' invariant culture, so the server can always parse that month name. The start and
            ' end dates use dtpSdate and dtpEDate, not the BillSDate and BillEDate properties.
            strSql = "Usp_GetSaleExpPurGrid " & intLoggedCompanyID & "," & intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Returns the first table of GST details for the account in strACName and the logged-in
    ''' company. Any failure, including a result with no tables where Tables(0) raises, is caught
    ''' and returns Nothing.
    ''' </summary>
    Public Function fnGetGSTDetailsOfParty() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_GetGSTDetailsForParty " & "'" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function


    Public Function fngetDataSourceOnLoad() As DataSet
        Try
            ' In a single-line If, every statement after Then belongs to the Then branch,
            ' including the one after the colon, so conn.Open runs only when conn was closed.
            ' Moving conn.Open to its own line would call Open on an already open connection.
            If conn.State = ConnectionState.Closed Then fnAttachConnection(DataBaseType.User, False) : conn.Open()
            ' Sends the view name in strView as quoted text, then the company ID and intDocID, and
            ' returns every table, or Nothing on failure.
            strSql = "USP_GetDataForAllObjOnLoad " & "'" & Replace(strView, "'", "''") & "'" & "," & intLoggedCompanyID & "," & intDocID
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Property BillSDate() As DateTime
        Get
            Return dtpBillSDate
        End Get
        Set(ByVal Value As DateTime)
            dtpBillSDate = Value
        End Set
    End Property

    ''' <summary>
    ''' BillEDate supplies the end date that fnGetSuggestedBillStartDate sends as an unquoted
    ''' yyyyMMdd number.
    ''' </summary>
    Public Property BillEDate() As DateTime
        Get
            Return dtpBillEDate
        End Get
        Set(ByVal Value As DateTime)
            dtpBillEDate = Value
        End Set
    End Property

    Public Property Rate() As Double
        Get
            Return dblRate
        End Get
        Set(ByVal Value As Double)
            dblRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the sales detail tables for the transaction number in strTransNo and the logged-in
    ''' company, or Nothing on any failure. As in fngetDataSourceOnLoad, attach and Open both sit in
    ''' the Then branch.
    ''' </summary>
    Public Function fnGetSalesDetails() As DataSet
        Dim dt As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then fnAttachConnection(DataBaseType.User, False) : conn.Open()

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_GetSalesDtls " & "'" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & "")
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns the first table of cash-paid transaction numbers for strTransNo, the logged-in
    ''' company and intDocID. Any failure, including a result without tables, returns Nothing.
    ''' </summary>
    Public Function fnGetCashTransNo() As DataTable
        Dim dt As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then fnAttachConnection(DataBaseType.User, False) : conn.Open()

            strSql = "USP_GetCashPaidTransNo '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & "," & intDocID
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the first table of the suggested bill start date lookup, or Nothing on failure. The
    ''' call sends strACName quoted, BillEDate as an unquoted yyyyMMdd number and the company ID
    ''' last; an end date on day 31 of month 12 goes as yyyy1231.
    ''' </summary>
    Public Function fnGetSuggestedBillStartDate() As DataTable
        Dim Sql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()

            End If
            Sql = "Execute Usp_GetSuggestedBillStartDate '" & Replace(strACName, "'", "''") & "'," & Format(dtpBillEDate, "yyyyMMdd") & "," & intLoggedCompanyID
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, Sql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    'Changes happend in Ver 22.130
    Public Function fnGetBillNoForBillingForLorlafenFa() As String
        Dim Sql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Asks the procedure for a bill number, sending intDocID, the logged-in company and
            ' the text form of blnMemo. On failure the result starts with "Error:- ", as in
            ' fnIsDuplicateDocumentTitle, so callers must check that prefix before using the value
            ' as a bill number.
            Sql = "Execute  Usp_GenerateBillNoForROHITFA " & intDocID & "," & intLoggedCompanyID & "," & blnMemo
            Return SqlHelper.ExecuteScalar(conn, CommandType.Text, Sql)
        Catch ex As Exception
            Return "Error:- " & ex.ToString
        Finally
            conn.Close()
        End Try

    End Function
    'Changes happend in Ver 22.138
    Public Property RNetAmt() As Double
        Get
            Return dblRNetAmt
        End Get
        Set(ByVal Value As Double)
            dblRNetAmt = Value
        End Set
    End Property

    Public Property RServTax() As Double
        Get
            Return dblRServTax
        End Get
        Set(ByVal Value As Double)
            dblRServTax = Value
        End Set
    End Property

    Public Property RCess() As Double
        Get
            Return dblRCess
        End Get
        Set(ByVal Value As Double)
            dblRCess = Value
        End Set
    End Property

    Public Property RKKCess() As Double
        Get
            Return dblRKKCess
        End Get
        Set(ByVal Value As Double)
            dblRKKCess = Value
        End Set
    End Property

    Public Property ProfNetAmt() As Double
        Get
            Return dblProfNetAmt
        End Get
        Set(ByVal Value As Double)
            dblProfNetAmt = Value
        End Set
    End Property

    Public Property ProfServTax() As Double
        Get
            Return dblProfServTax
        End Get
        Set(ByVal Value As Double)
            dblProfServTax = Value
        End Set
    End Property

    Public Property ProfCess() As Double
        Get
            Return dblProfCess
        End Get
        Set(ByVal Value As Double)
            dblProfCess = Value
        End Set
    End Property

    Public Property ProfKKCess() As Double
        Get
            Return dblProfKKCess
        End Get
        Set(ByVal Value As Double)
            dblProfKKCess = Value
        End Set
    End Property

    Public Property ChqNo() As String
        Get
            Return strChqNo
        End Get
        Set(ByVal Value As String)
            strChqNo = Value
        End Set
    End Property

    'Changes happend in Ver 22.196
    Public Property RegularBill() As Boolean
        Get
            Return blnRegularBill
        End Get
        Set(ByVal Value As Boolean)
            blnRegularBill = Value
        End Set
    End Property

End Class
