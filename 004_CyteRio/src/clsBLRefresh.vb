Imports SolleTix

''' <summary>
''' Createing class for Refresh Function
''' </summary>
Public Class clsBLRefresh
#Region "Variable Decleration"

    Dim clsDl As Galnelin.DataLayer.clsDataLayer

    Private strQry As String
    ''' <summary>
    ''' Gets or sets Qry
    ''' </summary>
    ''' <Returns>Qry</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property Qry() As String
        Get
            Return strQry
        End Get
        Set(Value As String)
            strQry = Value
        End Set
    End Property

    Private strdbname As String
    ''' <summary>
    ''' Gets or sets DBName
    ''' </summary>
    ''' <Returns>DBName</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(Value As String)
            strdbname = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Calls Functions and REturns Output 
    ''' </summary>
    ''' <Returns>DataTable</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fnReturnOutput() As DataTable
        ' A fresh data layer is built on each call, so nothing from a previous query carries over.
        clsDl = New Galnelin.DataLayer.clsDataLayer
        ' The query text is passed through unchanged. Qry and DBName must both be set before
        ' calling.
        clsDl.Qry = strQry
        clsDl.DBName = strdbname
        Return clsDl.fnReturnOutput()
    End Function

End Class
