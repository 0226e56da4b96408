' Holds the shared instance state of the imaging class and several internal helpers: a resize
' routine, a pixel-by-pixel image comparison, lazy OCR creation, construction and disposal. Images
' are passed around as integer handles that the global bitmap manager resolves. Most helpers
' report their outcome through the shared m_Stat field as well as through their return value. The
' constructor creates the filter, ADR and four barcode reader objects, and Dispose later clears
' the readers along with the printer object built at field initialisation. Resizing draws the
' source onto a new bitmap and, for indexed sources, converts the result back to the original bit
' depth.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Drawing2D

Partial Public NotInheritable Class GdPictureImaging
    Implements IDisposable

#Region "Members"

    Private m_LastPath As String = ""
    Private m_Disposed As Boolean = False
    Private m_TesseractPdfOCRCreatorCount As Integer = 0
    Private m_OpenGifMPAsReadOnly As Boolean
    Private m_PdfMeasureUnit As PdfMeasurementUnit = PdfMeasurementUnit.PdfMeasurementUnitPoint
    Private m_TesseractOCRPassCount As Integer = 1
    ''' <summary>
    ''' Created with each instance; Dispose calls its Dispose on the first disposal.
    ''' </summary>
    Private m_Printer As New cPrinter
    Private m_HttpBufferSize As Integer = 4096
    Private m_FtpPassiveMode As Boolean = True
    Private m_FontUnit As UnitMode
    Private m_ADR As cADR
    ''' <summary>
    ''' Set by CheckTesseractObject when it runs, so the OCR object is created there at most once.
    ''' </summary>
    Private m_TesseractOCRLoaded As Boolean

#End Region

#Region "Methods"

