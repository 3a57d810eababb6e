' Business-layer wrapper around a reconciliation between AIS data and book records for one company
' and assessment year. Callers set DBName, CoID and AsstYear, and optionally Tolerance and
' CurrentUserID, then call the functions. Each function copies DBName into the shared clsDataLayer
' instance before it delegates to it. Data-layer rows are read through the GetSafe helpers, so
' missing or null columns become empty strings or zeros instead of errors.
' fnMarkAllMatchedAsReconciled builds on fnLoadReconciliationData and fnUpdateStatus, and
' ReconciliationSummary derives a match percentage from the counts.
Imports System
Imports System.Data
Imports SolleTix.Galnelin.DataLayer

Public Class clblAISReconciliation

#Region "Properties"

    Private strDBName As String
    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal Value As String)
            strDBName = Value
            ' Guards against Dl being Nothing. Each function also assigns Dl.DBName again before
            ' its own data-layer call, so the value reaches the data layer either way.
            If Dl IsNot Nothing Then
                Dl.DBName = Value
            End If
        End Set
    End Property

    Private intCoID As Integer
    Public Property CoID() As Integer
        Get
            Return intCoID
        End Get
        Set(ByVal Value As Integer)
            intCoID = Value
        End Set
    End Property

    Private strAsstYear As String
    Public Property AsstYear() As String
        Get
            Return strAsstYear
        End Get
        Set(ByVal Value As String)
            strAsstYear = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged to the reconciliation procedure by fnRunReconciliation; the constructor
    ''' sets it to 10.
    ''' </summary>
    Private decTolerance As Decimal
    Public Property Tolerance() As Decimal
        Get
            Return decTolerance
        End Get
        Set(ByVal Value As Decimal)
            decTolerance = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed to the data layer by fnUpdateStatus with each status change; it stays "SYSTEM" until
    ''' a caller sets it.
    ''' </summary>
    Private strCurrentUserID As String
    Public Property CurrentUserID() As String
        Get
            Return strCurrentUserID
        End Get
        Set(ByVal Value As String)
            strCurrentUserID = Value
        End Set
    End Property

#End Region

