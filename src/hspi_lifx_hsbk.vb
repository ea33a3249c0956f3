' Converts an HTML color string into hue, saturation and brightness, each scaled to 0-65535. The
' three are held as Single, while hue is exposed as a whole number.
Imports System.Drawing.Color

Public Class hspi_lifx_hsbk
    Private _hue As Single = 0
    Private _saturation As Single = 0
    Private _brightness As Single = 0
    Private _color As String = String.Empty

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Values are stored as passed, without the scaling SetColor applies.
    ''' </summary>
    Public Sub New(ByVal hue As UInt16, ByVal saturation As Single, ByVal brightness As Single)
        Me._hue = hue
        Me._saturation = saturation
        Me._brightness = brightness
    End Sub

    Public Property Hue As UInt16
        Get
            Return _hue
        End Get
        Set(value As UInt16)
            _hue = value
        End Set
    End Property

    Public Property Saturation As Single
        Get
            Return _saturation
        End Get
        Set(value As Single)
            _saturation = value
        End Set
    End Property

    Public Property Brightness As Single
        Get
            Return _brightness
        End Get
        Set(value As Single)
            _brightness = value
        End Set
    End Property

    Public Sub SetColor(ByVal htmlColor As String)
        Try
            ' Unparseable text makes FromHtml throw, which lands in the fallback below.
            Dim rgb As System.Drawing.Color = System.Drawing.ColorTranslator.FromHtml(htmlColor)

            Dim maxrgb As Integer = Math.Max(rgb.R, Math.Max(rgb.G, rgb.B))
            Dim minrgb As Integer = Math.Min(rgb.R, Math.Min(rgb.G, rgb.B))

            ' GetHue returns 0 up to but not including 360, so 120 degrees becomes 21845.
            _hue = CType(rgb.GetHue / 360.0 * 65535.0, Single)
            ' Saturation and brightness as HSB has them: the spread of the channels over the largest
            ' one, and the largest channel.
            _saturation = CType(If(maxrgb = 0, 0, (maxrgb - minrgb) / maxrgb * 65535), Single)
            ' For gray #808080 the largest channel is 128, giving 128/255*65535 = 32896; with min
            ' equal to max, saturation is 0.
            _brightness = CType(maxrgb / 255 * 65535, Single)
        Catch ex As Exception
            ' Any failure falls back to zero hue and saturation at full brightness.
            _hue = 0
            _saturation = 0
            _brightness = 65535
            Exit Sub
        End Try
    End Sub

End Class
