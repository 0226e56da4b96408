''' <summary>
''' Palette and crop members that the other parts of the class call.
''' </summary>
Partial Public Class GdPictureImaging

    ''' <summary>
    ''' Fills ColorEntries with the palette of an indexed image and EntriesCount with its size.
    ''' </summary>
    Function PaletteGet(ByVal ImageID As Integer, ByRef ColorEntries() As Color, ByRef EntriesCount As Integer) As TorreZoStatus
        Dim oPalette As New modTypes.ColorPalette
        m_Stat = modMain.GetImagePalette(ImageID, oPalette)
        If m_Stat = TorreZoStatus.OK Then
            EntriesCount = oPalette.Count
            If EntriesCount > 0 Then
                ReDim ColorEntries(EntriesCount - 1)
                For i As Integer = 0 To EntriesCount - 1
                    ColorEntries(i) = Color.FromArgb(oPalette.Entries(i))
                Next
            End If
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Replaces the palette of an indexed image by ColorEntries.
    ''' </summary>
    Function PaletteSet(ByVal ImageID As Integer, ByVal ColorEntries() As Color) As TorreZoStatus
        If Not IsPixelFormatIndexed(ImageID) Then
            m_Stat = TorreZoStatus.NotIndexedPixelFormat
            Return m_Stat
        End If
        If ColorEntries Is Nothing OrElse ColorEntries.Length = 0 OrElse ColorEntries.Length > 256 Then
            m_Stat = TorreZoStatus.InvalidParameter
            Return m_Stat
        End If
        Dim oPalette As New modTypes.ColorPalette
        Dim bHasAlpha As Boolean = False
        oPalette.Initialize()
        oPalette.Count = ColorEntries.Length
        For i As Integer = 0 To ColorEntries.Length - 1
            oPalette.Entries(i) = ColorEntries(i).ToArgb
            If ColorEntries(i).A < 255 Then bHasAlpha = True
        Next
        oPalette.flags = If(bHasAlpha, Imaging.PaletteFlags.HasAlpha, Imaging.PaletteFlags.Halftone)
        m_Stat = modMain.SetImagePaletteEx(ImageID, oPalette)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Crops the image to the area Left, Top, Width, Height (pixels), which must lie inside it.
    ''' The image keeps its identifier.
    ''' </summary>
    Public Function Crop(ByVal ImageID As Integer, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer) As TorreZoStatus
        If Not modUnlock.CheckLicenseImageProc() Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If Left < 0 OrElse Top < 0 OrElse Width <= 0 OrElse Height <= 0 OrElse Left + Width > GetWidth(ImageID) OrElse Top + Height > GetHeight(ImageID) Then
            m_Stat = TorreZoStatus.InvalidParameter
            Return m_Stat
        End If
        Dim nNewImage As Integer
        m_Stat = modMain.CloneBitmapAreaI(Left, Top, Width, Height, CInt(GetPixelFormat(ImageID)), ImageID, nNewImage)
        If m_Stat = TorreZoStatus.OK Then modMain.UpdateGdPictureImage(ImageID, nNewImage)
        Return m_Stat
    End Function

End Class
