' Reads and updates a menu list through one data layer created in the constructor.
' fnSelectMenulist returns the stored list. fnUpdateMenulist sends the Menulist table together
' with TempMenulist and reports the outcome as a Boolean. Both functions copy DBName first, so the
' target database can change between calls on the same object.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBlImportMenulist
    Private Dl As clsDataLayer
    Private strdbname As String
    Private dtMenulist As DataTable
    Private intmid As Integer
    Private dtTempMenulist As DataTable
    Public Property DBName() As String
        Get
            Return strdbname
        End Get

        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property
    Public Property Menulist() As DataTable
        Get
            Return dtMenulist
        End Get

        Set(ByVal value As DataTable)
            dtMenulist = value
        End Set
    End Property
    Public Property MenuId() As Integer
        Get
            Return intmid
        End Get

        Set(ByVal value As Integer)
            intmid = value
        End Set
    End Property
    Public Property TempMenulist() As DataTable
        Get
            Return dtTempMenulist
        End Get

        Set(ByVal value As DataTable)
            dtTempMenulist = value
        End Set
    End Property

    Public Function fnSelectMenulist() As DataSet
        With Dl
            .DBName = strdbname
            Return .fnSelectMenulist()
        End With

    End Function
    ''' <summary>
    ''' Both tables are handed over as references to the caller's own DataTable objects.
    ''' </summary>
    Public Function fnUpdateMenulist() As Boolean
        With Dl
            .DBName = strdbname
            .Menulist = dtMenulist
            .TempMenulist = dtTempMenulist
            Return .fnUpdateMenulist()
        End With

    End Function
    Public Sub New()
        Dl = New clsDataLayer
    End Sub
End Class
