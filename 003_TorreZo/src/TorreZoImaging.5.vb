Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Partial Public Class GdPictureImaging
	

    ''' <summary>
    ''' Convert a grayscale image to a 1 bit per pixel (bitonal) image thanks to a threshold
    ''' </summary>
	''' <param name="ImageID">Image ID</param>
	''' <param name="Threshold">Threshold</param>
	''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    ''' <remarks>ConvertTo1Bpp will convert a grayscale image to a 1 bit-per-pixel image.
    ''' This function uses a threshold : Pixels whose red, green and blue values are all greater than <c>threshold</c> are set in the new image, all other pixels are cleared.
    ''' </remarks>
    Public Function ConvertTo1Bpp(ByVal ImageID As Integer, ByVal Threshold As Byte) As TorreZoStatus

        ' Reads the image as 32 bpp, packs one bit per pixel into a zeroed buffer, then writes
        ' that buffer into a new 1 bpp bitmap that replaces the original through
        ' UpdateGdPictureImage.
        Dim srcPointerX As Integer, srcPointerY As Integer

        Dim curPosByteX As Integer
        Dim curPosByteY As Integer

        Dim DestImageData As BitmapData
        Dim SourceImageData As BitmapData

        Dim destStride As Integer

        Dim CScan As Integer
        Dim destPointer() As Byte
        Dim Offset() As Byte

        Dim NewImageID As Integer
        Dim destScan0 As IntPtr

        Dim nBit As Integer

        ' Offset has indexes 0 to 8; index 0 is never used, and indexes 1 to 8 hold 1, 2, 4 ...
        ' 128 so that nBit can index it directly.
        ReDim Offset(8)

        If ImageID = 0 Then
            m_Stat = TorreZoStatus.GenericError
            GoTo exitFunction
        End If

        GetImageProperties(ImageID)

        Dim RectTmp As RECT

        RectTmp.Top = 0
        RectTmp.Bottom = m_CurrentImageHeight
        RectTmp.LeftRect = 0
        RectTmp.RightRect = m_CurrentImageWidth

        SourceImageData.stride = GetStrideNext32(m_CurrentImageWidth, 32)

        On Error GoTo exitFunction

        Dim SceanLine() As ColorARGB

        ReDim SceanLine(m_CurrentImageWidth * m_CurrentImageHeight - 1)
        SourceImageData.scan0 = Vb6VarPtr(SceanLine)

        Dim i As Integer

        For i = 0 To 7
            Offset(i + 1) = 2 ^ i
        Next i

        ' The source is read as 32 bpp RGB into SceanLine, one ColorARGB per pixel. A 32 bpp row
        ' is always a whole number of 4-byte units, so the loop can walk the buffer as a single
        ' run of width * height entries. SceanLine must stay allocated until the source is
        ' unlocked.
        m_Stat = BitmapLockBits(ImageID, RectTmp, ImageLockMode.ImageLockModeRead Or ImageLockMode.ImageLockModeUserInputBuffer, PixelFormat.Format32bppRgb, SourceImageData, True)

        If m_Stat <> TorreZoStatus.OK Then
            GoTo exitFunction
        End If

        m_Stat = CreateBitmapFromScan0(m_CurrentImageWidth, m_CurrentImageHeight, 0, PixelFormat.Format1bppIndexed, destScan0, NewImageID, False, False)

        If m_Stat <> TorreZoStatus.OK Then
            BitmapUnlockBits(ImageID, SourceImageData)
            GoTo exitFunction
        End If

        DestImageData.Height = m_CurrentImageHeight
        DestImageData.Width = m_CurrentImageWidth

        destStride = GetStrideNext32(m_CurrentImageWidth, 1)
        DestImageData.stride = destStride

        CScan = destStride * m_CurrentImageHeight

        ReDim destPointer(CScan - 1)

        DestImageData.scan0 = Vb6VarPtr(destPointer)

        curPosByteX = 0
        curPosByteY = 0
        nBit = 9

        For srcPointerY = 1 To m_CurrentImageHeight
            ' nBit restarts on every row because each row begins on a fresh byte at the start of
            ' its stride.
            nBit = 9
            For srcPointerX = 1 To m_CurrentImageWidth
                ' nBit runs from 8 down to 1 across each group of 8 pixels, so the first pixel of
                ' a byte takes Offset(8) = 128, the most significant bit, and the eighth takes
                ' Offset(1) = 1.
                nBit = nBit - 1

                ' A pixel is set only when all three channels are strictly above Threshold. A
                ' channel equal to Threshold clears the pixel, so Threshold 255 clears every pixel
                ' and Threshold 0 sets only pixels with no zero channel.
                If SceanLine(curPosByteY).Blue > Threshold AndAlso SceanLine(curPosByteY).Green > Threshold AndAlso SceanLine(curPosByteY).Red > Threshold Then
                    ' The byte for this pixel is the row start plus ceiling(x / 8) - 1, with
                    ' -Int(-v) acting as the ceiling. Example: x = 1 to 8 all hit byte 0 of the
                    ' row; x = 9 gives -Int(-1.125) - 1 = 1.
                    curPosByteX = destStride * (srcPointerY - 1) - Int(-(srcPointerX / 8)) - 1
                    ' Each bit is added at most once to a byte that starts at zero, so the
                    ' addition acts as setting a bit and never carries into a neighbouring pixel.
                    ' destPointer must be zero before the loop for this to hold.
                    destPointer(curPosByteX) = destPointer(curPosByteX) + Offset(nBit)
                End If

                If nBit = 1 Then
                    nBit = 9
                End If

                curPosByteY = curPosByteY + 1
            Next
        Next

        ' Taking a write lock over a user buffer and then unlocking it is what copies destPointer
        ' into the new bitmap; the pixels are only in NewImageID once BitmapUnlockBits returns OK.
        m_Stat = BitmapLockBits(NewImageID, RectTmp, ImageLockMode.ImageLockModeWrite Or ImageLockMode.ImageLockModeUserInputBuffer, PixelFormat.Format1bppIndexed, DestImageData, True)

        If m_Stat = TorreZoStatus.OK Then
            m_Stat = BitmapUnlockBits(NewImageID, DestImageData)
        End If

        ' The source lock is released on both paths, after the destination has been written or
        ' discarded.
        BitmapUnlockBits(ImageID, SourceImageData)

        If m_Stat = TorreZoStatus.OK Then
            SetImageProperties(NewImageID, False)
            ImageID = UpdateGdPictureImage(ImageID, NewImageID)
        Else
            DisposeImage(NewImageID)
        End If

        Erase destPointer

