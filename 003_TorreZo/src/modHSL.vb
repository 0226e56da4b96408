''' <summary>
''' HSL colour conversions. Hue is counted in sextants (0 to 6: 0 red, 1 yellow, 2 green, 3 cyan,
''' 4 blue, 5 magenta), saturation and lightness run from 0 to 1.
''' </summary>
Friend Module modHSL

    ''' <summary>
    ''' Brings a hue on the 0..240 scale (40 units a sextant) back into 0..239, so that dividing the
    ''' result by 40 gives a sextant hue.
    ''' </summary>
    Friend Function RotateH40(ByVal Hue As Integer) As Integer
        Return ((Hue Mod 240) + 240) Mod 240
    End Function

    Friend Sub RGBtoHSL(ByVal Red As Byte, ByVal Green As Byte, ByVal Blue As Byte, ByRef Hue As Single, ByRef Saturation As Single, ByRef Lightness As Single)
        Dim r As Single = Red / 255.0F, g As Single = Green / 255.0F, b As Single = Blue / 255.0F
        Dim nMax As Single = Math.Max(r, Math.Max(g, b)), nMin As Single = Math.Min(r, Math.Min(g, b))
        Dim d As Single = nMax - nMin
        Lightness = (nMax + nMin) / 2
        If d = 0 Then
            Hue = 0
            Saturation = 0
            Return
        End If
        Saturation = If(Lightness <= 0.5F, d / (nMax + nMin), d / (2 - nMax - nMin))
        If r = nMax Then
            Hue = (g - b) / d
        ElseIf g = nMax Then
            Hue = 2 + (b - r) / d
        Else
            Hue = 4 + (r - g) / d
        End If
        If Hue < 0 Then Hue += 6
    End Sub

    Friend Sub HSLtoRGB(ByVal Hue As Single, ByVal Saturation As Single, ByVal Lightness As Single, ByRef Red As Byte, ByRef Green As Byte, ByRef Blue As Byte)
        Lightness = Math.Max(0, Math.Min(1, Lightness))
        Saturation = Math.Max(0, Math.Min(1, Saturation))
        If Saturation = 0 Then
            Red = CByte(Lightness * 255) : Green = Red : Blue = Red
            Return
        End If
        Dim q As Single = If(Lightness <= 0.5F, Lightness * (1 + Saturation), Lightness + Saturation - Lightness * Saturation)
        Dim p As Single = 2 * Lightness - q
        Dim h As Single = Hue - 6 * CSng(Math.Floor(Hue / 6))
        Red = CByte(255 * HueToChannel(p, q, h + 2))
        Green = CByte(255 * HueToChannel(p, q, h))
        Blue = CByte(255 * HueToChannel(p, q, h - 2))
    End Sub

    Private Function HueToChannel(ByVal p As Single, ByVal q As Single, ByVal h As Single) As Single
        If h < 0 Then h += 6
        If h >= 6 Then h -= 6
        If h < 1 Then Return p + (q - p) * h
        If h < 3 Then Return q
        If h < 4 Then Return p + (q - p) * (4 - h)
        Return p
    End Function
End Module
