Option Strict On
Option Explicit On

Namespace My.Resources

    'Strongly typed access to the images in Resources.resx.
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("CyveVik.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Splash_PULSEandIndustrial() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Splash_PULSEandIndustrial", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property FileImport_blue() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("FileImport_blue", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property FileImport_green() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("FileImport_green", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Download_blue() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Download_blue", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Download_green() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Download_green", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ContactUs_blue() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ContactUs_blue", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ContactUs_green() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ContactUs_green", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property VisitUs_blue() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("VisitUs_blue", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property VisitUs_green() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("VisitUs_green", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PressureAgent_Industrial() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PressureAgent_Industrial", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property VMCLogo() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("VMCLogo", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property QUALALIALogo() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("QUALALIALogo", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PProLogo() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PProLogo", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PProLogo_Tyre() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PProLogo_Tyre", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property TyreSafeLogo() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("TyreSafeLogo", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MelteFenLogo() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MelteFenLogo", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property GalviLioLogo_Tyre() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("GalviLioLogo_Tyre", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

    End Module
End Namespace
