Namespace My.Resources
    ' The strongly typed resources of AutoUpdate (My/Resources.resx): the images frmUpdate shows.
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager
        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("AutoUpdate.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property Checkupdate() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Checkupdate", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Checkupdatelocal() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Checkupdatelocal", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property copy() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("copy", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property DatabaseUpdate() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("DatabaseUpdate", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property downloadupdate() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("downloadupdate", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property extract() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("extract", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