#Region "resizeImage"

    ''' <summary>
    ''' Resizes image nImage into a newly created image returned through nNewImage and returns the
    ''' final status. Passing PixelFormat.Undefined keeps the source format, and bKeepTags copies
    ''' the source's property tags to the result. A zero nImage gives InvalidParameter at once.
    ''' </summary>
    Friend Function GetResizedGdPictureImageInternal(ByVal nImage As Integer, ByRef nNewImage As Integer, ByVal nNewImageWidth As Integer, ByVal nNewImageHeight As Integer, ByVal InterpolationMode As System.Drawing.Drawing2D.InterpolationMode, Optional ByVal TopixelFormat As System.Drawing.Imaging.PixelFormat = System.Drawing.Imaging.PixelFormat.Undefined, Optional ByVal bKeepTags As Boolean = True) As TorreZoStatus
        If nImage <> 0 Then

            Dim propItemIm As BitmapProperties
            If bKeepTags Then
                ' Read before anything else so the tags can be written onto the new image at the
                ' end; m_PreserveTags is passed through to the property reader.
                propItemIm = ImageMGRGlobals.GetBitmapProperties(nImage, m_PreserveTags)
            End If

            Dim fHorizontalResolution As Single
            Dim fVerticalResolution As Single
            Dim nWidth As Integer
            Dim nHeight As Integer
            Dim pf As PixelFormat
            Dim BitDepth As Integer
            Dim IsIndexed As Boolean
            Dim bIsMonochrome, bUseMask As Boolean
            Dim ColorMask As Color = Color.Transparent

            ' The original size and resolution are kept so the resolution of the result can be
            ' rescaled once it exists.
            TorsaLio.Globals.GdPictureBitmapManager.GetHorizontalResolution(nImage, fHorizontalResolution)
            TorsaLio.Globals.GdPictureBitmapManager.GetVerticalResolution(nImage, fVerticalResolution)
            TorsaLio.Globals.GdPictureBitmapManager.GetWidth(nImage, nWidth)
            TorsaLio.Globals.GdPictureBitmapManager.GetHeight(nImage, nHeight)

            pf = TorsaLio.Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(nImage)

            ' Sixteen slots, enough for a full 4bpp palette. They are filled only for 4bpp sources
            ' and handed to ConvertTo4BppPal after drawing.
            Dim ConvertPalette(15) As Color

            ' BitDepth and IsIndexed are only worked out here. When the caller names a target
            ' format, the result is therefore never converted back to a palette afterwards.
            If TopixelFormat = PixelFormat.Undefined Then
                BitDepth = TorsaLio.Globals.GdPictureBitmapManager.BitDepthFromPixelFormat(pf)
                IsIndexed = TorsaLio.Globals.GdPictureBitmapManager.IsPixelFormatIndexed(pf)

                If IsIndexed Then
                    ' GDI+ cannot give a Graphics context for an indexed bitmap, so drawing
                    ' happens in 24bpp and the palette form is rebuilt after the resize.
                    TopixelFormat = PixelFormat.Format24bppRgb 'To avoid quantization
                    Dim ColorPalette As modTypes.ColorPaletteARGB
                    If (TorsaLio.Globals.GdPictureBitmapManager.GetImagePaletteARGB(nImage, ColorPalette) = TorreZoStatus.OK) Then
                        Select Case pf
                            Case PixelFormat.Format4bppIndexed
                                For index As Integer = 0 To ColorPalette.Count - 1
                                    ConvertPalette(index) = Color.FromArgb(ColorPalette.Entries(index).Alpha, ColorPalette.Entries(index).Red, ColorPalette.Entries(index).Green, ColorPalette.Entries(index).Blue)
                                Next
                            Case PixelFormat.Format8bppIndexed
                                ' Assumes grayscale and clears the flag as soon as an entry has
                                ' differing red, green and blue. The first entry with alpha 0
                                ' becomes the mask colour with alpha raised to 255, e.g. entry
                                ' (0,10,10,10) gives mask (255,10,10,10).
                                bIsMonochrome = True
                                bUseMask = False
                                For index As Integer = 0 To ColorPalette.Count - 1
                                    With ColorPalette.Entries(index)
                                        If Not (.Red = .Blue And .Red = .Green) Then bIsMonochrome = False
                                        If Not bUseMask And .Alpha = 0 Then
                                            bUseMask = True
                                            ColorMask = Color.FromArgb(255, ColorPalette.Entries(index).Red, ColorPalette.Entries(index).Green, ColorPalette.Entries(index).Blue)
                                        End If
                                    End With
                                Next
                        End Select
                    End If
                Else
                    TopixelFormat = pf
                End If
            End If

            Dim nOutGraphicsPointer As System.IntPtr
            Dim nAttributesPointer As System.IntPtr

            m_Stat = TorsaLio.Globals.GdPictureBitmapManager.CreateImageAttributes(nAttributesPointer)
            If m_Stat = TorreZoStatus.OK Then
                ' TileFlipXY mirrors the source beyond its edges, so interpolating filters sample
                ' mirrored pixels at the borders instead of blending in the cleared background.
                m_Stat = TorsaLio.Globals.GdPictureBitmapManager.SetImageAttributesWrapMode(nAttributesPointer, WrapMode.TileFlipXY, 0, 0)
                If m_Stat = TorreZoStatus.OK Then

                    m_Stat = TorsaLio.Globals.GdPictureBitmapManager.CreateBitmapFromScan0(nNewImageWidth, nNewImageHeight, 0, TopixelFormat, New System.IntPtr, nNewImage, False)
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = TorsaLio.Globals.GdPictureBitmapManager.GetImageGraphicsContext(nNewImage, nOutGraphicsPointer, TopixelFormat, False)
                        If m_Stat = TorreZoStatus.OK Then
                            ' The canvas starts as ColorMask: transparent by default, or the
                            ' opaque mask colour found in an 8bpp palette, which the later
                            ' quantization is told to treat as the mask.
                            TorsaLio.Globals.GdPictureBitmapManager.GraphicsClear(nOutGraphicsPointer, ColorMask.ToArgb())
                            TorsaLio.Globals.GdPictureBitmapManager.SetInterpolationMode(nOutGraphicsPointer, InterpolationMode)
                            TorsaLio.Globals.GdPictureBitmapManager.SetSmoothingMode(nOutGraphicsPointer, SmoothingMode.None)
                            ' PixelOffsetMode.Half makes GDI+ sample at pixel centres; for nearest
                            ' neighbour the context's default offset is kept.
                            If InterpolationMode <> System.Drawing.Drawing2D.InterpolationMode.NearestNeighbor Then
                                TorsaLio.Globals.GdPictureBitmapManager.SetPixelOffsetMode(nOutGraphicsPointer, PixelOffsetMode.Half)
                            End If
                            ' The full source rectangle is mapped onto the whole new bitmap. On
                            ' failure the drawing defaults are restored and a plain draw without
                            ' attributes is tried. If that also fails, the context and the new
                            ' image are released so the thumbnail attempt below runs.
                            m_Stat = TorsaLio.Globals.GdPictureBitmapManager.DrawImageRectRectI(nOutGraphicsPointer, nImage, 0, 0, nNewImageWidth, nNewImageHeight, 0, 0, GetWidth(nImage), GetHeight(nImage), GraphicsUnit.Pixel, nAttributesPointer)
                            If m_Stat <> TorreZoStatus.OK Then
                                TorsaLio.Globals.GdPictureBitmapManager.SetDrawingDefault(nOutGraphicsPointer)
                                m_Stat = TorsaLio.Globals.GdPictureBitmapManager.DrawImageRectI(nOutGraphicsPointer, nImage, 0, 0, nNewImageWidth, nNewImageHeight)
                                If m_Stat <> TorreZoStatus.OK Then
                                    TorsaLio.Globals.GdPictureBitmapManager.DeleteGraphics(nOutGraphicsPointer)
                                    nOutGraphicsPointer = IntPtr.Zero
                                    TorsaLio.Globals.GdPictureBitmapManager.DisposeImage(nNewImage)
                                    nNewImage = 0
                                End If
                            End If
                            If nOutGraphicsPointer <> IntPtr.Zero Then
                                TorsaLio.Globals.GdPictureBitmapManager.DeleteGraphics(nOutGraphicsPointer)
                            End If
                        Else
                            TorsaLio.Globals.GdPictureBitmapManager.DisposeImage(nNewImage)
                            nNewImage = 0
                        End If
                    Else
                        nNewImage = 0
                    End If

                    ' Any failure above leaves nNewImage at 0, which makes GetImageThumbnail the
                    ' last attempt; its status becomes the status carried forward.
                    If nNewImage = 0 Then
                        m_Stat = TorsaLio.Globals.GdPictureBitmapManager.GetImageThumbnail(nImage, nNewImageWidth, nNewImageHeight, nNewImage)
                        If m_Stat <> TorreZoStatus.OK Then
                            nNewImage = 0
                        End If
                    End If

                    If nNewImage <> 0 Then
                        If bKeepTags Then
                            ImageMGRGlobals.SetBitmapProperties(nNewImage, propItemIm)
                        End If

                        ' Resolution is scaled by the size ratio so the physical size stays the
                        ' same. For example, 300 dpi at 2000 pixels wide resized to 1000 gives 150
                        ' dpi. The guard prevents division by zero.
                        If nNewImageHeight > 0 And nNewImageWidth > 0 And nWidth > 0 And nHeight > 0 Then
                            TorsaLio.Globals.GdPictureBitmapManager.SetResolution(nNewImage, CType(fHorizontalResolution * (CType(nNewImageWidth, Double) / CType(nWidth, Double)), Single), CType(fVerticalResolution * (CType(nNewImageHeight, Double) / CType(nHeight, Double)), Single), True)
                        End If


                        ' Restores an indexed source's depth. 1bpp and 4bpp go to their
                        ' converters, with 4bpp using the saved palette. 8bpp becomes 8bpp
                        ' grayscale when every palette entry was gray, and otherwise goes through
                        ' 256-colour quantization that honours the transparency mask.
                        If IsIndexed Then
                            Select Case BitDepth
                                Case 1
                                    Me.ConvertTo1Bpp(nNewImage)
                                Case 4
                                    With Me
                                        .ConvertTo4BppPal(nNewImage, ConvertPalette)
                                    End With
                                Case 8
                                    If bIsMonochrome Then
                                        With Me
                                            .GrayScale8Bpp(nNewImage, 3)
                                        End With
                                    Else
                                        With Me
                                            .m_Stat = TorsaLio.Globals.GdPictureBitmapManager.Quantization(nNewImage, 256, bUseMask, ColorMask, PixelFormat.Format8bppIndexed, 0)
                                        End With
                                    End If
                            End Select
                        End If
                    End If
                End If

                ' Once created, the attributes are freed whether or not the resize succeeded.
                TorsaLio.Globals.GdPictureBitmapManager.DisposeImageAttributes(nAttributesPointer)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        ' m_Stat holds the status of the last step above that assigned it, such as the
        ' quantization for colour 8bpp sources.
        Return m_Stat
    End Function
    
#End Region

    ''' <summary>
    ''' Creates the OCR object only when the loaded flag is False, so repeated calls reuse one
    ''' instance until Dispose releases it.
    ''' </summary>
    Private Sub CheckTesseractObject()
        If m_TesseractOCRLoaded = False Then
            m_TesseractOCR = New cTesseractOCR
        End If
        m_TesseractOCRLoaded = True
    End Sub

#Region "Misc"
    ''' <summary>
    ''' Returns True only when both images have the same size and every pixel matches after both are
    ''' read as 32bpp premultiplied ARGB. Two images that differ only in stored pixel format can
    ''' therefore compare equal.
    ''' </summary>
    Private Function CompareImages(ByVal ImageID1 As Integer, ByVal ImageID2 As Integer) As Boolean
        Dim bRetVal As Boolean = True
        Dim height1 As Integer = GetHeight(ImageID1)
        Dim height2 As Integer = GetHeight(ImageID2)
        Dim width1 As Integer = GetWidth(ImageID1)
        Dim width2 As Integer = GetWidth(ImageID2)
        If (height1 = height2 And width1 = width2) Then
            Dim DataFromImage01 As IntPtr = IntPtr.Zero
            Dim DataFromImage02 As IntPtr = IntPtr.Zero

            Try
                ' Each buffer holds 4 bytes per pixel, e.g. 100 x 50 pixels needs 20000 bytes. An
                ' allocation exception makes the result False and skips the pixel walk.
                DataFromImage01 = Marshal.AllocHGlobal(((height1 * width1) * 4))
                DataFromImage02 = Marshal.AllocHGlobal(((height1 * width1) * 4))
            Catch
                bRetVal = False
            End Try

            If (DataFromImage01 <> IntPtr.Zero And DataFromImage02 <> IntPtr.Zero) Then

                Dim rect As modTypes.RECT = Nothing
                rect.LeftRect = 0
                rect.Top = 0
                rect.Bottom = height1
                rect.RightRect = width1

                Dim pData1 As modTypes.BitmapData = Nothing, pData2 As modTypes.BitmapData = Nothing

                pData1.stride = 4 * width1
                pData2.stride = 4 * width1
                pData1.Width = width1
                pData2.Width = width1
                pData1.Height = height1
                pData2.Height = height1
                pData1.PixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppPArgb
                pData2.PixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppPArgb
                pData1.scan0 = DataFromImage01
                pData2.scan0 = DataFromImage02

                ' UserInputBuffer makes each lock copy the pixels, converted to premultiplied
                ' ARGB, into the buffers allocated above with a stride of 4 bytes per pixel.
                TorsaLio.Globals.GdPictureBitmapManager.BitmapLockBits(ImageID1, rect, System.Drawing.Imaging.ImageLockMode.ReadOnly Or System.Drawing.Imaging.ImageLockMode.UserInputBuffer, System.Drawing.Imaging.PixelFormat.Format32bppPArgb, pData1, True)
                TorsaLio.Globals.GdPictureBitmapManager.BitmapLockBits(ImageID2, rect, System.Drawing.Imaging.ImageLockMode.ReadOnly Or System.Drawing.Imaging.ImageLockMode.UserInputBuffer, System.Drawing.Imaging.PixelFormat.Format32bppPArgb, pData2, True)

                Dim pixel1 As Integer, pixel2 As Integer
                ' Pixels are compared as 32-bit integers. Because i starts at 1, the byte offset
                ' is (i - 1) * 4, and the walk stops at the first difference.
                For i As Integer = 1 To (height1 * width1)
                    pixel1 = Marshal.ReadInt32(DataFromImage01, ((i - 1) * 4))
                    pixel2 = Marshal.ReadInt32(DataFromImage02, ((i - 1) * 4))
                    If (pixel1 <> pixel2) Then
                        bRetVal = False
                        Exit For
                    End If
                Next

                TorsaLio.Globals.GdPictureBitmapManager.BitmapUnlockBits(ImageID1, pData1)
                TorsaLio.Globals.GdPictureBitmapManager.BitmapUnlockBits(ImageID2, pData2)

            End If

            ' Each buffer is freed separately, which also covers the case where only the first
            ' allocation succeeded.
            If DataFromImage01 <> IntPtr.Zero Then
                Marshal.FreeHGlobal(DataFromImage01)
            End If
            If DataFromImage02 <> IntPtr.Zero Then
                Marshal.FreeHGlobal(DataFromImage02)
            End If
        Else
            bRetVal = False
        End If

        Return bRetVal
    End Function

    ''' <summary>
    ''' The constructor calls this first, so a new instance starts with an OK status.
    ''' </summary>
    Private Sub resetStatus()
        m_Stat = TorreZoStatus.OK
    End Sub

#End Region

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Releases the OCR object, clears each barcode reader's scanner and disposes the printer, but
    ''' only on the first call; m_Disposed then makes later calls do nothing.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_Disposed Then
            If Not m_TesseractOCR Is Nothing Then
                m_TesseractOCR.Dispose()
                m_TesseractOCR = Nothing
            End If

            If Not m_Barcode1DReader Is Nothing Then
                m_Barcode1DReader.ClearScanner()
                m_Barcode1DReader = Nothing
            End If
            If Not m_BarcodeDMReader Is Nothing Then
                m_BarcodeDMReader.ClearScanner()
                m_BarcodeDMReader = Nothing
            End If
            If Not m_BarcodeQRReader Is Nothing Then
                m_BarcodeQRReader.ClearScanner()
                m_BarcodeQRReader = Nothing
            End If
            If Not m_BarcodePDF417Reader Is Nothing Then
                m_BarcodePDF417Reader.ClearScanner()
                m_BarcodePDF417Reader = Nothing
            End If

            m_Printer.Dispose()
        End If
        Me.m_Disposed = True
    End Sub

    ''' <summary>
    ''' The public entry point delegates to the private overload and stops the garbage collector
    ''' from running a finaliser for this instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Me.Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Starts with filters applied to the whole image, an empty filter rectangle, point font units,
    ''' tag preservation on and multipage TIFF and GIF files opened writable. It also creates the
    ''' filter, ADR and barcode reader objects that the rest of the class and Dispose rely on.
    ''' </summary>
    Public Sub New()
        resetStatus()
        m_FilterTo = FilterDestination.FDEntireImage
        m_RectFilter.Top = 0
        m_RectFilter.Bottom = 0
        m_RectFilter.LeftRect = 0
        m_RectFilter.RightRect = 0
        m_FontUnit = UnitMode.UnitPoint
        m_PreserveTags = True
        m_ADR = New cADR
        m_Filters = New cFilters
        m_Filters.CheckLicense = True
        m_OpenTiffMPAsReadOnly = False
        m_OpenGifMPAsReadOnly = False
        m_Barcode1DReader = New cBarcode1DReader
        m_BarcodeDMReader = New cBarcodeDMReader
        m_BarcodeQRReader = New cBarcodeQRReader
        m_BarcodePDF417Reader = New cBarcodePDF417Reader
        ' Creates and immediately disposes a 1x1 bitmap, which makes System.Drawing start its GDI+
        ' support now if it has not done so already.
        Using New Bitmap(1, 1)
        End Using
    End Sub

    ''' <summary>
    ''' Chooses whether filters apply to the whole image or to m_RectFilter; the constructor selects
    ''' the whole image.
    ''' </summary>
    Private Enum FilterDestination
        FDEntireImage = 0
        FDAreaRect = 1
    End Enum

#Region "Events Declaration"
    ''' <summary>
    ''' Signature for handlers that receive OCR progress as an integer.
    ''' </summary>
    Public Delegate Sub OCRTesseractProgressEventHandler(ByVal Progress As Integer)

#End Region

End Class
