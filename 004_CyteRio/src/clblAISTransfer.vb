' Business-layer entry point for listing imported AIS batches and moving an import's data into a
' company's records for an assessment year. Callers set CoID, AsstYear, AISImportID and DBName,
' then call the functions. Each function copies DBName into the clsDataLayer instance created by
' the constructor and delegates to it. The two transfer functions validate their inputs first and
' report problems through a TransferResult instead of throwing. The two listing functions rethrow
' failures with an added prefix.
Imports System
Imports System.Data
Imports SolleTix.Galnelin.DataLayer

Public Class clblAISTransfer

    ''' <summary>
    ''' Created in the constructor and shared by every function. The DBName property does not set it
    ''' directly, so each function assigns DBName just before its call.
    ''' </summary>
    Private Dl As clsDataLayer
    Private strDBName As String
    Private intCoID As Integer
    Private strAsstYear As String
    Private intAISImportID As Integer

    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal Value As String)
            strDBName = Value
        End Set
    End Property

    Public Property CoID() As Integer
        Get
            Return intCoID
        End Get
        Set(ByVal Value As Integer)
            intCoID = Value
        End Set
    End Property

    Public Property AsstYear() As String
        Get
            Return strAsstYear
        End Get
        Set(ByVal Value As String)
            strAsstYear = Value
        End Set
    End Property

    Public Property AISImportID() As Integer
        Get
            Return intAISImportID
        End Get
        Set(ByVal Value As Integer)
            intAISImportID = Value
        End Set
    End Property

    Public Function fnGetAISImports() As DataTable
        Try
            With Dl
                .DBName = strDBName
                ' Filtered by company and assessment year; AISImportID is not used here.
                Return .fnGetAISImports(intCoID, strAsstYear)
            End With

        Catch ex As Exception
            Throw New Exception("Error in BL Get AIS Imports: " & ex.Message)
        End Try
    End Function

    Public Function fnGetAISDataSummary() As DataTable
        Try
            With Dl
                .DBName = strDBName
                ' Keyed only by the import ID, so CoID and AsstYear do not affect this summary.
                Return .fnGetAISDataSummary(intAISImportID)
            End With

        Catch ex As Exception
            Throw New Exception("Error in BL Get AIS Summary: " & ex.Message)
        End Try
    End Function

    Public Function fnTransferAISData() As TransferResult
        Dim result As New TransferResult()

        ' Checks run in the order company, year, import ID, and only the first failure is
        ' reported. A CoID of 0 returns "Invalid Company ID" even if the year is also empty.
        Try
            If intCoID <= 0 Then
                result.IsSuccess = False
                result.ErrorMessage = "Invalid Company ID"
                Return result
            End If

            If String.IsNullOrEmpty(strAsstYear) Then
                result.IsSuccess = False
                result.ErrorMessage = "Invalid Assessment Year"
                Return result
            End If

            If intAISImportID <= 0 Then
                result.IsSuccess = False
                result.ErrorMessage = "Invalid AIS Import ID"
                Return result
            End If

            With Dl
                .DBName = strDBName
                ' The data layer's TransferResult replaces the local one, so its IsSuccess and
                ' ErrorMessage are returned as they come.
                result = .fnTransferAISData(intCoID, strAsstYear, intAISImportID)
            End With

        Catch ex As Exception
            ' Any exception becomes a failed result with a prefixed message, so this function
            ' reports errors through its return value instead of throwing.
            result.IsSuccess = False
            result.ErrorMessage = "Error in BL Transfer AIS Data: " & ex.Message
        End Try

        Return result
    End Function

    Public Function fnTransferAISDataSelective(ByVal selectedHeads As List(Of String)) As TransferResult
        Dim result As New TransferResult()

        Try
            If intCoID <= 0 Then
                result.IsSuccess = False
                result.ErrorMessage = "Invalid Company ID"
                Return result
            End If

            If String.IsNullOrEmpty(strAsstYear) Then
                result.IsSuccess = False
                result.ErrorMessage = "Invalid Assessment Year"
                Return result
            End If

            If intAISImportID <= 0 Then
                result.IsSuccess = False
                result.ErrorMessage = "Invalid AIS Import ID"
                Return result
            End If

            ' A Nothing or empty list is rejected before the data layer is reached, after the same
            ' three checks as fnTransferAISData.
            If selectedHeads Is Nothing OrElse selectedHeads.Count = 0 Then
                result.IsSuccess = False
                result.ErrorMessage = "No income heads selected for transfer"
                Return result
            End If

            With Dl
                .DBName = strDBName
                result = .fnTransferAISDataSelective(intCoID, strAsstYear, intAISImportID, selectedHeads)
            End With

        Catch ex As Exception
            result.IsSuccess = False
            result.ErrorMessage = "Error in BL Transfer Selective: " & ex.Message
        End Try

        Return result
    End Function

    Public Sub New()
        ' Creates the data-layer instance used by every function. The database name is not set
        ' here; each function sets it before its call.
        Dl = New clsDataLayer()
    End Sub

End Class
