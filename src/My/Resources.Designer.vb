Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the pictures and the icon kept in Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("SWR_Meter_USB.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property red_off() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("red_off", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property red_on() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("red_on", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property green_off() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("green_off", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property green_blink() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("green_blink", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property yellow_blink() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("yellow_blink", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property btnRed() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("btnRed", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property btnGreen() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("btnGreen", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MinimizeBlack() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MinimizeBlack", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MinimizeWhite() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MinimizeWhite", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property _1Meter_Ambra() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("_1Meter_Ambra", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property _1Meter_Ambra_Sfumato() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("_1Meter_Ambra_Sfumato", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property _1Meter_Classic() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("_1Meter_Classic", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property _2Meter_Ambra() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("_2Meter_Ambra", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property _2Meter_Ambra_Sfumato() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("_2Meter_Ambra_Sfumato", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property _2Meter_Classic() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("_2Meter_Classic", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Pannello_Digitale() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Pannello_Digitale", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property swm2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("swm2", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property swm3() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("swm3", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property foxlogo() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("foxlogo", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property serialPort() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("serialPort", resourceCulture), System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