exitFunction:

        Erase SceanLine
        Array.Clear(Offset, 0, Offset.Length)

        ' Err is only set here after a jump from the error handler. Error 7 is the runtime's
        ' out-of-memory error; every other runtime error is reported as GenericError and overrides
        ' the status set so far.
        If Err.Number Then
            Select Case Err.Number
                Case 7
                    m_Stat = TorreZoStatus.OutOfMemory
                Case Else
                    m_Stat = TorreZoStatus.GenericError
            End Select
        End If

        ConvertTo1Bpp = m_Stat

    End Function

    ''' <summary>
    ''' Convert a grayscale image to a 1 bit per pixel (bitonal) image thanks to a threshold based on image luminosity
    ''' </summary>
    ''' <param name="ImageID">Image ID</param>
    ''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    ''' <remarks>Uses a threshold based on image luminosity. If you need static threshold, use ConvertTo1Bpp.</remarks>
    Public Function ConvertTo1BppLum(ByVal ImageID As Integer) As TorreZoStatus

        ' Same buffer layout and bit packing as ConvertTo1Bpp; only the per-pixel test differs.
        Dim srcPointerX As Integer, srcPointerY As Integer

        Dim curPosByteX As Integer
        Dim curPosByteY As Integer

        Dim DestImageData As BitmapData
        Dim SourceImageData As BitmapData

        Dim destStride As Integer

        Dim CScan As Integer
        Dim destPointer() As Byte
        Dim Offset() As Byte

        Dim srcROVal As Double

        Dim NewImageID As Integer
        Dim destScan0 As IntPtr

        Dim nBit As Integer

        ReDim Offset(8)

        If ImageID = 0 Then
            m_Stat = TorreZoStatus.GenericError
            GoTo exitFunction
        End If

        GetImageProperties(ImageID)

        Dim RectTmp As RECT

        RectTmp.Top = 0
        RectTmp.Bottom = m_CurrentImageHeight
        RectTmp.LeftRect = 0
        RectTmp.RightRect = m_CurrentImageWidth

        SourceImageData.stride = GetStrideNext32(m_CurrentImageWidth, 32)

        On Error GoTo exitFunction

        Dim SceanLine() As ColorARGB

        ReDim SceanLine(m_CurrentImageWidth * m_CurrentImageHeight - 1)
        SourceImageData.scan0 = Vb6VarPtr(SceanLine)

        Dim i As Integer

        For i = 0 To 7
            Offset(i + 1) = 2 ^ i
        Next i

        m_Stat = BitmapLockBits(ImageID, RectTmp, ImageLockMode.ImageLockModeRead Or ImageLockMode.ImageLockModeUserInputBuffer, PixelFormat.Format32bppRgb, SourceImageData, True)

        If m_Stat <> TorreZoStatus.OK Then
            GoTo exitFunction
        End If

        m_Stat = CreateBitmapFromScan0(m_CurrentImageWidth, m_CurrentImageHeight, 0, PixelFormat.Format1bppIndexed, destScan0, NewImageID, False, False)

        If m_Stat <> TorreZoStatus.OK Then
            BitmapUnlockBits(ImageID, SourceImageData)
            GoTo exitFunction
        End If

        DestImageData.Height = m_CurrentImageHeight
        DestImageData.Width = m_CurrentImageWidth

        destStride = GetStrideNext32(m_CurrentImageWidth, 1)
        DestImageData.stride = destStride

        CScan = destStride * m_CurrentImageHeight

        ReDim destPointer(CScan - 1)

        DestImageData.scan0 = Vb6VarPtr(destPointer)

        curPosByteX = 0
        curPosByteY = 0
        nBit = 9

        For srcPointerY = 1 To m_CurrentImageHeight
            nBit = 9
            For srcPointerX = 1 To m_CurrentImageWidth
                nBit = nBit - 1

                ' The weights 0.299, 0.587 and 0.114 sum to 1, so a gray pixel of value g scores
                ' exactly g. Example: (R, G, B) = (200, 100, 50) scores 59.8 + 58.7 + 5.7 = 124.2.
                srcROVal = (SceanLine(curPosByteY).Red * 0.299) + (SceanLine(curPosByteY).Green * 0.587) + (SceanLine(curPosByteY).Blue * 0.114)
                ' The cut-off is fixed at 140 and strict: grays up to 140 are cleared and 141 and
                ' above are set. The content of the image never moves it.
                If srcROVal > 140 Then
                    curPosByteX = destStride * (srcPointerY - 1) - Int(-(srcPointerX / 8)) - 1
                    destPointer(curPosByteX) = destPointer(curPosByteX) + Offset(nBit)
                End If

                If nBit = 1 Then
                    nBit = 9
                End If

                curPosByteY = curPosByteY + 1
            Next
        Next

        m_Stat = BitmapLockBits(NewImageID, RectTmp, ImageLockMode.ImageLockModeWrite Or ImageLockMode.ImageLockModeUserInputBuffer, PixelFormat.Format1bppIndexed, DestImageData, True)

        If m_Stat = TorreZoStatus.OK Then
            m_Stat = BitmapUnlockBits(NewImageID, DestImageData)
        End If

        BitmapUnlockBits(ImageID, SourceImageData)

        If m_Stat = TorreZoStatus.OK Then
            SetImageProperties(NewImageID, False)
            ImageID = UpdateGdPictureImage(ImageID, NewImageID)
        Else
            DisposeImage(NewImageID)
        End If

        Erase destPointer

exitFunction:

        Erase SceanLine
        Array.Clear(Offset, 0, Offset.Length)

        If Err.Number Then
            Select Case Err.Number
                Case 7
                    m_Stat = TorreZoStatus.OutOfMemory
                Case Else
                    m_Stat = TorreZoStatus.GenericError
            End Select
        End If

        ConvertTo1BppLum = m_Stat

    End Function

    ''' <summary>
    ''' This function quickly converts an ARGB Image or indexed image to an Indexed 1 bpp image (bitonal)
    ''' </summary>
    ''' <param name="ImageID">Image ID</param>
    ''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    ''' <remarks>ConvertTo1BppFast uses a fast-algorithm : Pixels whose color is pure white are set in the new image, all other pixels are cleared.</remarks>
    Public Function ConvertTo1BppFast(ByVal ImageID As Integer) As TorreZoStatus

        ' Same buffer layout and bit packing as ConvertTo1Bpp, but the pixel test is an exact
        ' match on the full 32-bit value.
        Dim srcPointerX As Integer, srcPointerY As Integer

        Dim curPosByteX As Integer
        Dim curPosByteY As Integer

        Dim DestImageData As BitmapData
        Dim SourceImageData As BitmapData

        Dim destStride As Integer

        Dim CScan As Integer
        Dim destPointer() As Byte
        Dim Offset() As Byte

        Dim NewImageID As Integer
        Dim destScan0 As IntPtr

        Dim nBit As Integer

        ReDim Offset(8)

        ' Color.White.ToArgb is opaque white with all four bytes at 255, so only a pixel equal to
        ' it in every channel, alpha included, is set.
        Dim TransColor As Integer : TransColor = Color.White.ToArgb

        On Error GoTo exitFunction

        If ImageID = 0 Then
            m_Stat = TorreZoStatus.GenericError
            GoTo exitFunction
        End If

        GetImageProperties(ImageID)

        Dim RectTmp As RECT

        RectTmp.Top = 0
        RectTmp.Bottom = m_CurrentImageHeight
        RectTmp.LeftRect = 0
        RectTmp.RightRect = m_CurrentImageWidth

        SourceImageData.stride = GetStrideNext32(m_CurrentImageWidth, 32)

        Dim SceanLine() As Integer

        ReDim SceanLine(m_CurrentImageWidth * m_CurrentImageHeight - 1)
        SourceImageData.scan0 = Vb6VarPtr(SceanLine)

        Dim i As Integer

        For i = 0 To 7
            Offset(i + 1) = 2 ^ i
        Next i

        ' The pixels are read as premultiplied ARGB. A white pixel that is not fully opaque has
        ' its colour channels scaled down by its alpha, no longer equals TransColor, and is
        ' cleared.
        m_Stat = BitmapLockBits(ImageID, RectTmp, ImageLockMode.ImageLockModeRead Or ImageLockMode.ImageLockModeUserInputBuffer, PixelFormat.Format32bppPArgb, SourceImageData, True)

        If m_Stat <> TorreZoStatus.OK Then
            GoTo exitFunction
        End If

        m_Stat = CreateBitmapFromScan0(m_CurrentImageWidth, m_CurrentImageHeight, 0, PixelFormat.Format1bppIndexed, destScan0, NewImageID, False, False)

        If m_Stat <> TorreZoStatus.OK Then
            BitmapUnlockBits(ImageID, SourceImageData)
            GoTo exitFunction
        End If

        DestImageData.Height = m_CurrentImageHeight
        DestImageData.Width = m_CurrentImageWidth

        destStride = GetStrideNext32(m_CurrentImageWidth, 1)
        DestImageData.stride = destStride

        CScan = destStride * m_CurrentImageHeight

        ReDim destPointer(CScan - 1)

        DestImageData.scan0 = Vb6VarPtr(destPointer)

        curPosByteX = 0
        curPosByteY = 0
        nBit = 9

        For srcPointerY = 1 To m_CurrentImageHeight
            nBit = 9
            For srcPointerX = 1 To m_CurrentImageWidth
                nBit = nBit - 1

                ' The whole 32-bit pixel is compared at once; any other value, however close to
                ' white, is cleared.
                If SceanLine(curPosByteY) = TransColor Then
                    curPosByteX = destStride * (srcPointerY - 1) - Int(-(srcPointerX / 8)) - 1
                    destPointer(curPosByteX) = destPointer(curPosByteX) + Offset(nBit)
                End If

                If nBit = 1 Then
                    nBit = 9
                End If

                curPosByteY = curPosByteY + 1
            Next
        Next

        m_Stat = BitmapLockBits(NewImageID, RectTmp, ImageLockMode.ImageLockModeWrite Or ImageLockMode.ImageLockModeUserInputBuffer, PixelFormat.Format1bppIndexed, DestImageData, True)

        If m_Stat = TorreZoStatus.OK Then
            m_Stat = BitmapUnlockBits(NewImageID, DestImageData)
            BitmapUnlockBits(ImageID, SourceImageData)
            If m_Stat = TorreZoStatus.OK Then
                SetImageProperties(NewImageID, False)
                ImageID = UpdateGdPictureImage(ImageID, NewImageID)
            Else
                DisposeImage(NewImageID)
            End If
        Else
            BitmapUnlockBits(ImageID, SourceImageData)
            DisposeImage(NewImageID)
        End If

        Erase destPointer

