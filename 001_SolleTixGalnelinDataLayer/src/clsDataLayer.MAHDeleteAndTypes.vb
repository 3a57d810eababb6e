' Adds data-access methods to clsDataLayer that run SQL Server stored procedures through SqlHelper
' on the class's shared conn field. They return DataSets, DataTables, scalars or success flags,
' and the simple properties here store values that some of the queries read. Every method follows
' the same order: attach and open conn if it is closed, build the command from fields such as
' strTransNo, strACName, strType and intLoggedCompanyID, execute it, then close conn in Finally.
' Callers must therefore set those fields before calling, and they always get a closed connection
' back. Failures are swallowed: data readers return Nothing, Boolean methods return False, the
' order number comes back as 0, and the duplicate-parameter check returns error text. The only
' chained call is in the transaction delete, which runs the aging delete after the first delete
' succeeds.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data
Imports libDAAB

Imports System.Data.OleDb
Imports System.Math
Imports libMessages
Partial Public Class clsDataLayer

    ''' <summary>
    ''' Returns the result sets of Usp_GetCrDays for the account name held in Ac_Name and the logged
    ''' company. When an exception occurs, no Return runs after the Catch, so the function falls off
    ''' its end and returns Nothing rather than a partial DataSet.
    ''' </summary>
    Public Function fnGetCrDays() As DataSet


        Dim dsGetCrDays As New DataSet
        Try
            ' Attaches the user database and opens the connection only when it is closed. An
            ' already open connection is used as it is, so a caller that leaves conn open shares
            ' it with this method.
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strGetCrDays As String = ""
            ' Single quotes in the name are doubled so the string literal stays closed. For
            ' example, a name A'B is sent as 'A''B'. The company id is appended without quotes as
            ' a number, giving text such as Execute Usp_GetCrDays 'A''B',3.
            strGetCrDays = "Execute Usp_GetCrDays '" & Replace(Ac_Name, "'", "''") & "'," & intLoggedCompanyID & ""
            dsGetCrDays = SqlHelper.ExecuteDataset(conn, CommandType.Text, strGetCrDays)
            Return dsGetCrDays
        Catch ex As Exception
            ' This only clears the local. The caller still receives Nothing, because the function
            ' ends without a Return.
            dsGetCrDays = Nothing
        Finally
            ' Runs on success and on failure, so the connection is closed before the caller reads
            ' the result. The DataSet is already filled and does not need the connection.
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Deletes the transaction named by strTransNo for the logged company, choosing the procedure
    ''' by strCompany. It reports success only when the procedure's ErrMsg is empty and the
    ''' follow-up aging delete also succeeds. The message is left in StrMsg, so callers can show why
    ''' a delete was refused.
    ''' </summary>
    Public Function fnDeleteEntryMAH() As Boolean

        Dim strGetCrDays As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Codes C and J share one procedure, and P uses another. Any other code leaves the
            ' command text empty. The execute call and the row read that follow are inside the
            ' Try, so any exception they raise returns False.
            If strCompany = "C" Or strCompany = "J" Then
                strGetCrDays = "Execute Usp_DeleteTrans '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            ElseIf strCompany = "P" Then
                strGetCrDays = "Execute Usp_DeleteTransOthers '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            End If

            Dim dsGetCrDays As DataSet
            dsGetCrDays = SqlHelper.ExecuteDataset(conn, CommandType.Text, strGetCrDays)
            ' Reads only the first row of the first table. A result with no table or no rows
            ' throws, and the Catch returns False.
            StrMsg = dsGetCrDays.Tables(0).Rows(0).Item("ErrMsg").ToString
            ' An empty ErrMsg counts as success, and so does a DBNull value, because
            ' DBNull.ToString gives an empty string. Any text at all means the procedure refused
            ' the delete, and the first delete's message stays in StrMsg.
            If StrMsg = "" Then
                fnDeleteEntryMAH = True
                ' Runs only after the transaction delete returned no message. It reuses the
                ' still-open connection and closes it in its own Finally, so the Close below finds
                ' it already closed. Its result becomes the return value, so True here means
                ' both deletes succeeded.
                fnDeleteEntryMAH = fnDeleteTransAgingMAH()
            Else
                fnDeleteEntryMAH = False
            End If
            ' Leaves with the value already assigned to the function name, and Finally still runs.
            Exit Function
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs usp_DelOS for strTransNo and the logged company. It returns True whenever the call
    ''' raises no exception. The returned rows are not inspected, so an error the procedure reports
    ''' as data still counts as success.
    ''' </summary>
    Public Function fnDeleteTransAgingMAH() As Boolean
        Dim strGetCrDays As String = ""
        Try
            ' When called from fnDeleteEntryMAH, the connection is still open, so this branch is
            ' skipped and the same connection is used.
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The procedure name is the first token of the batch, so SQL Server runs it without
            ' the Execute keyword that several other commands in this file include.
            strGetCrDays = "usp_DelOS '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            Dim dsGetCrDays As DataSet
            dsGetCrDays = SqlHelper.ExecuteDataset(conn, CommandType.Text, strGetCrDays)
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns every table that Usp_GetSalesDetails produces for strTransNo, or Nothing on error.
    ''' </summary>
    Public Function fnGetSalesDetailsForMAH() As DataSet

        Dim dtGetTrans As New DataTable

        Dim dsGetTrans As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strGetTrans As String = ""
            strGetTrans = "Usp_GetSalesDetails '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ""
            dsGetTrans = SqlHelper.ExecuteDataset(conn, CommandType.Text, strGetTrans)
            Return dsGetTrans
        Catch ex As Exception
            dsGetTrans = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns only the first table of Usp_GetAutoNarration for strACName, and any further result
    ''' sets are dropped. Tables(0) is read inside the Try, so a result with no table also ends in
    ''' Nothing.
    ''' </summary>
    Public Function fnGetAutoNarration() As DataTable

        Dim dtGetTrans As New DataTable

        Dim dsGetTrans As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strGetTrans As String = ""
            strGetTrans = "Usp_GetAutoNarration '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID & ""
            dtGetTrans = SqlHelper.ExecuteDataset(conn, CommandType.Text, strGetTrans).Tables(0)
            Return dtGetTrans
        Catch ex As Exception
            dtGetTrans = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Passes only the company id, so no account or transaction field of this object affects the
    ''' command.
    ''' </summary>
    Public Function fnGetAutoVehicleDispThrough() As DataSet

        Dim dtGetTrans As New DataTable

        Dim dsGetTrans As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strGetTrans As String = ""
            strGetTrans = "Usp_GetAutoVehicle_DispThrough " & intLoggedCompanyID & ""
            dsGetTrans = SqlHelper.ExecuteDataset(conn, CommandType.Text, strGetTrans)
            Return dsGetTrans
        Catch ex As Exception
            dsGetTrans = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Returns the first table of Usp_PrevTaxAc for strACName, or Nothing on error. The command is
    ''' written into the class field strSql rather than a local, so the text stays there after the
    ''' call until the next method that sets strSql replaces it.
    ''' </summary>
    Public Function fnGetPrevTaxAc() As DataTable
        Dim dtGetPrevTaxAc As New DataTable
        Dim dsGetPrevTaxAc As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_PrevTaxAc '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
            dtGetPrevTaxAc = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
            Return dtGetPrevTaxAc
        Catch ex As Exception
            dtGetPrevTaxAc = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    Property ParamAreaSFT() As Double
        Get
            Return dblAreaSFT
        End Get
        Set(ByVal dblAreaSFT As Double)
            ' The parameter has the same name as the field and hides it, so Me. is what stores the
            ' value into the field. Without Me., the value would be assigned to the parameter
            ' itself and the property would never change. The ReasonGroup, IsMain and DoWhate
            ' setters rely on the same rule.
            Me.dblAreaSFT = dblAreaSFT
        End Set
    End Property

    Property ReasonGroup() As String
        Get
            Return strReasonGroup
        End Get
        Set(ByVal strReasonGroup As String)
            Me.strReasonGroup = strReasonGroup
        End Set
    End Property

    Public Property ParamCHHeadNo As String
        Get
            Return strParamCHHeadNo
        End Get

        Set(ByVal value As String)
            strParamCHHeadNo = value
        End Set

    End Property

    Public Property ParamNameOfGoods As String
        Get
            Return strParamNameOfGoods
        End Get

        Set(ByVal value As String)
            strParamNameOfGoods = value
        End Set

    End Property

    Property IsMain() As Boolean
        Get
            Return blnIsMain
        End Get
        Set(ByVal blnIsMain As Boolean)
            Me.blnIsMain = blnIsMain
        End Set
    End Property

    Public Property OpStock As String
        Get
            Return strOpStock
        End Get

        Set(ByVal value As String)
            strOpStock = value
        End Set

    End Property

    Public Property ClStock As String
        Get
            Return strClStock
        End Get

        Set(ByVal value As String)
            strClStock = value
        End Set

    End Property

    Public Property StockInHand As String
        Get
            Return strStockInHand
        End Get

        Set(ByVal value As String)
            strStockInHand = value
        End Set

    End Property

    ''' <summary>
    ''' Runs Usp_GetTdsAc as a stored procedure with no parameters, so nothing from this object
    ''' reaches it, not even the company id. It returns the first table, or Nothing on error.
    ''' </summary>
    Public Function fnGetDataForTdsCombo() As DataTable
        Dim dt_For_Party_Existence As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dt_For_Party_Existence = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_GetTdsAc").Tables(0)
            Return dt_For_Party_Existence
        Catch ex As Exception
            dt_For_Party_Existence = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists the rows of UspSelectAllParameters with no argument. fnGetTypeDtlDL is the variant
    ''' that passes strType.
    ''' </summary>
    Public Function fnGetTypesDL() As DataTable
        Dim dtTypes As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtTypes = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "UspSelectAllParameters").Tables(0)
            Return dtTypes
        Catch ex As Exception
            dtTypes = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetTypeDtlDL() As DataTable
        Dim dtTypeDtl As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' strType is the only argument and is quoted with its single quotes doubled, so it
            ' must be set before the call.
            dtTypeDtl = SqlHelper.ExecuteDataset(conn, CommandType.Text, "UspSelectParameters '" & Replace(strType, "'", "''") & "'").Tables(0)
            Return dtTypeDtl
        Catch ex As Exception
            dtTypeDtl = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Shares its shape with the parameterless lookups that follow, down to fnGetOsDayMaster. The
    ''' procedure name is the whole command under CommandType.StoredProcedure, and only its first
    ''' table is returned, or Nothing when the call or the table read fails.
    ''' </summary>
    Public Function fnGetTypeDtlDLDG() As DataTable
        Dim dtDownTimeGroup As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtDownTimeGroup = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectDownTimeGroup").Tables(0)
            Return dtDownTimeGroup
        Catch ex As Exception
            dtDownTimeGroup = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the method above, with Usp_SelectDownTimeReason as the procedure.
    ''' </summary>
    Public Function fnGetTypeDtlDLDR() As DataTable
        Dim dtDownTimeReason As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtDownTimeReason = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectDownTimeReason").Tables(0)
            Return dtDownTimeReason
        Catch ex As Exception
            dtDownTimeReason = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    Public Function fnGetTypeDtlDLMC() As DataTable
        Dim dtMachine As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtMachine = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectMachine_Master").Tables(0)
            Return dtMachine
        Catch ex As Exception
            dtMachine = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Same pattern, with Usp_SelectTDSNature. No company or type filter is sent.
    ''' </summary>
    Public Function fnGetTypeDtlDLTN() As DataTable
        Dim dtTypeDtl As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtTypeDtl = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectTDSNature").Tables(0)
            Return dtTypeDtl
        Catch ex As Exception
            dtTypeDtl = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetTypeDtlDLIG() As DataTable
        Dim dtItemGroupMaster As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dtItemGroupMaster = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectItemGroupMaster").Tables(0)
            Return dtItemGroupMaster
        Catch ex As Exception
            dtItemGroupMaster = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern, with Usp_SelectNarrMaster.
    ''' </summary>
    Public Function fnGetTypeDtlDLNR() As DataTable
        Dim dtNameMaster As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dtNameMaster = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectNarrMaster").Tables(0)
            Return dtNameMaster
        Catch ex As Exception
            dtNameMaster = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    Public Function fnGetTypeDtlDLCC() As DataTable
        Dim dtCostCenterMaster As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtCostCenterMaster = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectCostCenterMaster").Tables(0)
            Return dtCostCenterMaster
        Catch ex As Exception
            dtCostCenterMaster = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Same pattern, with Usp_SelectItemUnitMaster.
    ''' </summary>
    Public Function fnGetTypeDtlDLUN() As DataTable
        Dim dtItemUnit As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtItemUnit = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectItemUnitMaster").Tables(0)
            Return dtItemUnit
        Catch ex As Exception
            dtItemUnit = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    Public Function fnGetTypeDtlDLCM() As DataTable
        Dim dtCurrencyMaster As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtCurrencyMaster = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectCurrencyMaster").Tables(0)
            Return dtCurrencyMaster
        Catch ex As Exception
            dtCurrencyMaster = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Unlike its neighbours, this returns the whole DataSet from Usp_SelectGodownMaster, so
    ''' callers must choose the table themselves.
    ''' </summary>
    Public Function fnGetTypeDtlDLGD() As DataSet
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ds = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectGodownMaster")
            Return ds
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike the parameterless lookups around it, this sends the company id inside
    ''' CommandType.Text and returns the whole DataSet. For company 5 the command is
    ''' Usp_SelectStockAc 5, and that text is left in the shared strSql field.
    ''' </summary>
    Public Function fnGetStockAc() As DataSet
        Dim Store_AcStock_Dt As New DataSet
        Dim dt_AcStock_Dt As New DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_SelectStockAc " & intLoggedCompanyID
            Store_AcStock_Dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return Store_AcStock_Dt
        Catch ex As Exception
            Store_AcStock_Dt = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Back to the parameterless pattern, with Usp_SelectSalesManMaster.
    ''' </summary>
    Public Function fnGetTypeDtlDLSL() As DataTable
        Dim dtSalesMan As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtSalesMan = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectSalesManMaster").Tables(0)
            Return dtSalesMan
        Catch ex As Exception
            dtSalesMan = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    Public Function fnGetTypeDtlDLIS() As DataTable
        Dim dtItemSubGroupMaster As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtItemSubGroupMaster = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectItemSubGroupMaster").Tables(0)
            Return dtItemSubGroupMaster
        Catch ex As Exception
            dtItemSubGroupMaster = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetTypeDtlDLCI() As DataTable
        Dim dtCityMaster As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtCityMaster = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectCityMaster").Tables(0)
            Return dtCityMaster
        Catch ex As Exception
            dtCityMaster = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    Public Function fnGetTypeDtlDLST() As DataTable
        Dim dtStateMaster As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtStateMaster = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectStateMaster").Tables(0)
            Return dtStateMaster
        Catch ex As Exception
            dtStateMaster = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    Public Function fnGetTypeDtlDLDO() As DataTable
        Dim dtItemDocMaster As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtItemDocMaster = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectDocMaster").Tables(0)
            Return dtItemDocMaster
        Catch ex As Exception
            dtItemDocMaster = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Same pattern, with Usp_SelectAreaMaster. The local's name does not match the data it holds.
    ''' </summary>
    Public Function fnGetTypeDtlDLAR() As DataTable
        Dim dtItemDocMaster As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtItemDocMaster = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectAreaMaster").Tables(0)
            Return dtItemDocMaster
        Catch ex As Exception
            dtItemDocMaster = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Last of the parameterless lookups. It returns the first table of Usp_SelectOsDayMaster, or
    ''' Nothing on error.
    ''' </summary>
    Public Function fnGetOsDayMaster() As DataTable
        Dim dtSubGroup As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            dtSubGroup = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "Usp_SelectOsDayMaster").Tables(0)
            Return dtSubGroup
        Catch ex As Exception
            dtSubGroup = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Sends intId, strName, strShortName, intOrderNo and strType to Usp_CallDuplicateParameter and
    ''' returns the procedure's scalar as a string. The three strings are quoted with their single
    ''' quotes doubled, and the two numbers go in without quotes.
    ''' </summary>
    Public Function fnIsDuplicateParameter() As String
        Dim str As String = ""

        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            str = "Execute Usp_CallDuplicateParameter " & intId & ", '" & Replace(strName, "'", "''") & "', '" & Replace(strShortName, "'", "''") & "', " & intOrderNo & ", '" & Replace(strType, "'", "''") & "'"
            ' With Option Strict Off, the Object returned by ExecuteScalar is converted to String
            ' implicitly. The conversion happens inside the Try, so a failure there also ends in
            ' the Catch.
            Return SqlHelper.ExecuteScalar(conn, CommandType.Text, str)
        Catch ex As Exception
            ' Errors come back as text beginning "Error:- " followed by the full exception, so a
            ' caller can only tell them from a real answer by that prefix.
            Return "Error:- " & ex.ToString
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Gets the next order number from Usp_GenerateOrderNo for the OrderNo column of
    ''' ItemGroup_Master. No field of this object is used, so the result does not depend on strType.
    ''' </summary>
    Public Function fnGetOrderNoforParameter() As Int32
        Dim str As String = ""

        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            str = "Execute  Usp_GenerateOrderNo 'ItemGroup_Master', 'OrderNo'"
            ' Under Option Strict Off, the scalar is converted to Int32 implicitly.
            Return SqlHelper.ExecuteScalar(conn, CommandType.Text, str)
        Catch ex As Exception
            ' Nothing converts to 0 for Int32, so an error returns 0, which a caller cannot tell
            ' apart from a generated 0.
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Supplies strDoWhat, which fnDuplicateHeading sends as the third argument of
    ''' USP_IsDuplicateUnit.
    ''' </summary>
    Public Property DoWhate() As String
        Get
            Return strDoWhat
        End Get
        Set(ByVal strDoWhat As String)
            Me.strDoWhat = strDoWhat
        End Set
    End Property

    ''' <summary>
    ''' Returns True when the name is free. USP_IsDuplicateUnit receives strName, strOrgName,
    ''' strDoWhat and strShortName, each with single quotes doubled, and returns a count.
    ''' </summary>
    Public Function fnDuplicateHeading() As Boolean
        Dim str As String
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            str = "Execute USP_IsDuplicateUnit      '" & Replace(strName, "'", "''") & "','" & Replace(strOrgName, "'", "''") & "', '" & Replace(strDoWhat, "'", "''") & "','" & Replace(strShortName, "'", "''") & "'"
            ' CInt turns the scalar into a number, and any value above zero counts as a duplicate.
            ' For example, a count of 3 returns False and a count of 0 returns True.
            If CInt(SqlHelper.ExecuteScalar(conn, CommandType.Text, str)) > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ' An error also returns False, the same answer as a duplicate, so a caller sees a
            ' failed check as a clash.
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    Public Property SalesAll As DataTable

        Get
            Return dtSalesAll
        End Get
        Set(value As DataTable)
            dtSalesAll = value
        End Set
    End Property

    ''' <summary>
    ''' Returns every table of Usp_getDebtors for the logged company, or Nothing when the call
    ''' fails.
    ''' </summary>
    Public Function fnGetAllDebtors() As DataSet

        Dim dsGetNarr As DataSet
        Dim strNarr As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strNarr = "Execute Usp_getDebtors  " & intLoggedCompanyID & ""
            dsGetNarr = SqlHelper.ExecuteDataset(conn, CommandType.Text, strNarr)
            Return dsGetNarr
        Catch ex As Exception
            dsGetNarr = Nothing
        Finally
            conn.Close()
        End Try
    End Function


End Class
