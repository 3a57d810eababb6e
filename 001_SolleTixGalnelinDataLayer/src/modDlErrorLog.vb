Imports libMessages
Imports System.Data.SqlClient
imports System.Text
Imports System.Configuration
Imports System.IO

    ''' <summary>
    ''' Countinar Class for Status of Transfer Operations
    ''' </summary>
Public Class TransferResult

    ''' <summary>Gets or sets whether the transfer completed successfully.</summary>
    Public Property IsSuccess As Boolean = False
    ''' <summary>Gets or sets the error message if the transfer failed.</summary>
    Public Property ErrorMessage As String = String.Empty
    ''' <summary>Gets or sets the total number of records processed across all tables.</summary>
    Public Property TotalRecords As Integer = 0
    ''' <summary>Gets or sets the number of Salary records transferred.</summary>
    Public Property SalaryRecords As Integer = 0
    ''' <summary>Gets or sets the number of House Property records transferred.</summary>
    Public Property HousePropertyRecords As Integer = 0
    ''' <summary>Gets or sets the number of Capital Gains records transferred.</summary>
    Public Property CapitalGainsRecords As Integer = 0
    ''' <summary>Gets or sets the number of Other Sources records transferred.</summary>
    Public Property OtherSourcesRecords As Integer = 0
    ''' <summary>Gets or sets the number of TDS records transferred.</summary>
    Public Property TDSRecords As Integer = 0
    ''' <summary>Gets or sets the number of Business/Profession records transferred.</summary>
    Public Property BusinessRecords As Integer = 0

End Class

''' <summary>
''' Logs exceptions to a persistent errlog.txt file and extracts
''' full SQL error details when the exception is a SqlException.
''' </summary>
Module modDlErrorLog

    ''' <summary>
    ''' Builds a detailed error message from the exception and any SQL error details,
    ''' then writes it to the persistent errlog.txt file via SubWriteLog.
    ''' </summary>
    ''' <param name="ex">The exception that occurred (null-safe).</param>
    ''' <param name="objSql">The last SQL command text, if any (may be Nothing).</param>
    ''' <param name="strSource">A short identifier for the calling location (e.g. module or function name).</param>
    ''' <returns>The detailed error message string.</returns>
    Friend Function FnLogDlError(ByVal ex As Exception, ByVal objSql As Object, ByVal strSource As String) As String
        Dim mysb As New StringBuilder()
        Dim strErrMsg As String

        ' If a step fails, the text built so far is kept, and it is still logged and returned.
        Try
            ' A Nothing exception returns an empty string and writes no log entry.
            If ex Is Nothing Then
                Return ""
            End If

            ' --- Top-level exception ---
            mysb.Append(ex.GetType().Name).Append(": ").Append(ex.Message)

            ' --- Walk inner exceptions ---
            Dim inner As Exception = ex.InnerException
            Dim depth As Integer = 0
            ' At most five inner levels are added, which bounds the message length. Inner
            ' exceptions contribute their message only, not their type name.
            Do While Not inner Is Nothing AndAlso depth < 5
                mysb.Append(" | Inner: ").Append(inner.Message)
                inner = inner.InnerException
                depth += 1
            Loop

            ' --- Full SqlException error collection ---
            Dim sqlEx As SqlException = TryCast(ex, SqlException)
            ' Only the top-level exception is checked. A SqlException wrapped as an inner
            ' exception adds only its message, not its error collection.
            If Not sqlEx Is Nothing Then
                For Each [error] As SqlError In sqlEx.Errors
                    mysb.Append(" | SQL Err ").Append([error].Number.ToString())
                    ' The procedure name and line number are added only for errors raised inside a
                    ' named procedure.
                    If Not [error].Procedure Is Nothing AndAlso [error].Procedure <> "" Then
                        mysb.Append(" in ").Append([error].Procedure).Append(" line ").Append([error].LineNumber.ToString())
                    End If
                    mysb.Append(": ").Append([error].Message)
                Next
            End If

            ' --- Last SQL command ---
            Dim strSql As String = ""
            If Not objSql Is Nothing Then
                strSql = objSql.ToString()
            End If
            ' A 1,500-character command keeps its first 1,000 characters plus the truncation
            ' marker.
            If strSql.Length > 1000 Then
                strSql = strSql.Substring(0, 1000) & " ...[truncated]"
            End If
            If strSql <> "" Then
                mysb.Append(" | Last SQL: ").Append(strSql)
            End If

        Catch
            ' Never let logging crash the caller
        End Try

        strErrMsg = mysb.ToString()

        ' --- Write to errlog.txt via SubWriteLog ---
        Try
            ' This is a separate Try, so a failed file write still returns the built message to
            ' the caller.
            SubWriteLog(strSource, strErrMsg, ex)
        Catch
            ' Silently swallow — logging must never affect the caller
        End Try

        Return strErrMsg

    End Function

    ''' <summary>
    ''' Writes a structured error entry to the BackupPath\Errors\errlog.txt file.
    ''' </summary>
    ''' <param name="strSource">Name of the function or sub raising the error.</param>
    ''' <param name="strMsg">Detailed error message with SQL details.</param>
    ''' <param name="ex">The exception object for StackTrace extraction.</param>
    Private Sub SubWriteLog(ByVal strSource As String, ByVal strMsg As String, ByVal ex As Exception)

        Dim backupPath As String = ConfigurationManager.AppSettings("BackupPath")
        ' If BackupPath is missing or blank, nothing is written, but FnLogDlError still returns
        ' the message.
        If backupPath Is Nothing OrElse backupPath.Trim() = "" Then Exit Sub

        Dim errorFolder As String = Path.Combine(backupPath, "Errors")
        ' The Errors folder is created on first use.
        If Not Directory.Exists(errorFolder) Then Directory.CreateDirectory(errorFolder)

        Dim stackTrace As String = ""
        If Not ex Is Nothing AndAlso Not ex.StackTrace Is Nothing Then
            stackTrace = ex.StackTrace
        End If

        Dim sb As New StringBuilder()
        sb.Append("Title: ").Append(strSource).Append(vbCrLf)
        sb.Append("Message: ").Append(strMsg).Append(vbCrLf)
        sb.Append("StackTrace: ").Append(stackTrace).Append(vbCrLf)
        ' This uses local time formatted with the current culture.
        sb.Append("Date/Time: ").Append(DateTime.Now.ToString()).Append(vbCrLf)
        sb.Append("================================================").Append(vbCrLf)

        ' AppendAllText creates errlog.txt if it is absent. Each entry ends with the line of
        ' equals signs.
        File.AppendAllText(Path.Combine(errorFolder, "errlog.txt"), sb.ToString())

    End Sub

End Module