exitFunction:

        Erase SceanLine
        Array.Clear(Offset, 0, Offset.Length)

        If Err.Number Then
            Select Case Err.Number
                Case 7
                    m_Stat = TorreZoStatus.OutOfMemory
                Case Else
                    m_Stat = TorreZoStatus.GenericError
            End Select
        End If

        ConvertTo1BppFast = m_Stat

    End Function


    ''' <summary>
    ''' This function converts an ARGB Image to a 16 Colors Image (4 bpp).
    ''' </summary>
    ''' <param name="ImageID">Image ID</param>
    ''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    ''' <remarks>This function is a good way to convert an image thanks to the 16 colors halftone palette.
    ''' If you wish to use an other palette, ConvertTo4BppPal function allows you to do so.</remarks>
    Public Function ConvertTo4Bpp16(ByVal ImageID As Integer) As TorreZoStatus

        ' Maps each pixel to the nearest of 16 fixed colours and packs two palette indexes per
        ' byte.
        Dim i As Integer

        'Image Pointers
        Dim srcPointerX As Integer, srcPointerY As Integer

        Dim curPosByteY As Integer

        'Image data
        Dim DestImageData As BitmapData
        Dim SourceImageData As BitmapData

        Dim destStride As Integer

        Dim CScan As Integer
        Dim SLine() As ColorARGB
        Dim destPointer() As Byte

        Dim NewImageID As Integer
        Dim destScan0 As IntPtr

        Dim curPosByte As Integer

        Dim Red As Byte, Green As Byte, Blue As Byte

        'les variables suivantes contiennent les valeurs
        'des différences entre les couleurs
        Dim BMoins As Integer
        Dim TMoins As Integer

        Dim differenceMin As Integer
        Dim indexCouleurLaPlusProche As Byte

        Dim norm As Byte
        Dim ColorPalette As ColorPaletteARGB
        ColorPalette = Nothing
        Dim ColorValueT(255) As Integer
        Dim IndentBase16() As Byte
        ReDim IndentBase16(15)

        'TEST LIMITEUR D'ERREURS
        On Error GoTo exitFunction

        If ImageID = 0 Then
            m_Stat = TorreZoStatus.GenericError
            GoTo exitFunction
        End If

        GetImageProperties(ImageID)

        Dim RectTmp As RECT

        RectTmp.Top = 0
        RectTmp.Bottom = m_CurrentImageHeight
        RectTmp.LeftRect = 0
        RectTmp.RightRect = m_CurrentImageWidth

        'CRÉATION DE LA PALETTE

        'ON CREE LA PALETTE DE 16 COULEURS
        ColorPalette.Initialize()
        ColorPalette.flags = PaletteFlags.Halftone

        ColorPalette.Count = 16

        'BLANC PAR DEFAUT (ALPHA VALUE)
        For i = 0 To 15
            ' Entry 15 is white, 9 to 14 mix levels of 255, 1 to 7 mix levels of 128, and 8 is a
            ' 192 gray; entry 0 only gets its alpha here. The matching loop reads these same
            ' entries, so changing them changes both the palette and the mapping.
            ColorPalette.Entries(i).Alpha = 255
            If i = 15 Then
                'ON DETERMINE LES VALEURS RVB DU 16EME ELEMENT EN BLANC
                ColorPalette.Entries(i).Blue = 255
                ColorPalette.Entries(i).Green = 255
                ColorPalette.Entries(i).Red = 255
            End If
        Next i

        'ON DETERMINE LES VALEURS VRAIES
        ColorPalette.Entries(1).Blue = 128
        ColorPalette.Entries(2).Green = 128
        ColorPalette.Entries(3).Blue = 128
        ColorPalette.Entries(3).Green = 128
        ColorPalette.Entries(4).Red = 128
        ColorPalette.Entries(5).Blue = 128
        ColorPalette.Entries(5).Red = 128
        ColorPalette.Entries(6).Green = 128
        ColorPalette.Entries(6).Red = 128
        ColorPalette.Entries(7).Red = 128
        ColorPalette.Entries(7).Green = 128
        ColorPalette.Entries(7).Blue = 128
        ColorPalette.Entries(8).Red = 192
        ColorPalette.Entries(8).Green = 192
        ColorPalette.Entries(8).Blue = 192
        ColorPalette.Entries(9).Blue = 255
        ColorPalette.Entries(10).Green = 255
        ColorPalette.Entries(11).Blue = 255
        ColorPalette.Entries(11).Green = 255
        ColorPalette.Entries(12).Red = 255
        ColorPalette.Entries(13).Blue = 255
        ColorPalette.Entries(13).Red = 255
        ColorPalette.Entries(14).Green = 255
        ColorPalette.Entries(14).Red = 255

        'problèmes d'accés mémoire
        '  mis à 32 bit = 4 octets pour respecter les non débordement en mémoire
        SourceImageData.stride = GetStrideNext32(m_CurrentImageWidth, 32)

        ReDim SLine(m_CurrentImageWidth * m_CurrentImageHeight - 1)
        SourceImageData.scan0 = Vb6VarPtr(SLine)

        'ON CRÉE UN CACHE POUR LES DIFFERENCES ENTRE DEUX COULEURS
        For i = 0 To 255
            'on rempli un cache pour éviter de coûteux calculs de multiplcation
            'ce cache contient le carré de i
            ColorValueT(i) = i * i
        Next i

        'ON CRÉE UN TABLEAU QUI CONTIENT LES INDENTATION POUR 2 PIXELS
        'chaque pixel pèse 4 bits
        For i = 0 To 15
            ' The largest value is 15 * 16 = 240, which fits a Byte.
            IndentBase16(i) = CByte(i * 16)
        Next i

        'ON VA BALAYER L'IMAGE PIXEL PAR PIXEL POUR ENREGISTRER UNE VALEUR EQUIVALENTE
        'VERS LE TABLEAU DE COULEUR PALETTE A 4 BPP

        m_Stat = BitmapLockBits(ImageID, RectTmp, ImageLockMode.ImageLockModeRead Or ImageLockMode.ImageLockModeUserInputBuffer, PixelFormat.Format32bppPArgb, SourceImageData, True)

        If m_Stat <> TorreZoStatus.OK Then
            GoTo exitFunction
        End If

        'CREATION d'une IMAGE vierge
        m_Stat = CreateBitmapFromScan0(m_CurrentImageWidth, m_CurrentImageHeight, 0, PixelFormat.Format4bppIndexed, destScan0, NewImageID, False, False)

        If m_Stat <> TorreZoStatus.OK Then
            BitmapUnlockBits(ImageID, SourceImageData)
            GoTo exitFunction
        End If

        ' The palette is attached before the pixels are written, so the indexes in destPointer
        ' refer to these 16 entries.
        SetImagePaletteARGB(NewImageID, ColorPalette)

        DestImageData.Height = m_CurrentImageHeight
        DestImageData.Width = m_CurrentImageWidth

        destStride = GetStrideNext32(m_CurrentImageWidth, 4)
        DestImageData.stride = destStride

        CScan = destStride * m_CurrentImageHeight

        ReDim destPointer(CScan - 1)
        DestImageData.scan0 = Vb6VarPtr(destPointer)


        'POINTEUR D'IMAGE SOURCE
        curPosByteY = 0

        'CREATION D'UNE BOUCLE D'ANALYSE DES PIXELS DE L'IMAGE
        'VISANT AUTANT LES DONNÉES SOURCES QUE LES DONNÉES DE DESTINATION
        For srcPointerY = 1 To m_CurrentImageHeight
            For srcPointerX = 1 To m_CurrentImageWidth

                'la source est divisée en 4 pointeurs qui sont les composantes ARGB sur 1 byte chacune
                Red = SLine(curPosByteY).Red
                Green = SLine(curPosByteY).Green
                Blue = SLine(curPosByteY).Blue

                'on va maintenant balayer pour trouver la couleur la plus proche
                'possible de celle dans la source.
                '1 - on initialise avec des valeurs maxi puis on balaye la palette
                differenceMin = &H7FFFFFFF
                indexCouleurLaPlusProche = 0

                ' The distance is the squared RGB distance, taken from the ColorValueT table of
                ' squares; alpha plays no part. The largest possible sum, 3 * 255 * 255 = 195075,
                ' fits an Integer.
                For norm = 0 To 15
                    'on balaye la palette pour trouver la couleur la plus proche possible
                    TMoins = Math.Abs(CInt(ColorPalette.Entries(norm).Blue) - Blue)
                    BMoins = ColorValueT(TMoins)

                    TMoins = Math.Abs(CInt(ColorPalette.Entries(norm).Red) - Red)
                    BMoins = BMoins + ColorValueT(TMoins)

                    TMoins = Math.Abs(CInt(ColorPalette.Entries(norm).Green) - Green)
                    BMoins = BMoins + ColorValueT(TMoins)

                    ' The test is strict, so on a tie the lower palette index wins.
                    If BMoins < differenceMin Then
                        'BMoins = distance totale (0 = couleur identique)
                        'norm = index couleur palette
                        If BMoins = 0 Then
                            indexCouleurLaPlusProche = CByte(norm)
                            ' On an exact match norm is set to the last index so that Next ends
                            ' the loop; no remaining entry can score lower than 0.
                            norm = 15
                        Else
                            differenceMin = BMoins
                            indexCouleurLaPlusProche = CByte(norm)
                        End If
                    End If
                Next norm

                'maintenant qu'on a trouvé le plus proche, on calcule l'indentation
                'sur deux pixels
                If srcPointerX Mod 2 = 1 Then
                    ' Two pixels share a byte. Odd x, the left pixel of the pair, goes to the high
                    ' nibble as index * 16, and even x adds its index into the low nibble.
                    ' Example: indexes 12 then 3 give 192 + 3 = 195.
                    indexCouleurLaPlusProche = IndentBase16(indexCouleurLaPlusProche)
                End If

                'le pointeur sur l'octet de destination (2 pixels par octet)
                curPosByte = destStride * (srcPointerY - 1) - Int(-(srcPointerX / 2)) - 1

                ' The byte for this pixel is the row start plus ceiling(x / 2) - 1, so x = 1 and 2
                ' share byte 0 and x = 3 and 4 share byte 1. The addition relies on destPointer
                ' starting at zero, since each nibble is written once.
                destPointer(curPosByte) = destPointer(curPosByte) + indexCouleurLaPlusProche
                curPosByteY += 1
            Next srcPointerX
        Next srcPointerY

        m_Stat = BitmapLockBits(NewImageID, RectTmp, ImageLockMode.ImageLockModeWrite Or ImageLockMode.ImageLockModeUserInputBuffer, PixelFormat.Format4bppIndexed, DestImageData, True)

        If m_Stat = TorreZoStatus.OK Then
            m_Stat = BitmapUnlockBits(NewImageID, DestImageData)

            BitmapUnlockBits(ImageID, SourceImageData)

            If m_Stat = TorreZoStatus.OK Then
                SetImageProperties(NewImageID, False)
                ImageID = UpdateGdPictureImage(ImageID, NewImageID)
            Else
                DisposeImage(NewImageID)
            End If
        Else
            BitmapUnlockBits(ImageID, SourceImageData)
            DisposeImage(NewImageID)
        End If

        Erase destPointer

