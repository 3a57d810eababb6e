' Wraps seven SQL Server stored procedures that add, change and remove capital gains rows, list or
' summarise them for a company and assessment year, and recalculate or delete a whole company
' year. Every method follows the same path. It opens the class-level conn through
' fnAttachConnection when conn is closed, builds a StoredProcedure SqlCommand, binds parameters,
' executes, and closes conn in Finally. Insert returns the new row ID through an output parameter,
' and update and delete take that ID as @CG_ID. Any failure reaches the caller as a new Exception
' whose message is an operation prefix followed by the original message.
Imports System.Data
Imports System.Data.SqlClient
Imports libDAAB
Imports libMessages

Partial Public Class clsDataLayer

#Region "Capital Gains - Insert, Update, Delete Operations"

    ''' <summary>
    ''' Insert Capital Gains record
    ''' </summary>
    Public Function fnInsertCapitalGains(
        ByVal intCoID As Integer,
        ByVal strAsstYear As String,
        ByVal strAssetType As String,
        ByVal strScripName As String,
        ByVal strISIN As String,
        Optional ByVal strSymbol As String = "",
        Optional ByVal strScripCode As String = "",
        Optional ByVal strScripType As String = "",
        Optional ByVal decQuantity As Decimal = 0,
        Optional ByVal dtBuyDate As Date = Nothing,
        Optional ByVal decBuyRate As Decimal = 0,
        Optional ByVal decBuyValue As Decimal = 0,
        Optional ByVal decBuyBrokerage As Decimal = 0,
        Optional ByVal decBuySTT As Decimal = 0,
        Optional ByVal decBuyOtherCharges As Decimal = 0,
        Optional ByVal dtSaleDate As Date = Nothing,
        Optional ByVal decSaleRate As Decimal = 0,
        Optional ByVal decSaleValue As Decimal = 0,
        Optional ByVal decSaleBrokerage As Decimal = 0,
        Optional ByVal decSaleSTT As Decimal = 0,
        Optional ByVal decSaleOtherCharges As Decimal = 0,
        Optional ByVal decFMV31Jan2018 As Decimal = 0,
        Optional ByVal strExemptionSection As String = "",
        Optional ByVal decExemptionAmount As Decimal = 0,
        Optional ByVal blnIsBonusShare As Boolean = False,
        Optional ByVal blnIsRightsShare As Boolean = False,
        Optional ByVal blnIsESOP As Boolean = False,
        Optional ByVal blnIsGiftInherited As Boolean = False,
        Optional ByVal decPreviousOwnerCost As Decimal = 0,
        Optional ByVal blnIsIntraDay As Boolean = False,
        Optional ByVal blnIsOffMarket As Boolean = False,
        Optional ByVal blnIsDTAAApplicable As Boolean = False,
        Optional ByVal strDTAACountry As String = "",
        Optional ByVal decDTAAAmount As Decimal = 0,
        Optional ByVal strBrokerName As String = "",
        Optional ByVal strDematAccount As String = "",
        Optional ByVal strContractNoteNo As String = "",
        Optional ByVal strSourceType As String = "MANUAL",
        Optional ByVal strImportBatchID As String = "",
        Optional ByVal strRemarks As String = "",
        Optional ByVal strCreatedBy As String = ""
    ) As Integer

        ' Stays 0 unless the procedure runs and its output parameter converts; because errors are
        ' rethrown, a caller never actually receives this 0.
        Dim intNewCG_ID As Integer = 0

        Dim cmd As SqlCommand

        Try
            ' Setup runs only when conn is closed. An already open conn is reused as is, and the
            ' Finally block still closes it at the end.
            If conn.State = ConnectionState.Closed Then
                Call Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The name is schema-qualified, and the parameter names below must match the
            ' procedure's declared parameters.
            cmd = New SqlCommand("brarevo.usp_IT_CG_Insert", conn)
            cmd.CommandType = CommandType.StoredProcedure

            ' AddWithValue infers each SQL type from the .NET value: String goes as NVarChar,
            ' Decimal as Decimal, Boolean as Bit and Date as DateTime.
            cmd.Parameters.AddWithValue("@Co_ID", intCoID)
            cmd.Parameters.AddWithValue("@Asst_Year", strAsstYear)
            ' An empty or Nothing asset type becomes "EQUITY_LISTED"; any other string is passed
            ' through unchanged.
            cmd.Parameters.AddWithValue("@Asset_Type", If(String.IsNullOrEmpty(strAssetType), "EQUITY_LISTED", strAssetType))
            ' Unlike the optional text fields below, scrip name and ISIN are sent as given and are
            ' not turned into NULL when empty.
            cmd.Parameters.AddWithValue("@Scrip_Name", strScripName)
            cmd.Parameters.AddWithValue("@ISIN", strISIN)
            ' Each optional text field uses the same rule: "" or Nothing is sent as DBNull, and
            ' any other value is sent as text. CType to Object gives both branches of If a common
            ' type.
            cmd.Parameters.AddWithValue("@Symbol", If(String.IsNullOrEmpty(strSymbol), DBNull.Value, CType(strSymbol, Object)))
            cmd.Parameters.AddWithValue("@Scrip_Code", If(String.IsNullOrEmpty(strScripCode), DBNull.Value, CType(strScripCode, Object)))
            cmd.Parameters.AddWithValue("@Scrip_Type", If(String.IsNullOrEmpty(strScripType), DBNull.Value, CType(strScripType, Object)))
            cmd.Parameters.AddWithValue("@Quantity", decQuantity)
            ' In VB, comparing a Date to Nothing tests for Date.MinValue, the default of the
            ' optional parameter, so an omitted buy date is stored as NULL.
            cmd.Parameters.AddWithValue("@Buy_Date", If(dtBuyDate = Nothing, DBNull.Value, CType(dtBuyDate, Object)))
            ' A rate of exactly 0 is sent as NULL. For example, decBuyRate = 0 gives NULL and
            ' 125.5 gives 125.5. The amount fields that follow keep 0 as 0.
            cmd.Parameters.AddWithValue("@Buy_Rate", If(decBuyRate = 0, DBNull.Value, CType(decBuyRate, Object)))
            cmd.Parameters.AddWithValue("@Buy_Value", decBuyValue)
            cmd.Parameters.AddWithValue("@Buy_Brokerage", decBuyBrokerage)
            cmd.Parameters.AddWithValue("@Buy_STT", decBuySTT)
            cmd.Parameters.AddWithValue("@Buy_Other_Charges", decBuyOtherCharges)
            ' Sale date and sale rate follow the same NULL rules as buy date and buy rate.
            cmd.Parameters.AddWithValue("@Sale_Date", If(dtSaleDate = Nothing, DBNull.Value, CType(dtSaleDate, Object)))
            cmd.Parameters.AddWithValue("@Sale_Rate", If(decSaleRate = 0, DBNull.Value, CType(decSaleRate, Object)))
            cmd.Parameters.AddWithValue("@Sale_Value", decSaleValue)
            cmd.Parameters.AddWithValue("@Sale_Brokerage", decSaleBrokerage)
            cmd.Parameters.AddWithValue("@Sale_STT", decSaleSTT)
            cmd.Parameters.AddWithValue("@Sale_Other_Charges", decSaleOtherCharges)
            cmd.Parameters.AddWithValue("@FMV_31Jan2018", decFMV31Jan2018)
            cmd.Parameters.AddWithValue("@Exemption_Section", If(String.IsNullOrEmpty(strExemptionSection), DBNull.Value, CType(strExemptionSection, Object)))
            cmd.Parameters.AddWithValue("@Exemption_Amount", decExemptionAmount)
            ' The flags always go as Bit values, and false is never turned into NULL.
            cmd.Parameters.AddWithValue("@Is_Bonus_Share", blnIsBonusShare)
            cmd.Parameters.AddWithValue("@Is_Rights_Share", blnIsRightsShare)
            cmd.Parameters.AddWithValue("@Is_ESOP", blnIsESOP)
            cmd.Parameters.AddWithValue("@Is_Gift_Inherited", blnIsGiftInherited)
            cmd.Parameters.AddWithValue("@Previous_Owner_Cost", decPreviousOwnerCost)
            cmd.Parameters.AddWithValue("@Is_Intra_Day", blnIsIntraDay)
            cmd.Parameters.AddWithValue("@Is_Off_Market", blnIsOffMarket)
            cmd.Parameters.AddWithValue("@Is_DTAA_Applicable", blnIsDTAAApplicable)
            cmd.Parameters.AddWithValue("@DTAA_Country", If(String.IsNullOrEmpty(strDTAACountry), DBNull.Value, CType(strDTAACountry, Object)))
            cmd.Parameters.AddWithValue("@DTAA_Amount", decDTAAAmount)
            cmd.Parameters.AddWithValue("@Broker_Name", If(String.IsNullOrEmpty(strBrokerName), DBNull.Value, CType(strBrokerName, Object)))
            cmd.Parameters.AddWithValue("@Demat_Account", If(String.IsNullOrEmpty(strDematAccount), DBNull.Value, CType(strDematAccount, Object)))
            cmd.Parameters.AddWithValue("@Contract_Note_No", If(String.IsNullOrEmpty(strContractNoteNo), DBNull.Value, CType(strContractNoteNo, Object)))
            ' Source type is not blanked: its default is "MANUAL", but an explicit "" is sent as
            ' an empty string.
            cmd.Parameters.AddWithValue("@Source_Type", strSourceType)
            cmd.Parameters.AddWithValue("@Import_Batch_ID", If(String.IsNullOrEmpty(strImportBatchID), DBNull.Value, CType(strImportBatchID, Object)))
            cmd.Parameters.AddWithValue("@Remarks", If(String.IsNullOrEmpty(strRemarks), DBNull.Value, CType(strRemarks, Object)))
            cmd.Parameters.AddWithValue("@Created_By", If(String.IsNullOrEmpty(strCreatedBy), DBNull.Value, CType(strCreatedBy, Object)))

            ' The ID of the new row comes back through this Int output parameter. It must be in
            ' the collection before ExecuteNonQuery, or the procedure's output has nowhere to
            ' land.
            Dim paramOutput As New SqlParameter("@NewCG_ID", SqlDbType.Int)
            paramOutput.Direction = ParameterDirection.Output
            cmd.Parameters.Add(paramOutput)

            cmd.ExecuteNonQuery()
            ' The output value is only readable after execution. If the procedure leaves it unset,
            ' Value is DBNull, the CType fails, and the failure is reported through the Catch
            ' below.
            intNewCG_ID = CType(paramOutput.Value, Integer)

        Catch ex As Exception
            ' Callers get a plain Exception carrying only the prefixed message text; the original
            ' exception object is not attached.
            Throw New Exception("Error inserting Capital Gains: " & ex.Message)
        Finally
            ' Runs on success and on failure, so conn is left closed after every call regardless
            ' of its state on entry.
            conn.Close()
        End Try

        ' The returned ID is the value callers pass as intCG_ID to update and delete.
        Return intNewCG_ID
    End Function

    ''' <summary>
    ''' Update Capital Gains record
    ''' </summary>
    Public Function fnUpdateCapitalGains(
        ByVal intCG_ID As Integer,
        ByVal strAssetType As String,
        ByVal strScripName As String,
        ByVal strISIN As String,
        Optional ByVal strSymbol As String = "",
        Optional ByVal strScripCode As String = "",
        Optional ByVal strScripType As String = "",
        Optional ByVal decQuantity As Decimal = 0,
        Optional ByVal dtBuyDate As Date = Nothing,
        Optional ByVal decBuyRate As Decimal = 0,
        Optional ByVal decBuyValue As Decimal = 0,
        Optional ByVal decBuyBrokerage As Decimal = 0,
        Optional ByVal decBuySTT As Decimal = 0,
        Optional ByVal decBuyOtherCharges As Decimal = 0,
        Optional ByVal dtSaleDate As Date = Nothing,
        Optional ByVal decSaleRate As Decimal = 0,
        Optional ByVal decSaleValue As Decimal = 0,
        Optional ByVal decSaleBrokerage As Decimal = 0,
        Optional ByVal decSaleSTT As Decimal = 0,
        Optional ByVal decSaleOtherCharges As Decimal = 0,
        Optional ByVal decFMV31Jan2018 As Decimal = 0,
        Optional ByVal strExemptionSection As String = "",
        Optional ByVal decExemptionAmount As Decimal = 0,
        Optional ByVal blnIsBonusShare As Boolean = False,
        Optional ByVal blnIsRightsShare As Boolean = False,
        Optional ByVal blnIsESOP As Boolean = False,
        Optional ByVal blnIsGiftInherited As Boolean = False,
        Optional ByVal decPreviousOwnerCost As Decimal = 0,
        Optional ByVal blnIsIntraDay As Boolean = False,
        Optional ByVal blnIsOffMarket As Boolean = False,
        Optional ByVal blnIsDTAAApplicable As Boolean = False,
        Optional ByVal strDTAACountry As String = "",
        Optional ByVal decDTAAAmount As Decimal = 0,
        Optional ByVal strBrokerName As String = "",
        Optional ByVal strDematAccount As String = "",
        Optional ByVal strContractNoteNo As String = "",
        Optional ByVal strRemarks As String = "",
        Optional ByVal strModifiedBy As String = ""
    ) As Boolean

        Dim cmd As SqlCommand

        Try
            If conn.State = ConnectionState.Closed Then
                Call Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Update addresses the row by @CG_ID alone. Assessment year, source type and import
            ' batch ID are not sent, so this method cannot change them.
            cmd = New SqlCommand("brarevo.usp_IT_CG_Update", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@CG_ID", intCG_ID)
            ' Defaulting and NULL rules for every field match the insert method, so a field
            ' omitted here is overwritten with its default or NULL rather than left unchanged.
            cmd.Parameters.AddWithValue("@Asset_Type", If(String.IsNullOrEmpty(strAssetType), "EQUITY_LISTED", strAssetType))
            cmd.Parameters.AddWithValue("@Scrip_Name", strScripName)
            cmd.Parameters.AddWithValue("@ISIN", strISIN)
            cmd.Parameters.AddWithValue("@Symbol", If(String.IsNullOrEmpty(strSymbol), DBNull.Value, CType(strSymbol, Object)))
            cmd.Parameters.AddWithValue("@Scrip_Code", If(String.IsNullOrEmpty(strScripCode), DBNull.Value, CType(strScripCode, Object)))
            cmd.Parameters.AddWithValue("@Scrip_Type", If(String.IsNullOrEmpty(strScripType), DBNull.Value, CType(strScripType, Object)))
            cmd.Parameters.AddWithValue("@Quantity", decQuantity)
            ' As in insert, an omitted date (Date.MinValue) and a zero rate are stored as NULL.
            cmd.Parameters.AddWithValue("@Buy_Date", If(dtBuyDate = Nothing, DBNull.Value, CType(dtBuyDate, Object)))
            cmd.Parameters.AddWithValue("@Buy_Rate", If(decBuyRate = 0, DBNull.Value, CType(decBuyRate, Object)))
            cmd.Parameters.AddWithValue("@Buy_Value", decBuyValue)
            cmd.Parameters.AddWithValue("@Buy_Brokerage", decBuyBrokerage)
            cmd.Parameters.AddWithValue("@Buy_STT", decBuySTT)
            cmd.Parameters.AddWithValue("@Buy_Other_Charges", decBuyOtherCharges)
            cmd.Parameters.AddWithValue("@Sale_Date", If(dtSaleDate = Nothing, DBNull.Value, CType(dtSaleDate, Object)))
            cmd.Parameters.AddWithValue("@Sale_Rate", If(decSaleRate = 0, DBNull.Value, CType(decSaleRate, Object)))
            cmd.Parameters.AddWithValue("@Sale_Value", decSaleValue)
            cmd.Parameters.AddWithValue("@Sale_Brokerage", decSaleBrokerage)
            cmd.Parameters.AddWithValue("@Sale_STT", decSaleSTT)
            cmd.Parameters.AddWithValue("@Sale_Other_Charges", decSaleOtherCharges)
            cmd.Parameters.AddWithValue("@FMV_31Jan2018", decFMV31Jan2018)
            cmd.Parameters.AddWithValue("@Exemption_Section", If(String.IsNullOrEmpty(strExemptionSection), DBNull.Value, CType(strExemptionSection, Object)))
            cmd.Parameters.AddWithValue("@Exemption_Amount", decExemptionAmount)
            cmd.Parameters.AddWithValue("@Is_Bonus_Share", blnIsBonusShare)
            cmd.Parameters.AddWithValue("@Is_Rights_Share", blnIsRightsShare)
            cmd.Parameters.AddWithValue("@Is_ESOP", blnIsESOP)
            cmd.Parameters.AddWithValue("@Is_Gift_Inherited", blnIsGiftInherited)
            cmd.Parameters.AddWithValue("@Previous_Owner_Cost", decPreviousOwnerCost)
            cmd.Parameters.AddWithValue("@Is_Intra_Day", blnIsIntraDay)
            cmd.Parameters.AddWithValue("@Is_Off_Market", blnIsOffMarket)
            cmd.Parameters.AddWithValue("@Is_DTAA_Applicable", blnIsDTAAApplicable)
            cmd.Parameters.AddWithValue("@DTAA_Country", If(String.IsNullOrEmpty(strDTAACountry), DBNull.Value, CType(strDTAACountry, Object)))
            cmd.Parameters.AddWithValue("@DTAA_Amount", decDTAAAmount)
            cmd.Parameters.AddWithValue("@Broker_Name", If(String.IsNullOrEmpty(strBrokerName), DBNull.Value, CType(strBrokerName, Object)))
            cmd.Parameters.AddWithValue("@Demat_Account", If(String.IsNullOrEmpty(strDematAccount), DBNull.Value, CType(strDematAccount, Object)))
            cmd.Parameters.AddWithValue("@Contract_Note_No", If(String.IsNullOrEmpty(strContractNoteNo), DBNull.Value, CType(strContractNoteNo, Object)))
            cmd.Parameters.AddWithValue("@Remarks", If(String.IsNullOrEmpty(strRemarks), DBNull.Value, CType(strRemarks, Object)))
            ' Modified_By takes the place of insert's Created_By and is NULL when empty.
            cmd.Parameters.AddWithValue("@Modified_By", If(String.IsNullOrEmpty(strModifiedBy), DBNull.Value, CType(strModifiedBy, Object)))

            cmd.ExecuteNonQuery()

            ' True means only that the procedure ran without raising an error; the affected row
            ' count is discarded, so an ID matching no row still gives True.
            Return True

        Catch ex As Exception
            Throw New Exception("Error updating Capital Gains: " & ex.Message)
        Finally
            ' The Finally block runs after the Return value is set and before it reaches the
            ' caller, closing conn on both paths.
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Delete Capital Gains record
    ''' </summary>
    Public Function fnDeleteCapitalGains(ByVal intCG_ID As Integer) As Boolean

        Dim cmd As SqlCommand

        Try
            If conn.State = ConnectionState.Closed Then
                Call Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Deletes one row by the ID produced by the insert method; fnDeleteAllCapitalGains
            ' removes rows by company and year instead.
            cmd = New SqlCommand("brarevo.usp_IT_CG_Delete", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@CG_ID", intCG_ID)

            cmd.ExecuteNonQuery()

            ' As with update, True is returned whether or not a row with this ID existed.
            Return True

        Catch ex As Exception
            ' The message prefix tells callers which operation failed, because every method
            ' rethrows the same plain Exception type.
            Throw New Exception("Error deleting Capital Gains: " & ex.Message)
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Get Capital Gains by Company and Assessment Year
    ''' </summary>
    Public Function fnGetCapitalGainsByCoIDYear(ByVal intCoID As Integer, ByVal strAsstYear As String, Optional ByVal strGainType As String = "") As DataTable

        ' No values are cached; each call builds a fresh adapter and table.
        Dim dt As DataTable
        Dim sql As SqlClient.SqlDataAdapter

        Dim cmd As SqlCommand

        Try
            If conn.State = ConnectionState.Closed Then
                Call Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            cmd = New SqlCommand("brarevo.usp_IT_CG_GetByCoIDYear", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Co_ID", intCoID)
            cmd.Parameters.AddWithValue("@Asst_Year", strAsstYear)
            ' An empty or omitted gain type is sent as NULL and any other text is passed through.
            ' Filtering on the value is left to the procedure.
            cmd.Parameters.AddWithValue("@Gain_Type", If(String.IsNullOrEmpty(strGainType), DBNull.Value, CType(strGainType, Object)))

            ' The adapter wraps the configured command, so its parameters and stored-procedure
            ' type carry over to Fill.
            sql = New SqlClient.SqlDataAdapter(cmd)
            dt = New DataTable
            ' Fill finds conn already open and leaves it open; the columns of dt are whatever the
            ' procedure's first result set returns, and an empty result gives a table with zero
            ' rows.
            sql.Fill(dt)

            ' The table is fully loaded before the Finally block closes conn, so it stays usable
            ' afterwards.
            Return dt

        Catch ex As Exception
            Throw New Exception("Error retrieving Capital Gains: " & ex.Message)
        Finally
            ' Closing here does not affect the returned DataTable, which holds no link to the
            ' connection.
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Get Capital Gains Summary
    ''' </summary>
    Public Function fnGetCapitalGainsSummary(ByVal intCoID As Integer, ByVal strAsstYear As String) As DataTable

        Dim dt As DataTable
        Dim sql As SqlClient.SqlDataAdapter

        Dim cmd As SqlCommand

        Try
            If conn.State = ConnectionState.Closed Then
                Call Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Takes the same company and year pair as the list method, but with no gain type
            ' filter.
            cmd = New SqlCommand("brarevo.usp_IT_CG_GetSummary", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Co_ID", intCoID)
            cmd.Parameters.AddWithValue("@Asst_Year", strAsstYear)

            ' Built the same way as the list method; the shape of the returned table comes
            ' entirely from the procedure.
            sql = New SqlClient.SqlDataAdapter(cmd)
            dt = New DataTable
            sql.Fill(dt)

            Return dt

        Catch ex As Exception
            Throw New Exception("Error retrieving Capital Gains summary: " & ex.Message)
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Recalculate all Capital Gains for a Company
    ''' </summary>
    Public Function fnRecalculateAllCapitalGains(ByVal intCoID As Integer, ByVal strAsstYear As String) As Boolean

        Dim cmd As SqlCommand

        Try
            If conn.State = ConnectionState.Closed Then
                Call Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The whole recalculation happens inside the procedure for one company and year; no
            ' rows travel to the client, which only waits for completion.
            cmd = New SqlCommand("brarevo.usp_IT_CG_RecalculateAll", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Co_ID", intCoID)
            cmd.Parameters.AddWithValue("@Asst_Year", strAsstYear)

            ' Runs on the command's default timeout, as do all other calls here, since none sets
            ' CommandTimeout.
            cmd.ExecuteNonQuery()

            ' True signals only that no exception was raised; callers who need the new figures
            ' must read them again through the list or summary methods.
            Return True

        Catch ex As Exception
            Throw New Exception("Error recalculating Capital Gains: " & ex.Message)
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Delete all Capital Gains for a Company Year
    ''' </summary>
    Public Function fnDeleteAllCapitalGains(ByVal intCoID As Integer, ByVal strAsstYear As String) As Boolean

        Dim cmd As SqlCommand

        Try
            If conn.State = ConnectionState.Closed Then
                Call Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Removes every row for the company and year pair in a single call, unlike
            ' fnDeleteCapitalGains, which removes one row by ID.
            cmd = New SqlCommand("brarevo.usp_IT_CG_DeleteAll", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Co_ID", intCoID)
            cmd.Parameters.AddWithValue("@Asst_Year", strAsstYear)

            ' The call holds no transaction of its own on the client side, so any atomicity is up
            ' to the procedure.
            cmd.ExecuteNonQuery()

            ' True is also returned when there were no rows to delete.
            Return True

        Catch ex As Exception
            Throw New Exception("Error deleting all Capital Gains: " & ex.Message)
        Finally
            ' Like every method here, leaves conn closed, and the next call reopens it through the
            ' same check at its start.
            conn.Close()
        End Try

    End Function

#End Region

End Class
