' Runs report-builder queries through one data-layer object. Callers set database, company,
' period, criteria and procedure name, then fnRetrieveData builds an Execute statement and passes
' it on. fnGetTemplates and fnGetColumns look up templates and their columns the same way. In
' group-company mode, the procedure name is switched to its group variant first.
Imports SolleTix.Galnelin
Public Class clsBLReportBuilder
    Private clsDL As New DataLayer.clsDataLayer
    Private strdbname As String
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property
    Private intComId As Integer
    Public Property CompanyID() As Integer
        Get
            Return intComId
        End Get
        Set(ByVal Value As Integer)
            intComId = Value
        End Set
    End Property
    Private intPeriodId As Integer
    Public Property PeriodID() As Integer
        Get
            Return intPeriodId
        End Get
        Set(ByVal Value As Integer)
            intPeriodId = Value
        End Set
    End Property
    Private strCriteria As String
    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal Value As String)
            strCriteria = Value
        End Set
    End Property

    Private strUSPName As String
    Public Property USPName() As String
        Get
            Return strUSPName
        End Get
        Set(ByVal Value As String)
            strUSPName = Value
        End Set
    End Property

    Private dtData As DataTable
    Public Property ReturnedData() As DataTable
        Get
            Return dtData
        End Get
        Set(ByVal Value As DataTable)
            dtData = Value
        End Set
    End Property

    Private strQry As String
    Public Property Query() As String
        Get
            Return strQry
        End Get
        Set(ByVal Value As String)
            strQry = Value
        End Set
    End Property

    Private strTemplateName As String

    Public Property TemplateName() As String
        Get
            Return strTemplateName
        End Get
        Set(ByVal Value As String)
            strTemplateName = Value
        End Set
    End Property

    Private blnIsGroupCompany As Boolean

    Public Property IsGroupCompany() As Boolean
        Get
            Return blnIsGroupCompany
        End Get
        Set(ByVal value As Boolean)
            blnIsGroupCompany = value
        End Set
    End Property

    Public Function fnRetrieveData() As DataSet
        Dim dsdata As DataSet
        With clsDL
            strQry = ""
            ' Example: "Usp_XLRptSrcFor_Sales" becomes "Usp_XLRptSrcFor_GrpSales". A name that
            ' already contains the group prefix is skipped. The field itself is overwritten, so
            ' USPName returns the group name afterwards.
            If blnIsGroupCompany = True AndAlso InStr(strUSPName, "Usp_XLRptSrcFor_Grp") = 0 Then
                strUSPName = Replace(strUSPName, "Usp_XLRptSrcFor_", "Usp_XLRptSrcFor_Grp")
            End If
            ' With company 5 and period 3 this gives " Execute [name] 5,3,'crit'". Single quotes
            ' in the criteria are doubled, so a'b is sent as 'a''b'.
            strQry &= " Execute " & fnQuoteProcName(strUSPName) & " " & intComId & "," & intPeriodId & ",'" & Replace(strCriteria, "'", "''") & "'"
            .Query = strQry
            .databasename = strdbname
            dsdata = .fnRetrieveData()
        End With
        Return dsdata
    End Function

    ''' <summary>
    ''' Brackets each dot-separated part and escapes "]" as "]]". "dbo.Usp_X" becomes
    ''' "[dbo].[Usp_X]". Already-bracketed parts are unwrapped first, so "[a]]b]" goes to a]b and
    ''' back to "[a]]b]" without double escaping. Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function fnQuoteProcName(ByVal strName As String) As String
        If strName Is Nothing Then Return strName
        Dim parts() As String = strName.Split("."c)
        For i As Integer = 0 To parts.Length - 1
            Dim p As String = parts(i).Trim()
            If p.Length >= 2 AndAlso p.StartsWith("[") AndAlso p.EndsWith("]") Then
                p = p.Substring(1, p.Length - 2).Replace("]]", "]")
            End If
            parts(i) = "[" & p.Replace("]", "]]") & "]"
        Next
        Return String.Join(".", parts)
    End Function

    Public Function fnGetTemplates() As DataTable
        Dim dtData As DataTable
        With clsDL
            .Criteria = strCriteria
            .databasename = strdbname
            dtData = .fnGetTemplates
        End With
        Return dtData
    End Function

    Public Function fnGetColumns() As DataTable
        Dim dtData As DataTable
        With clsDL
            .TemplateName = strTemplateName
            .databasename = strdbname
            dtData = .fnGetColumns
        End With
        Return dtData
    End Function
End Class