exitFunction:

        Erase SLine

        If Err.Number Then
            Select Case Err.Number
                Case 7
                    m_Stat = TorreZoStatus.OutOfMemory
                Case Else
                    m_Stat = TorreZoStatus.GenericError
            End Select
        End If

        ConvertTo4Bpp16 = m_Stat

    End Function

    ''' <summary>
    ''' This function converts an ARGB Image to a 16 Colors Image.
    ''' </summary>
    ''' <param name="ImageID">Image ID</param>
    ''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    ''' <param name="ColorEntries">ColorEntries is an array of System.Drawing.Color (in the model System.Drawing in .NET).</param>
    ''' <remarks>If you simply want to use the 16 colors halftone palette, you should check if ConvertTo4Bpp16 function makes the trick.</remarks>
    Public Function ConvertTo4BppPal(ByVal ImageID As Integer, ByRef ColorEntries() As Drawing.Color) As TorreZoStatus


        ' Same mapping and packing as ConvertTo4Bpp16, but the palette comes from ColorEntries.
        Dim i As Integer

        'Image Pointers
        Dim srcPointerX As Integer, srcPointerY As Integer

        Dim curPosByteY As Integer

        'Image data
        Dim DestImageData As BitmapData
        Dim SourceImageData As BitmapData

        Dim destStride As Integer

        Dim CScan As Integer
        Dim SLine() As ColorARGB
        Dim destPointer() As Byte

        Dim NewImageID As Integer
        Dim destScan0 As IntPtr

        Dim curPosByte As Integer

        Dim Red As Byte, Green As Byte, Blue As Byte

        'les variables suivantes contiennent les valeurs
        'des différences entre les couleurs
        Dim BMoins As Integer
        ' TMoins is a Byte here; a channel difference is 0 to 255, so it always fits.
        Dim TMoins As Byte

        Dim differenceMin As Integer
        Dim indexCouleurLaPlusProche As Byte


        Dim ColorsCount As Integer

        Dim norm As Integer
        Dim ColorPalette As ColorPaletteARGB
        ColorPalette = Nothing
        Dim ColorValueT(255) As Integer
        Dim IndentBase16() As Byte
        ReDim IndentBase16(15)

        'TEST LIMITEUR D'ERREURS
        On Error GoTo exitFunction

        If ImageID = 0 Then
            m_Stat = TorreZoStatus.GenericError
            GoTo exitFunction
        End If

        GetImageProperties(ImageID)

        Dim RectTmp As RECT

        RectTmp.Top = 0
        RectTmp.Bottom = m_CurrentImageHeight
        RectTmp.LeftRect = 0
        RectTmp.RightRect = m_CurrentImageWidth

        'CRÉATION DE LA PALETTE

        'ON CRÉE UNE PALETTE ARGB EN FONCTION D'UN TABLEAU DE COULEUR
        ColorsCount = ColorEntries.Length

        ' Only the first 16 colours are used and a longer array is cut without error. A Nothing
        ' array raises an error on the line above, which the handler reports as GenericError.
        If ColorsCount > 16 Then
            ColorsCount = 16
        End If

        ColorPalette.Initialize()
        ColorPalette.flags = PaletteFlags.Halftone

        ' With an empty array ColorsCount is 0, the palette has no entries and the matching loop
        ' never runs, so every pixel gets index 0.
        ColorPalette.Count = ColorsCount

        For i = 0 To ColorsCount - 1
            ' Alpha is copied into the palette, but the distance below uses only red, green and
            ' blue.
            ColorPalette.Entries(i).Alpha = ColorEntries(i).A
            ColorPalette.Entries(i).Blue = ColorEntries(i).B
            ColorPalette.Entries(i).Green = ColorEntries(i).G
            ColorPalette.Entries(i).Red = ColorEntries(i).R
        Next i

        'problèmes d'accés mémoire
        '  mis à 32 bit = 4 octets pour respecter les non débordement en mémoire
        SourceImageData.stride = GetStrideNext32(m_CurrentImageWidth, 32)

        ReDim SLine(m_CurrentImageWidth * m_CurrentImageHeight - 1)
        SourceImageData.scan0 = Vb6VarPtr(SLine)

        'ON CRÉE UN CACHE POUR LES DIFFERENCES ENTRE DEUX COULEURS
        For i = 0 To 255
            'on rempli un cache pour éviter de coûteux calculs de multiplcation
            'ce cache contient le carré de i
            ColorValueT(i) = i * i
        Next i

        For i = 0 To 15
            IndentBase16(i) = CByte(i * 16)
        Next i

        'ON VA BALAYER L'IMAGE PIXEL PAR PIXEL POUR ENREGISTRER UNE VALEUR EQUIVALENTE
        'VERS LE TABLEAU DE COULEUR PALETTE A 4 BPP

        m_Stat = BitmapLockBits(ImageID, RectTmp, ImageLockMode.ImageLockModeRead Or ImageLockMode.ImageLockModeUserInputBuffer, PixelFormat.Format32bppPArgb, SourceImageData, True)

        If m_Stat <> TorreZoStatus.OK Then
            GoTo exitFunction
        End If

        'CREATION DE L'IMAGE DE DESTINATION
        m_Stat = CreateBitmapFromScan0(m_CurrentImageWidth, m_CurrentImageHeight, 0, PixelFormat.Format4bppIndexed, destScan0, NewImageID, False, False)

        If m_Stat <> TorreZoStatus.OK Then
            BitmapUnlockBits(ImageID, SourceImageData)
            GoTo exitFunction
        End If

        'ON DÉFINIT LA PALETTE
        SetImagePaletteARGB(NewImageID, ColorPalette)

        DestImageData.Height = m_CurrentImageHeight
        DestImageData.Width = m_CurrentImageWidth

        destStride = GetStrideNext32(m_CurrentImageWidth, 4)
        DestImageData.stride = destStride

        CScan = destStride * m_CurrentImageHeight

        ReDim destPointer(CScan - 1)
        DestImageData.scan0 = Vb6VarPtr(destPointer)


        'POINTEUR D'IMAGE SOURCE
        curPosByteY = 0

        'CRÉATION D'UNE BOUCLE D'ANALYSE DES PIXELS DE L'IMAGE
        'VISANT AUTANT LES DONNÉES SOURCES QUE LES DONNÉES DE DESTINATION
        For srcPointerY = 1 To m_CurrentImageHeight
            For srcPointerX = 1 To m_CurrentImageWidth

                'la source est divisée en 4 pointeurs qui sont les composantes ARGB sur 1 byte chacune
                Red = SLine(curPosByteY).Red
                Green = SLine(curPosByteY).Green
                Blue = SLine(curPosByteY).Blue

                'on va maintenant balayer pour trouver la couleur la plus proche
                'possible de celle dans la source.
                '1 - on initialise avec des valeurs maxi puis on balaye la palette
                differenceMin = &H7FFFFFFF
                indexCouleurLaPlusProche = 0

                For norm = 0 To ColorsCount - 1
                    'on balaye la palette pour trouver la couleur la plus proche possible
                    TMoins = Math.Abs(CInt(ColorPalette.Entries(norm).Blue) - Blue)
                    BMoins = ColorValueT(TMoins)

                    TMoins = Math.Abs(CInt(ColorPalette.Entries(norm).Red) - Red)
                    BMoins = BMoins + ColorValueT(TMoins)

                    TMoins = Math.Abs(CInt(ColorPalette.Entries(norm).Green) - Green)
                    BMoins = BMoins + ColorValueT(TMoins)

                    If BMoins < differenceMin Then
                        'BMoins = distance totale (0 = couleur identique)
                        'norm = index couleur palette
                        If BMoins = 0 Then
                            indexCouleurLaPlusProche = CByte(norm)
                            ' Setting norm to ColorsCount ends the loop after an exact match. norm
                            ' is an Integer here, so this holds for any count up to 16.
                            norm = ColorsCount
                        Else
                            differenceMin = BMoins
                            indexCouleurLaPlusProche = CByte(norm)
                        End If
                    End If
                Next norm

                'maintenant qu'on a trouvé le plus proche, on calcule l'indentation
                'sur deux pixels
                If srcPointerX Mod 2 = 1 Then
                    indexCouleurLaPlusProche = IndentBase16(indexCouleurLaPlusProche)
                End If

                'le pointeur sur l'octet de destination (2 pixels par octet)
                curPosByte = destStride * (srcPointerY - 1) - Int(-(srcPointerX / 2)) - 1

                destPointer(curPosByte) = destPointer(curPosByte) + indexCouleurLaPlusProche
                curPosByteY += 1
            Next srcPointerX
        Next srcPointerY

        m_Stat = BitmapLockBits(NewImageID, RectTmp, ImageLockMode.ImageLockModeWrite Or ImageLockMode.ImageLockModeUserInputBuffer, PixelFormat.Format4bppIndexed, DestImageData, True)

        If m_Stat = TorreZoStatus.OK Then
            BitmapUnlockBits(ImageID, SourceImageData)
            m_Stat = BitmapUnlockBits(NewImageID, DestImageData)
            If m_Stat = TorreZoStatus.OK Then
                SetImageProperties(NewImageID, False)
                ImageID = UpdateGdPictureImage(ImageID, NewImageID)
            Else
                DisposeImage(NewImageID)
            End If
        Else
            BitmapUnlockBits(ImageID, SourceImageData)
            DisposeImage(NewImageID)
        End If

        Erase destPointer

