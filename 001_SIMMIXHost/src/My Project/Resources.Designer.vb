Option Strict On
Option Explicit On

Namespace My.Resources

    'NOTE: generated from Resources.resx: the images of the forms (blank placeholders).
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("SIMMIX_Host.Resources", GetType(Resources).Assembly)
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

        Friend ReadOnly Property Actions_window_close_icon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Actions_window_close_icon", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property logo_msi_transparente_400x178() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("logo_msi_transparente_400x178", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Download_icon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Download_icon", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property login_01() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("login_01", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property btnProbar_Image() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("btnProbar_Image", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property btnGuardar_Image() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("btnGuardar_Image", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property btnCancelar_Image() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("btnCancelar_Image", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property GrAcceso_ContentImage() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("GrAcceso_ContentImage", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
