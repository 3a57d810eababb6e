' Checks and changes the password for one user through a data-layer object that the constructor
' binds to the given database with the ERP SQL type; set UserId and Password before calling either
' method.
Imports DLPP = SolleTix.Galnelin.DataLayer

Public Class clsBLChangePassword
    Private Dl As DLPP.clsDataLayer
    Private strPassword As String
    Private strUserId As String
    Public Property Password() As String
        Set(ByVal value As String)
            strPassword = value
        End Set
        Get
            Return strPassword
        End Get
    End Property
    Public Property UserId() As String
        Set(ByVal value As String)
            strUserId = value
        End Set
        Get
            Return strUserId
        End Get
    End Property
    ''' <summary>
    ''' Returns the data layer's DataTable for the user and password pair; both methods send the
    ''' same two values.
    ''' </summary>
    Public Function fnValidatePassword() As DataTable
        With Dl
            .UserId = strUserId
            .Password = strPassword
            Return .fnValidatePassword()
        End With
    End Function
    Public Function fnSetNewPassword() As Boolean
        With Dl
            .UserId = strUserId
            .Password = strPassword
            Return .fnSetNewPassword()
        End With
    End Function

    Public Sub New(ByVal strdbname As String)
        Dl = New DLPP.clsDataLayer(strdbname, DLPP.clsDataLayer.DataBaseType.ERPSQLType)
    End Sub
End Class
