' Declares the private fields of the clsSysDL partial class, grouped by the region comments into
' connection and master-database settings, parameter values, and login values. The parameter
' values include a date range, backup options, a time string and one Integer per weekday. A small
' structure pairs two strings. No member here runs code or reads the fields.
Imports SolleTix.Galnelin.DataLayer
Imports libDAAB.SqlHelper
Namespace Global.SolleTix.Galnelin.libDL
Partial Public Class clsSysDL

#Region "Private Variable Declaration"
    ''' <summary>
    ''' Two separate SqlConnection fields; neither is created here, so both stay Nothing until other
    ''' code assigns them.
    ''' </summary>
    Private conn As SqlClient.SqlConnection
    Private serverconn As SqlClient.SqlConnection
    Private strSql As String
    ' for master
    Private strDatabaseName As String
    Private struser_password As String
    Private strunpwd As String
    Private strDomainName As String
    Private strNetLibrary As String
    Private strFileName As String
    Private strBackupLocation As String
    Private strMasterDbName As String
    ' parameters declare
    Private strCriteria As String
    Private dtStartDate As Date
    Private dtEndDate As Date
    Private intSelectedDbs As Integer
    Private strBackupPath As String
    Private intAutomtic As Integer
    Private strTime As String
    Private intSunday As Integer
    Private intMonday As Integer
    Private intTuesday As Integer
    Private intwednesday As Integer
    Private intThursday As Integer
    Private intfriday As Integer
    Private intsaturday As Integer
    Private strActivityName As String
    Private strType As String
    Private intPeriod As Integer
    Private strInstallationPath As String

    Private strInternetLink As String
    Private strVersion As String
    Private strUserID As String
    Private strPassword As String

    Private strLogonname As String
    Private strDCN As String
    Private strPassWD As String
    Private strDbId As Integer
    Private strBackupDBName As String
#End Region

#Region "Private Structure Declaration"
    ''' <summary>
    ''' As a value type, assigning an mDBCommData copies both strings, so changing the copy leaves
    ''' the original unchanged.
    ''' </summary>
    Structure mDBCommData
        Public DCN As String
        Public Location As String
    End Structure
#End Region
End Class
End Namespace