exitFunction:

        Erase SLine

        If Err.Number Then
            Select Case Err.Number
                Case 7
                    m_Stat = TorreZoStatus.OutOfMemory
                Case Else
                    m_Stat = TorreZoStatus.GenericError
            End Select
        End If

        ConvertTo4BppPal = m_Stat

    End Function

    ''' <summary>
    ''' This function Converts an image to 16 colors by using quantization process.
    ''' </summary>
    ''' <param name="ImageID">Image ID</param>
    ''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    ''' <remarks> One of the best result can be achieved with this function as the program use directly a quantization process.
    ''' This function will try to match and optimize the original image hues into the new palette.
    ''' </remarks>
    Public Function ConvertTo4BppQ(ByVal ImageID As Integer) As TorreZoStatus

        Dim ColorPalette(0) As Color

        ' Quantizing to 16 colours first gives the image a palette fitted to its own colours. That
        ' palette is then read back and used as the fixed palette for the 4 bpp remap.
        If QuantizeImage(ImageID, 16, False, Nothing) = TorreZoStatus.OK Then
            If PaletteGet(ImageID, ColorPalette, 0) = TorreZoStatus.OK Then
                ' ConvertTo4BppPal stores its result in m_Stat, which is what this function
                ' returns, so its return value is not captured here.
                ConvertTo4BppPal(ImageID, ColorPalette)
            End If
        End If

        ConvertTo4BppQ = m_Stat

    End Function

    ''' <summary>
    ''' ConvertBitonalToGrayScale performs a colorspace change and softening for a bitonal image
    ''' </summary>
    ''' <param name="ImageID">Image ID</param>
    ''' <param name="SoftenValue">Value of softening function (0-4)</param>
    ''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    ''' <remarks>ConvertBitonalToGrayScale requires a value for the SoftenValue parameter.
    ''' The most useful value when coming from Bitonal images is 3 but 4 and 2 can be nice too.
    ''' Any value not included in the range 0 to 4 (inclusive) will cause the software to make
    ''' a default softening using a value of 3 as the SoftenValue parameter.</remarks>
    Public Function ConvertBitonalToGrayScale(ByVal ImageID As Integer, ByVal SoftenValue As Integer) As TorreZoStatus


        ' The image is converted to 24 bpp first; if that fails, nothing else runs and that status
        ' is returned.
        m_Stat = ConvertTo24BppRGB(ImageID)

        If m_Stat <> TorreZoStatus.OK Then
            ConvertBitonalToGrayScale = m_Stat
            Exit Function
        End If

        ' The status of the softening step is not checked; only the 24 bpp conversion and
        ' GrayScale8Bpp decide the result.
        FxSoften(ImageID, SoftenValue)

        m_Stat = GrayScale8Bpp(ImageID, 3)


        ConvertBitonalToGrayScale = m_Stat

    End Function


    ''' <summary>
    ''' ConvertTo8BppGrayScale allows you to make a colorspace change to grayscale for any image with an indexed palette. (Like Indexed, 1 bit to 8 bit)
    ''' </summary>
    ''' <param name="ImageID">Image ID</param>
    ''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    Public Function ConvertTo8BppGrayScale(ByVal ImageID As Integer) As TorreZoStatus
        Return Me.GrayScale8Bpp(ImageID, 2)
    End Function

    ''' <summary>
    ''' ConvertTo8BppGrayScale allows you to make a colorspace change to grayscale for any image with an indexed palette
    ''' This function offers you a better quality of conversion vs other ConvertTo8BppGrayScale but it will also take a little bit more time.
    ''' </summary>
    ''' <param name="ImageID">Image ID</param>
    ''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    ''' <remarks>In this function is automatically applied a principal component analysis algorithm</remarks>
    Public Function ConvertTo8BppGrayScaleAdv(ByVal ImageID As Integer) As TorreZoStatus
        Return Me.GrayScale8Bpp(ImageID, 1)
    End Function

    ''' <summary>
    ''' This function converts an ARGB Image to 216 Colors Image (8bpp).
    ''' </summary>
    ''' <param name="ImageID">Image ID</param>
    ''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    ''' <remarks>This palette is very poorly efficient with the human eye.
    ''' It has been created for old video cards.
    ''' With VGA standards, this is a very good process, you should probably look to ConvertTo8BppQ for an optimized result if you won't your images to be displayed on VGA Video systems.</remarks>
    Public Function ConvertTo8Bpp216(ByVal ImageID As Integer) As TorreZoStatus

        ' Maps each channel to one of six levels and writes the combined index into a padded 8 bpp
        ' buffer.
        Dim p As Integer
        Dim x As Integer, y As Integer

        'Image Pointers
        Dim srcPointerX As Integer, srcPointerY As Integer

        'Image data
        Dim DestImageData As BitmapData
        Dim SourceImageData As BitmapData

        Dim SourceStride As Integer

        Dim CScan As Integer
        Dim SLine() As ColorARGB

        Dim Shades() As Byte
        Dim CorrectionTableBlue() As Byte
        Dim Valeur As Byte
        Dim Reste As Integer

        Dim NewImageID As Integer
        Dim destScan0 As IntPtr

        Dim sourcePosByte As Integer
        Dim destPosByte As Integer

        Dim destPointer1(0) As Byte

        Dim ColorPalette As ColorPalette
        ColorPalette = Nothing

        ReDim Shades(5)
        ReDim CorrectionTableBlue(255)

        On Error GoTo exitFunction

        If ImageID = 0 Then
            m_Stat = TorreZoStatus.GenericError
            GoTo exitFunction
        End If

        GetImageProperties(ImageID)

        Dim RectTmp As RECT

        RectTmp.Top = 0
        RectTmp.Bottom = m_CurrentImageHeight
        RectTmp.LeftRect = 0
        RectTmp.RightRect = m_CurrentImageWidth

        Shades(0) = 0
        Shades(1) = 51
        Shades(2) = 102
        Shades(3) = 153
        Shades(4) = 204
        Shades(5) = 255

        'CREATION DE LA PALETTE
        'Le code suivant réparti les valeurs équidistantes
        ColorPalette.Initialize()
        ColorPalette.flags = PaletteFlags.Halftone

        ' Only 216 of the 256 possible indexes are defined, and the pixel loop never produces an
        ' index above 215.
        ColorPalette.Count = 216

        'TABLEAU NOIR => Blanc, 6 TABLEAUX DE COULEUR
        For x = 0 To 5
            For y = 0 To 5
                For p = 0 To 5
                    ' This layout has to agree with the pixel loop, which builds the index as red
                    ' level + 6 * green level + 36 * blue level; x, y and p must therefore fall on
                    ' the red, green and blue channels of the entry in that order, or every pixel
                    ' lands on the wrong colour.
                    ColorPalette.Entries(x + (6 * y) + (p * 36)) = ARGB(255, Shades(x), Shades(y), Shades(p)).ToArgb
                Next
            Next
        Next

        For x = 0 To 255
            ' Each channel value is rounded to the nearest of the six shades, 0 to 5. Example: 25
            ' / 51 = 0.49 gives 0, 26 / 51 = 0.51 gives 1, 128 / 51 = 2.51 gives 3. Because 51 is
            ' odd, no value from 0 to 255 lands exactly on .5, so rounding ties never occur.
            CorrectionTableBlue(x) = CByte(x / 51)
        Next x

        SourceStride = GetStrideNext32(m_CurrentImageWidth, 32)
        SourceImageData.stride = SourceStride

        ReDim SLine(m_CurrentImageWidth * m_CurrentImageHeight - 1)
        SourceImageData.scan0 = Vb6VarPtr(SLine)

        m_Stat = BitmapLockBits(ImageID, RectTmp, ImageLockMode.ImageLockModeRead Or ImageLockMode.ImageLockModeUserInputBuffer, PixelFormat.Format32bppPArgb, SourceImageData, True)

        If m_Stat <> TorreZoStatus.OK Then
            GoTo exitFunction
        End If

        ' Reste is the padding that rounds an 8 bpp row up to a multiple of 4 bytes, always 0 to
        ' 3, using -Int(-v) as a ceiling. Example: width 10 gives ceiling(10 / 4) * 4 = 12, so
        ' Reste = 2 and each destination row is 12 bytes.
        Reste = CInt(-Int(-(m_CurrentImageWidth / 4)) * 4 - m_CurrentImageWidth)
        ' From here on SourceStride holds the destination 8 bpp row length, not the 32 bpp source
        ' stride set above; it sizes CScan and becomes DestImageData.stride.
        SourceStride = (m_CurrentImageWidth + Reste)

        CScan = SourceStride * m_CurrentImageHeight
        ReDim destPointer1(CScan - 1)

        sourcePosByte = 0
        For srcPointerY = 1 To m_CurrentImageHeight
            For srcPointerX = 1 To m_CurrentImageWidth
                ' The source buffer is packed with no gap between rows, while each destination row
                ' carries Reste padding, so every earlier row shifts the index by Reste. Example:
                ' width 10, third row, first pixel: source index 20, destination 20 + 2 * 2 = 24 =
                ' 2 * 12.
                destPosByte = sourcePosByte + (srcPointerY - 1) * Reste
                ' The palette index is red level + 6 * green level + 36 * blue level, each level 0
                ' to 5, so it ranges 0 to 215 and fits a Byte. Example: (R, G, B) = (255, 128, 0)
                ' gives levels 5, 3 and 0, and index 5 + 18 + 0 = 23.
                Valeur = CorrectionTableBlue(SLine(sourcePosByte).Blue) * 36 + CorrectionTableBlue(SLine(sourcePosByte).Green) * 6 + CorrectionTableBlue(SLine(sourcePosByte).Red)
                destPointer1(destPosByte) = Valeur
                sourcePosByte = sourcePosByte + 1
            Next srcPointerX
        Next srcPointerY

        BitmapUnlockBits(ImageID, SourceImageData)

        ' SLine is released once the source is unlocked, before the 8 bpp bitmap is created.
        Erase SLine

        If m_Stat = TorreZoStatus.OK Then

            m_Stat = CreateBitmapFromScan0(m_CurrentImageWidth, m_CurrentImageHeight, 0, PixelFormat.Format8bppIndexed, destScan0, NewImageID, False, False)

            If m_Stat <> TorreZoStatus.OK Then
                GoTo exitFunction
            End If

            ' The palette is attached before the pixels are written, so the indexes in
            ' destPointer1 refer to this layout.
            SetImagePalette(NewImageID, ColorPalette)

            DestImageData.Height = m_CurrentImageHeight
            DestImageData.Width = m_CurrentImageWidth

            ' The destination uses the padded 8 bpp row length built from Reste, matching how
            ' destPointer1 was filled.
            DestImageData.stride = SourceStride
            DestImageData.scan0 = Vb6VarPtr(destPointer1)

            m_Stat = BitmapLockBits(NewImageID, RectTmp, ImageLockMode.ImageLockModeWrite Or ImageLockMode.ImageLockModeUserInputBuffer, PixelFormat.Format8bppIndexed, DestImageData, True)

            If m_Stat = TorreZoStatus.OK Then
                m_Stat = BitmapUnlockBits(NewImageID, DestImageData)
                If m_Stat <> TorreZoStatus.OK Then
                    DisposeImage(NewImageID)
                End If
            Else
                DisposeImage(NewImageID)
            End If

        End If

        If m_Stat = TorreZoStatus.OK Then
            SetImageProperties(NewImageID, False)
            ImageID = UpdateGdPictureImage(ImageID, NewImageID)
        End If

        Erase destPointer1

exitFunction:

        If Err.Number Then
            Select Case Err.Number
                Case 7
                    m_Stat = TorreZoStatus.OutOfMemory
                Case Else
                    m_Stat = TorreZoStatus.GenericError
            End Select
        End If

        ConvertTo8Bpp216 = m_Stat

    End Function

    ''' <summary>
    ''' Converts an ARGB Image to a Color-reduced Image (8 bit-per-pixel) and create an adaptative palette.
    ''' The image uses its own palette so is lightweighter than an original image.
    ''' </summary>
    ''' <param name="ImageID">Image ID</param>
    ''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    ''' <remarks>This function will try to match and optimize the original image hues into the new palette.
    ''' TorreZo use a very efficient method for color-detection.
    ''' The quantization process is very fast even on big images.
    ''' The image you get after this job can show a larger palette if displayed in "True Color".</remarks>
    Public Function ConvertTo8BppQ(ByVal ImageID As Integer) As TorreZoStatus
        ' 256 colours is the default palette size for the 8 bpp conversion.
        Return ConvertTo8BppQ(ImageID, 256)
    End Function

    ''' <summary>
    ''' This function converts a 32 bit-per-pixel ARGB Image to a 8 bit-per-pixel <b>indexed</b> image and create an adaptative palette.
    ''' The color-reduced Image will then use its own palette so it will be more lightweighter than the original image.
    ''' </summary>
    ''' <param name="ImageID">Image ID</param>
    ''' <param name="MaxColors">Maximum color depth.</param>
    ''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    ''' <remarks>This function will try to match and optimize the original image hues into the new palette.
    ''' TorreZo use a very efficient method for color-detection.
    ''' The quantization process is very fast even on big images.
    ''' The image you get after this job can show a larger palette if displayed in "True Color".
    ''' Unless needed (i.e. balance between lightness and quality), you should always avoid changing MaxColors.
    ''' </remarks>
    Public Function ConvertTo8BppQ(ByVal ImageID As Integer, ByVal MaxColors As Integer) As TorreZoStatus

        Dim TransColor As Drawing.Color
        ' TransColor is left at the default Color value and is passed together with False.
        Return QuantizeImage(ImageID, MaxColors, False, TransColor)

    End Function

    ''' <summary>
    ''' This function converts any image to 16 bits per pixel image (5 bits for red, green and blue) with RGB555 standards.
    ''' </summary>
    ''' <param name="ImageID">Image ID</param>
    ''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    Public Function ConvertTo16BppRGB555(ByVal ImageID As Integer) As TorreZoStatus
        ' The status is kept in m_Stat as well as returned, as in the other converters.
        m_Stat = modMain.ConvertPixelFormat(ImageID, PixelFormat.Format16bppRgb555, False, 0, True)
        Return m_Stat
    End Function

    ''' <summary>
    ''' This function converts any image to 16 bits per pixel image (5 bits for red and blue and 6 bits for green) with RGB565 standards.
    ''' </summary>
    ''' <param name="ImageID">Image ID</param>
    ''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    Public Function ConvertTo16BppRGB565(ByVal ImageID As Integer) As TorreZoStatus
        m_Stat = modMain.ConvertPixelFormat(ImageID, PixelFormat.Format16bppRgb565, False, 0, True)
        Return m_Stat
    End Function

    ''' <summary>
    ''' This function converts any image to 24 bits per pixel image (8 bits for red, green and blue.
    ''' </summary>
    ''' <param name="ImageID">Image ID</param>
    ''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    Public Function ConvertTo24BppRGB(ByVal ImageID As Integer) As TorreZoStatus
        m_Stat = modMain.ConvertPixelFormat(ImageID, PixelFormat.Format24bppRgb, False, 0, True)
        Return m_Stat
    End Function

    ''' <summary>
    ''' This function converts any image to 32 bits per pixel image (8 bits for alpha, red, green and blue.
    ''' </summary>
    ''' <param name="ImageID">Image ID</param>
    ''' <returns>Possible values are:<ul>
    ''' <li><b>OK</b></li>
    ''' <li><b>OutOfMemory</b></li>
    ''' <li><b>GenericError</b></li>
    ''' <li><b>BadImageFormat</b></li>
    ''' <li><b>AccessDenied</b></li>
    ''' <li><b>TooManyImages</b></li>
    ''' <li><b>InvalidParameter</b></li>
    ''' </ul></returns>
    Public Function ConvertTo32BppARGB(ByVal ImageID As Integer) As TorreZoStatus
        m_Stat = modMain.ConvertPixelFormat(ImageID, PixelFormat.Format32bppArgb, False, 0, True)
        Return m_Stat
    End Function


End Class