#Region "ObjectCreation"
    ''' <summary>
    ''' Single data-layer instance shared by all functions of this object; it is assigned only in
    ''' the constructor.
    ''' </summary>
    Dim Dl As clsDataLayer

    Public Sub New()
        Try
            Dl = New clsDataLayer()
            decTolerance = 10
            strCurrentUserID = "SYSTEM"

        Catch ex As Exception
            ' Wraps the failure in a plain Exception whose message carries the original message
            ' text.
            Throw New Exception("Failed to initialize AIS Reconciliation BL: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Functions"

    ''' <summary>
    ''' Run reconciliation process
    ''' </summary>
    Public Function fnRunReconciliation() As ReconciliationResult
        ' Does not throw to the caller. The validation failures below are thrown inside this Try,
        ' and the Catch turns them into an ERROR result; for example, an unset AsstYear yields
        ' Message "BL Error running reconciliation: Assessment year not set".
        Try
            If String.IsNullOrEmpty(strDBName) Then
                Throw New Exception("Database name not set")
            End If

            If intCoID <= 0 Then
                Throw New Exception("Invalid Company ID")
            End If

            If String.IsNullOrEmpty(strAsstYear) Then
                Throw New Exception("Assessment year not set")
            End If

            With Dl
                .DBName = strDBName
                ' Only the first row of the first table is read. Any column the procedure does not
                ' return stays empty or zero in the result.
                Dim dsResult As DataSet = .fnRunAISReconciliation(intCoID, strAsstYear, decTolerance)

                If dsResult IsNot Nothing AndAlso dsResult.Tables.Count > 0 AndAlso dsResult.Tables(0).Rows.Count > 0 Then
                    Dim dr As DataRow = dsResult.Tables(0).Rows(0)

                    Return New ReconciliationResult With {
                .Status = GetSafeString(dr, "Status"),
                .TotalRecords = GetSafeInteger(dr, "Total_Records"),
                .MatchedRecords = GetSafeInteger(dr, "Matched_Records"),
                .DiffRecords = GetSafeInteger(dr, "Diff_Records"),
                .Message = GetSafeString(dr, "Message")
            }
                End If
            End With

            ' Reached when the procedure returns no dataset, no table, or an empty first table.
            Return New ReconciliationResult With {
        .Status = "ERROR",
        .Message = "No data returned from reconciliation procedure"
    }

        Catch ex As Exception
            Return New ReconciliationResult With {
        .Status = "ERROR",
        .Message = "BL Error running reconciliation: " & ex.Message
    }
        End Try
    End Function

    ''' <summary>
    ''' Load reconciliation data with optional filter
    ''' </summary>
    Public Function fnLoadReconciliationData(Optional ByVal itHead As String = "") As DataTable
        ' Only the database name is checked here. CoID and AsstYear go to the data layer as they
        ' are, and an empty itHead is passed through as the default filter value.
        Try
            If String.IsNullOrEmpty(strDBName) Then
                Throw New Exception("Database name not set")
            End If

            With Dl
                .DBName = strDBName
                Dim ds As DataSet = .fnGetReconciliationData(intCoID, strAsstYear, itHead)

                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                    Return ds.Tables(0)
                End If
                ' Returns an empty table instead of Nothing when the dataset has no tables.
                Return New DataTable()
            End With

        Catch ex As Exception
            Throw New Exception("BL Error loading reconciliation data: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Update reconciliation status
    ''' </summary>
    Public Function fnUpdateStatus(ByVal reconID As Integer, ByVal status As String, ByVal remarks As String) As Boolean
        Try
            With Dl
                .DBName = strDBName
                ' The current user ID is sent along with the change. Success means the data layer
                ' reported at least one affected row, so a count of 0 or below returns False.
                Dim result As Integer = .fnUpdateReconciliationStatus(reconID, status, remarks, strCurrentUserID)
                Return (result > 0)
            End With

        Catch ex As Exception
            Throw New Exception("BL Error updating status: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Check if AIS data exists
    ''' </summary>
    Public Function fnCheckAISDataExists() As Boolean
        Try
            With Dl
                .DBName = strDBName
                Return .fnCheckAISDataExists(intCoID, strAsstYear)
            End With

        Catch ex As Exception
            Throw New Exception("BL Error checking AIS data: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Get reconciliation summary
    ''' </summary>
    Public Function fnGetSummary() As ReconciliationSummary
        Try
            With Dl
                .DBName = strDBName
                ' Only the first row of the returned table is used. With no rows the function
                ' falls through to an all-zero summary.
                Dim dt As DataTable = .fnGetReconciliationSummary(intCoID, strAsstYear)

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    Dim dr As DataRow = dt.Rows(0)

                    Return New ReconciliationSummary With {
                .TotalRecords = GetSafeInteger(dr, "Total_Records"),
                .Matched = GetSafeInteger(dr, "Matched"),
                .MinorDiff = GetSafeInteger(dr, "Minor_Diff"),
                .MajorDiff = GetSafeInteger(dr, "Major_Diff"),
                .OnlyInAIS = GetSafeInteger(dr, "Only_In_AIS"),
                .OnlyInBooks = GetSafeInteger(dr, "Only_In_Books"),
                .Reconciled = GetSafeInteger(dr, "Reconciled")
            }
                End If
            End With

            Return New ReconciliationSummary()

        Catch ex As Exception
            Throw New Exception("BL Error getting summary: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Mark all matched records as reconciled
    ''' </summary>
    Public Function fnMarkAllMatchedAsReconciled() As Integer
        Try
            ' Called with the default empty filter value, so no itHead restriction is passed to
            ' the data layer.
            Dim dt As DataTable = fnLoadReconciliationData()
            Dim updatedCount As Integer = 0

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Dim status As String = GetSafeString(dr, "Status")

                    ' Both MATCHED and MINOR_DIFF rows count as reconcilable. The comparison is
                    ' exact and case-sensitive on the trimmed Status text, so any other status,
                    ' including RECONCILED, is skipped.
                    If status = "MATCHED" OrElse status = "MINOR_DIFF" Then
                        Dim reconID As Integer = GetSafeInteger(dr, "Recon_ID")

                        ' A missing, null or non-numeric Recon_ID reads as 0, and the row is
                        ' skipped.
                        If reconID > 0 Then
                            ' Each row is updated by its own call, and only calls returning True
                            ' are counted. If one call throws, rows already updated stay changed,
                            ' and the exception leaves the loop wrapped a second time, e.g. "BL
                            ' Error marking records as reconciled: BL Error updating status: ...".
                            If fnUpdateStatus(reconID, "RECONCILED", "Auto-marked as reconciled") Then
                                updatedCount += 1
                            End If
                        End If
                    End If
                Next
            End If

            Return updatedCount

        Catch ex As Exception
            Throw New Exception("BL Error marking records as reconciled: " & ex.Message)
        End Try
    End Function

#End Region

#Region "Helper Functions"

    ''' <summary>
    ''' Returns the trimmed text of the column. It returns String.Empty when the row is Nothing, the
    ''' column does not exist, the value is DBNull, or reading the value throws.
    ''' </summary>
    Private Function GetSafeString(ByVal dr As DataRow, ByVal columnName As String) As String
        Try
            If dr IsNot Nothing AndAlso dr.Table.Columns.Contains(columnName) AndAlso Not IsDBNull(dr(columnName)) Then
                Return dr(columnName).ToString().Trim()
            End If
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Uses the same checks as GetSafeString. A value that Convert.ToInt32 cannot convert, such as
    ''' the text "abc" or a number beyond Integer range, is swallowed and returns 0, so 0 can also
    ''' mean unreadable.
    ''' </summary>
    Private Function GetSafeInteger(ByVal dr As DataRow, ByVal columnName As String) As Integer
        Try
            If dr IsNot Nothing AndAlso dr.Table.Columns.Contains(columnName) AndAlso Not IsDBNull(dr(columnName)) Then
                Return Convert.ToInt32(dr(columnName))
            End If
        Catch ex As Exception
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Decimal counterpart of GetSafeInteger, returning 0D for a missing, null or unconvertible
    ''' value.
    ''' </summary>
    Private Function GetSafeDecimal(ByVal dr As DataRow, ByVal columnName As String) As Decimal
        Try
            If dr IsNot Nothing AndAlso dr.Table.Columns.Contains(columnName) AndAlso Not IsDBNull(dr(columnName)) Then
                Return Convert.ToDecimal(dr(columnName))
            End If
        Catch ex As Exception
        End Try
        Return 0D
    End Function

#End Region

#Region "Inner Classes"

    ''' <summary>
    ''' Outcome of fnRunReconciliation. Status is "ERROR" for both validation and data-layer
    ''' failures, with the reason in Message.
    ''' </summary>
    Public Class ReconciliationResult
        Public Property Status As String = ""
        Public Property TotalRecords As Integer = 0
        Public Property MatchedRecords As Integer = 0
        Public Property DiffRecords As Integer = 0
        Public Property Message As String = ""
    End Class

    ''' <summary>
    ''' Per-category counts from fnGetSummary; all of them stay 0 when the data layer returns no
    ''' row.
    ''' </summary>
    Public Class ReconciliationSummary
        Public Property TotalRecords As Integer = 0
        Public Property Matched As Integer = 0
        Public Property MinorDiff As Integer = 0
        Public Property MajorDiff As Integer = 0
        Public Property OnlyInAIS As Integer = 0
        Public Property OnlyInBooks As Integer = 0
        Public Property Reconciled As Integer = 0

        Public ReadOnly Property PercentageMatched As Decimal
            Get
                If TotalRecords > 0 Then
                    ' Minor differences count as matched. Example: Matched 45, MinorDiff 5 and
                    ' TotalRecords 60 give 50 / 60 * 100 = 83.333..., rounded to 83.33. A
                    ' TotalRecords of 0 returns 0 instead of dividing by zero.
                    Return Math.Round((CDec(Matched + MinorDiff) / CDec(TotalRecords)) * 100, 2)
                End If
                Return 0D
            End Get
        End Property
    End Class

#End Region

End Class
