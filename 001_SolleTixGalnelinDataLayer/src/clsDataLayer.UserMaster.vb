' Handles user-master data: report, type and user lookups through stored procedures, plus saving
' and editing a user together with per-menu access rights, mapping entries and signature texts.
' Callers set the properties first, because every method reads the class's shared fields (strName,
' strRole, strUserMasterId, dtUserAccess, arrCom, the signature texts) rather than taking
' arguments. Every method opens the shared conn through fnAttachConnection(DataBaseType.User,
' False) when it is closed, and closes it in Finally, even if the caller had opened it. Exceptions
' are caught. Lookups then return Nothing, and the delete, save and edit methods return False.
Imports libDAAB
Imports libDAAB.SqlHelper
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports libMessages.clsDlMessages
Imports ZXing

Partial Public Class clsDataLayer

#Region " Declare"

    'UserMaster

    'ReportMaster


#End Region


    ''' <summary>
    ''' Runs USP_DeleteDateRangeTypeWise for the current strType. Returns True when the call
    ''' completes and False on any exception, and does not report how many rows were affected.
    ''' </summary>
    Public Function fnDeleteByType() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Doubling single quotes keeps the value inside the SQL literal, so a type of O'X is
            ' sent as 'O''X'.
            strSql = "Execute USP_DeleteDateRangeTypeWise '" & Replace(strType, "'", "''") & "'"
            ExecuteNonQuery(conn, CommandType.Text, strSql)
            Return True
        Catch ex As Exception

            Return False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the first table of USP_GetType. On any failure, including a result with no tables,
    ''' it returns Nothing instead of an empty table.
    ''' </summary>
    Public Function fnGetType() As DataTable
        Dim ds As New DataSet
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_GetType"
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Report key that fngetReportDetails passes to Ups_Get_ReportDetails.
    ''' </summary>
    Public Property ReportName() As String
        Get
            Return strReportName
        End Get
        Set(ByVal Value As String)
            strReportName = Value
        End Set
    End Property
    Public Property PageName() As String
        Get
            Return strPageName
        End Get
        Set(ByVal Value As String)
            strPageName = Value
        End Set
    End Property

    Public Property Size() As String
        Get
            Return strSize
        End Get
        Set(ByVal Value As String)
            strSize = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing in three cases: a null dataset, an empty first table, or an exception.
    ''' Otherwise it returns the first table. The early Return statements inside Try still run
    ''' Finally, so the connection is closed on every path.
    ''' </summary>
    Public Function fngetReportDetails() As DataTable
        Dim ds As New DataSet

        Try

            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String = ""
            strQuery = "Execute Ups_Get_ReportDetails '" & Replace(strReportName, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)

            If ds Is Nothing Then
                Return Nothing
            End If
            If ds.Tables(0).Rows.Count = 0 Then
                Return Nothing
            End If
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try

        If ds Is Nothing Then
            Return Nothing
        End If
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Sent as 1 or 0 in the save and edit statements through IIf.
    ''' </summary>
    Public Property SSL() As Boolean
        Get
            Return blnIsSSL
        End Get
        Set(ByVal Value As Boolean)
            blnIsSSL = Value
        End Set
    End Property
    ''' <summary>
    ''' Key of an existing user. It is read by fnGetUserAccess, fnCheckDuplicateUserInEdit and
    ''' fnEditUserMaster. It is always sent as a quoted string, even where it is numeric.
    ''' </summary>
    Public Property UserMasterId() As String
        Get
            Return strUserMasterId
        End Get
        Set(ByVal value As String)
            strUserMasterId = value

        End Set
    End Property

    Public Property Designation() As String
        Get
            Return strDesignation

        End Get
        Set(ByVal value As String)
            strDesignation = value
        End Set
    End Property

    Public Property Role() As String
        Get
            Return strRole
        End Get
        Set(ByVal value As String)
            strRole = value
        End Set
    End Property

    ''' <summary>
    ''' A value left at the Date default (Date.MinValue) means no expiry. Save and edit then send
    ''' "0" instead of a formatted date.
    ''' </summary>
    Public Property Expiry() As Date
        Get
            Return dateExpiry
        End Get
        Set(ByVal value As Date)
            dateExpiry = value
        End Set
    End Property

    ''' <summary>
    ''' Backs blnExpiry, which save and edit send as 1 or 0 straight after the role.
    ''' </summary>
    Public Property Suspen() As Boolean
        Get
            Return blnExpiry
        End Get
        Set(ByVal value As Boolean)
            blnExpiry = value

        End Set
    End Property
    ''' <summary>
    ''' Rows must carry the columns access, For_Add, For_Edit, For_Delete, For_Report, Menu_Id and
    ''' Menu_GrpId. Save and edit read it only when the role is not "A".
    ''' </summary>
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
        Set(ByVal value As String)
            stremailpass = value
        End Set
    End Property

    ''' <summary>
    ''' Each element becomes one Usp_SaveInUserMapping row. It must be a non-null array whenever the
    ''' role is not "A", because .Length is read without a check.
    ''' </summary>
    Public Property _ArrCom() As String()
        Get
            Return arrCom
        End Get
        Set(ByVal value As String())
            arrCom = value
        End Set
    End Property


    ''' <summary>
    ''' SignText1 to SignText10 and SignTextImg are passed by position to Usp_InsertSignatureText.
    ''' The order is texts 1 to 5, the image value, the user id, then texts 6 to 10, so their order
    ''' in the statement must not change.
    ''' </summary>
    Public Property SignText1() As String

        Get
            Return strSignText1
        End Get
        Set(ByVal value As String)
            strSignText1 = value
        End Set
    End Property


    Public Property SignText2() As String

        Get
            Return strSignText2
        End Get
        Set(ByVal value As String)
            strSignText2 = value
        End Set
    End Property

    Public Property SignText3() As String
        Get
            Return strSignText3
        End Get
        Set(ByVal Value As String)
            strSignText3 = Value
        End Set
    End Property

    Public Property SignText4() As String
        Get
            Return strSignText4
        End Get
        Set(ByVal value As String)
            strSignText4 = value
        End Set
    End Property

    Public Property SignText5() As String
        Get
            Return strSignText5
        End Get
        Set(ByVal value As String)
            strSignText5 = value
        End Set
    End Property
    Public Property SignTextImg() As String
        Get
            Return strSignTextImg
        End Get
        Set(ByVal value As String)
            strSignTextImg = value
        End Set
    End Property

    Public Property SignText6() As String
        Get
            Return strSignText6
        End Get
        Set(ByVal Value As String)
            strSignText6 = Value
        End Set
    End Property

    Public Property SignText7() As String
        Get
            Return strSignText7
        End Get
        Set(ByVal Value As String)
            strSignText7 = Value
        End Set
    End Property

    Public Property SignText8() As String
        Get
            Return strSignText8
        End Get
        Set(ByVal Value As String)
            strSignText8 = Value
        End Set
    End Property
    Public Property SignText9() As String
        Get
            Return strSignText9
        End Get
        Set(ByVal Value As String)
            strSignText9 = Value
        End Set
    End Property
    Public Property SignText10() As String
        Get
            Return strSignText10

        End Get
        Set(ByVal Value As String)
            strSignText10 = Value
        End Set
    End Property

    'ALPS-309 start

    Public Function fnGetUserDetails() As DataSet
        Try

            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetUserList "

            ' Returns the whole DataSet, unlike the other lookups. Finally closes the connection
            ' only after ExecuteDataset has filled it, so the caller gets data that no longer
            ' needs the connection.
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing

        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first table of Usp_GetModuleList, or Nothing on error.
    ''' </summary>
    Public Function fnFillModuleList() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute  Usp_GetModuleList"

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the stored access rows for strUserMasterId. The columns it returns are not shown here.
    ''' </summary>
    Public Function fnGetUserAccess() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute  Usp_GetUserAccess '" & Replace(strUserMasterId, "'", "''") & "'"

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up strName through Usp_CheckDuplicateUser. The caller judges a duplicate from the rows
    ''' returned, and Nothing means the check itself failed.
    ''' </summary>
    Public Function fnCheckDuplicateUser() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute  Usp_CheckDuplicateUser '" & Replace(strName, "'", "''") & "' "

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Inserts a new user, then writes access rights, mapping and signature texts. All of this runs
    ''' in one transaction, so a failure at any step leaves none of it stored.
    ''' </summary>
    Public Function fnSaveUserMaster() As Boolean
        ' Never assigned, so it holds Date.MinValue and serves only as the "no expiry set"
        ' comparison value.
        Dim strTime As Date

        Dim trans As SqlTransaction
        Try
            Dim intUserId As Integer
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Every later command passes trans, so all of them commit or roll back together on
            ' this connection.
            trans = conn.BeginTransaction("UserMaster")
            ' Defaults to "0". When an expiry is set, Format gives eight digits in yyyyMMdd order
            ' followed by a space.
            Dim _strDate As Object = "0"

            If dateExpiry <> strTime Then


                _strDate = Format((dateExpiry), "yyyyMMdd ")

            End If


            ' The parameter order must match Usp_InserttblUserMaster: name, designation, password,
            ' user id, role, the blnExpiry flag, date, email, SMTP, the SSL flag, email password,
            ' reminder user, then mobile number.
            strSql = "Execute  Usp_InserttblUserMaster  '" & Replace(strName, "'", "''") & "','" & Replace(strDesignation, "'", "''") & "','" & Replace(strpassword, "'", "''") & "','" & Replace(strUserID, "'", "''") & "','" & Replace(strRole, "'", "''") & "'," & IIf(blnExpiry = True, 1, 0) & ",'" & Replace(_strDate, "'", "''") & "','" & Replace(stremailid, "'", "''") & "','" & Replace(strSmtp, "'", "''") & "'," & IIf(blnIsSSL = True, 1, 0) & ",'" & Replace(stremailpass, "'", "''") & "','" & Replace(strReminderUser, "'", "''") & "'"
            strSql = strSql + ",'" & Replace(strUserMobNo, "'", "''") & "'"
            'ALPS-394 start
            If strProjectDesignation = "" Then
                ' An empty project designation is sent as SQL null instead of ''. The rate is
                ' always formatted by fnSqlNumber.
                strSql = strSql + ",null," & fnSqlNumber(dblRatePerHour)
            Else
                strSql = strSql + ",'" & Replace(strProjectDesignation, "'", "''") & "'," & fnSqlNumber(dblRatePerHour)
            End If
            'end 394
            intUserId = SqlHelper.ExecuteScalar(trans, CommandType.Text, strSql)

            ' intUserId is the scalar that the insert procedure returns and is used as the new
            ' user's key below. Role "A" clears access rows instead of saving per-menu rights.
            If strRole = "A" Then
                strSql = "Execute Usp_DeleteUserAccess '" & CStr(intUserId) & "'"
                SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql)
            Else
                Dim intCountAccess As Integer
                For intCountAccess = 0 To dtUserAccess.Rows.Count - 1
                    With dtUserAccess.Rows(intCountAccess)
                        ' A row with all five flags false is skipped, so only menus with some
                        ' right get a stored row. Or does not short-circuit, so every flag column
                        ' is read and compared.
                        If .Item("access") = True Or .Item("For_Add") = True Or .Item("For_Edit") Or .Item("For_Delete") Or .Item("For_Report") = True Then


                            ' Unlike the other statements, access rows go through SqlParameters.
                            ' The flags are passed as Convert.ToString of the cell, for example
                            ' "True" or "False".
                            strSql = "Execute Usp_SaveUserAccess @UserId, @MenuId, @MenuGrpId, @ForAdd, @ForEdit, @ForDelete, @ForReport"

                            Call SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql, _
                                New SqlParameter("@UserId", CStr(intUserId)), _
                                New SqlParameter("@MenuId", Convert.ToString(.Item("Menu_Id"))), _
                                New SqlParameter("@MenuGrpId", Convert.ToString(.Item("Menu_GrpId"))), _
                                New SqlParameter("@ForAdd", Convert.ToString(.Item("For_Add"))), _
                                New SqlParameter("@ForEdit", Convert.ToString(.Item("For_Edit"))), _
                                New SqlParameter("@ForDelete", Convert.ToString(.Item("For_Delete"))), _
                                New SqlParameter("@ForReport", Convert.ToString(.Item("For_Report"))))
                        End If

                    End With
                Next


            End If

            ' The old mapping is deleted before each arrCom entry is inserted, so the array
            ' replaces the stored mapping. An empty array leaves none.
            If strRole <> "A" Then
                Dim L As Integer
                strSql = "Execute Usp_DeleteUserMapping '" & CStr(intUserId) & "' "
                Call SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql)
                For L = 0 To arrCom.Length - 1
                    Dim str As String = arrCom(L)
                    strSql = "Execute Usp_SaveInUserMapping '" & CStr(intUserId) & "' , '" & Replace(str, "'", "''") & "'"
                    Call SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql)
                Next
            End If
            ' Signature texts are written on every save, whatever the role, keyed by the new
            ' intUserId.
            strSql = "Execute Usp_InsertSignatureText '"
            strSql = strSql & Replace(strSignText1, "'", "''") & "','" & Replace(strSignText2, "'", "''") & "','"
            strSql = strSql & Replace(strSignText3, "'", "''") & "','" & Replace(strSignText4, "'", "''") & "','"
            strSql = strSql & Replace(strSignText5, "'", "''") & "','"
            strSql = strSql & Replace(strSignTextImg, "'", "''") & "','" & CStr(intUserId) & "'"
            strSql = strSql & ",'" & Replace(strSignText6, "'", "''") & "','" & Replace(strSignText7, "'", "''") & "','"
            strSql = strSql & Replace(strSignText8, "'", "''") & "','" & Replace(strSignText9, "'", "''") & "','"
            strSql = strSql & Replace(strSignText10, "'", "''") & "'"
            Call SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql)
            ' Commit runs only after every statement has succeeded. Any exception skips it and
            ' reaches the rollback.
            trans.Commit()

            Return True
        Catch ex As Exception
            ' strSql holds the last statement built, which identifies the step that failed.
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveUserMaster")

            ' trans is Nothing when opening the connection or beginning the transaction failed, so
            ' there is nothing to roll back.
            If trans IsNot Nothing Then
                trans.Rollback()
            End If
            Return False

        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends both strName and strUserMasterId to Usp_CheckDuplicateUserInEdit. It returns Nothing
    ''' on error.
    ''' </summary>
    Public Function fnCheckDuplicateUserInEdit() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute  Usp_CheckDuplicateUserInEdit '" & Replace(strName, "'", "''") & "', '" & Replace(strUserMasterId, "'", "''") & "' "

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates an existing user keyed by strUserMasterId, in the same sequence and transaction
    ''' pattern as fnSaveUserMaster. The update returns no key, so ExecuteNonQuery is used.
    ''' </summary>
    Public Function fnEditUserMaster() As Boolean

        Dim strTime As Date
        Dim trans As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trans = conn.BeginTransaction("UserMaster")

            Dim _strDate As Object = "0"

            If dateExpiry <> strTime Then

                ' Same rule as in save: the default Date gives "0", otherwise yyyyMMdd with a
                ' trailing space.
                _strDate = Format((dateExpiry), "yyyyMMdd ")

            End If


            ' Carries the same arguments as the insert, with strUserMasterId first. _strDate is
            ' either "0" or digits followed by a space.
            strSql = "Execute  Usp_UpdatetblUserMaster  '" & Replace(strUserMasterId, "'", "''") & "','" & Replace(strName, "'", "''") & "','" & Replace(strDesignation, "'", "''") & "','" & Replace(strpassword, "'", "''") & "','" & Replace(strUserID, "'", "''") & "','" & Replace(strRole, "'", "''") & "'," & IIf(blnExpiry = True, 1, 0) & ",'" & _strDate & "','" & Replace(stremailid, "'", "''") & "','" & Replace(strSmtp, "'", "''") & "'," & IIf(blnIsSSL = True, 1, 0) & ",'" & Replace(stremailpass, "'", "''") & "','" & Replace(strReminderUser, "'", "''") & "'"
            strSql = strSql + ",'" & Replace(strUserMobNo, "'", "''") & "'"
            'ALPS-394 start
            If strProjectDesignation = "" Then
                strSql = strSql + ",null," & fnSqlNumber(dblRatePerHour)
            Else
                strSql = strSql + ",'" & Replace(strProjectDesignation, "'", "''") & "'," & fnSqlNumber(dblRatePerHour)
            End If
            'end 394
            Call SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql)

            ' Role "A" removes the user's access rows instead of rewriting them.
            If strRole = "A" Then

                strSql = "Execute Usp_DeleteUserAccess '" & Replace(strUserMasterId, "'", "''") & "'"
                Call SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql)

            Else
                Dim intCountAccess As Integer
                ' Unlike save, every row is sent, including rows with no rights. Rows are not
                ' deleted first, so replacing old values is left to Usp_SaveUserAccess.
                For intCountAccess = 0 To dtUserAccess.Rows.Count - 1
                    With dtUserAccess.Rows(intCountAccess)

                        strSql = "Execute Usp_SaveUserAccess @UserId, @MenuId, @MenuGrpId, @ForAdd, @ForEdit, @ForDelete, @ForReport"
                        Call SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql, _
                            New SqlParameter("@UserId", CStr(strUserMasterId)), _
                            New SqlParameter("@MenuId", Convert.ToString(.Item("Menu_Id"))), _
                            New SqlParameter("@MenuGrpId", Convert.ToString(.Item("Menu_GrpId"))), _
                            New SqlParameter("@ForAdd", CStr(IIf(.Item("For_Add") = True, 1, 0))), _
                            New SqlParameter("@ForEdit", CStr(IIf(.Item("For_Edit") = True, 1, 0))), _
                            New SqlParameter("@ForDelete", CStr(IIf(.Item("For_Delete") = True, 1, 0))), _
                            New SqlParameter("@ForReport", CStr(IIf(.Item("For_Report") = True, 1, 0))))

                    End With


                Next

            End If
            ' Deletes the existing mapping and then reinserts one row per arrCom entry, so the
            ' array becomes the full new list.
            If strRole <> "A" Then
                Dim L As Integer
                strSql = "Execute Usp_DeleteUserMapping '" & Replace(strUserMasterId, "'", "''") & "' "
                Call SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql)
                For L = 0 To arrCom.Length - 1
                    Dim str As String = arrCom(L)
                    strSql = "Execute Usp_SaveInUserMapping '" & Replace(strUserMasterId, "'", "''") & "' , '" & Replace(str, "'", "''") & "'"
                    Call SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql)
                Next
            End If
            ' The same positional signature call as in save, keyed by strUserMasterId instead of a
            ' new id.
            strSql = "Execute Usp_InsertSignatureText '"
            strSql = strSql & Replace(strSignText1, "'", "''") & "','" & Replace(strSignText2, "'", "''") & "','"
            strSql = strSql & Replace(strSignText3, "'", "''") & "','" & Replace(strSignText4, "'", "''") & "','"
            strSql = strSql & Replace(strSignText5, "'", "''") & "','"
            strSql = strSql & Replace(strSignTextImg, "'", "''") & "','" & Replace(strUserMasterId, "'", "''") & "'"
            strSql = strSql & ",'" & Replace(strSignText6, "'", "''") & "','" & Replace(strSignText7, "'", "''") & "','"
            strSql = strSql & Replace(strSignText8, "'", "''") & "','" & Replace(strSignText9, "'", "''") & "','"
            strSql = strSql & Replace(strSignText10, "'", "''") & "'"
            Call SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql)

            ' Reached only when every statement above succeeded. Any exception skips it and
            ' reaches the rollback below.
            trans.Commit()

            Return True
        Catch ex As Exception


            ' Logs the failing statement before rolling back, so the error record shows which step
            ' broke.
            FnLogDlError(ex, strSql, "clsDataLayer.fnEditUserMaster")
            If trans IsNot Nothing Then
                trans.Rollback()
            End If
            Return False
        Finally
            ' Runs after either the commit or the rollback, so the connection is released on every
            ' path.
            conn.Close()
        End Try

    End Function



End Class
