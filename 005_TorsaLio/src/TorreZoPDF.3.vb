' Wraps a native PDF page object in status-returning calls that read page images and text, test
' whether a page is a single full-page scan, and draw vector content such as lines, shapes, text
' and 1D barcodes. Nearly every public method first checks HasNativePDF and then CheckEncryption,
' and only then forwards to m_NativePDF. Results and errors go into the shared m_Stat field, which
' GetStat reads back. Some methods also check the licence first. Extracted images become bitmaps
' that the bitmap manager owns, and they are referred to by integer IDs where 0 means none.
Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Runtime.InteropServices
Partial Public NotInheritable Class GdPicturePDF
    Implements IDisposable
    ''' <summary>
    ''' Returns the bits per pixel of one image on the current page as components times bits per
    ''' component, so 3 components at 8 bits each give 24. The result stays 0 when either native
    ''' query fails, and m_Stat then holds that query's status.
    ''' </summary>
    Public Function GetPageImageBitDepth(ImageIdx As Integer) As Integer
        GetPageImageBitDepth = 0
        If HasNativePDF() Then
            If CheckEncryption() Then

                Dim c As Integer
                m_Stat = m_NativePDF.GetImageNumComponents(ImageIdx, c)
                If m_Stat = TorreZoStatus.OK Then
                    Dim b As Integer
                    m_Stat = m_NativePDF.GetImageBitsPerComponent(ImageIdx, b)
                    If m_Stat = TorreZoStatus.OK Then
                        GetPageImageBitDepth = b * c
                    End If
                End If

            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
    End Function
    ''' <summary>
    ''' Returns -1 on any failure, so a page with no images (0) can be told apart from an error.
    ''' </summary>
    Public Function GetPageImageCount() As Integer
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                GetPageImageCount = m_NativePDF.GetImageCount()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                GetPageImageCount = -1
            End If
        Else
            GetPageImageCount = -1
        End If
    End Function
    ''' <summary>
    ''' Returns the image's resource name as the native object gives it. On failure it returns an
    ''' empty string.
    ''' </summary>
    Public Function GetPageImageResName(ImageIdx As Integer) As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                GetPageImageResName = m_NativePDF.GetImageResName(ImageIdx)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                GetPageImageResName = ""
            End If
        Else
            GetPageImageResName = ""
        End If
    End Function
    ''' <summary>
    ''' Copies image ImageNo, counted from 1, into a new bitmap and returns that bitmap's ID. It
    ''' returns 0 when no bitmap is made. The native layer counts from 0, so each native call below
    ''' gets ImageNo - 1.
    ''' </summary>
    Public Function ExtractPageImage(ImageNo As Integer) As Integer
        ExtractPageImage = 0
        Dim bits() As Byte, pal() As Byte
        Dim bitsStride As Integer
        Dim ncolors As Integer
        Dim width As Integer
        Dim height As Integer
        Dim dataPFNative As System.Drawing.Imaging.PixelFormat
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' An index outside 1 to the image count skips all work and returns 0.
                If GetPageImageCount() >= ImageNo And ImageNo > 0 Then
                    bits = Nothing
                    pal = Nothing
                    ' The native call fills the pixel bytes, the size, the row stride, the palette
                    ' bytes and their colour count, and the pixel format that the bitmap below is
                    ' created with.
                    m_Stat = m_NativePDF.GetImage(ImageNo - 1, dataPFNative, bits, width, height, bitsStride, ncolors, pal)
                    If m_Stat = TorreZoStatus.OK Then
                        ' Creates an empty bitmap of the same size and pixel format. The pixel
                        ' data is copied in afterwards, row by row.
                        m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(width, height, 0, dataPFNative, IntPtr.Zero, ExtractPageImage, True)

                        If m_Stat = TorreZoStatus.OK Then
                            ' The byte array is pinned so the garbage collector cannot move it
                            ' while raw pointers into it are in use. The handle is freed once the
                            ' copy loop ends.
                            Dim dataHandle As GCHandle = GCHandle.Alloc(bits, GCHandleType.Pinned)
                            Dim dataPointer As IntPtr = dataHandle.AddrOfPinnedObject
                            Dim scan0Pointer As IntPtr
                            Dim spFixedStride As Integer
                            ' The bitmap's own stride can differ from the source stride because
                            ' bitmap rows may be padded.
                            Globals.GdPictureBitmapManager.GetImageStride(ExtractPageImage, spFixedStride)
                            Globals.GdPictureBitmapManager.GetScan0(ExtractPageImage, scan0Pointer, False)
                            'copy line by line
                            Dim yc As Integer
                            ' Each row copies only the smaller of the two strides, and each
                            ' pointer then moves by its own stride. With a source stride of 30 and
                            ' a bitmap stride of 32, 30 bytes are copied per row, the destination
                            ' moves 32 bytes and the source moves 30.
                            For yc = 0 To height - 1
                                WinApiInvokes.modWinapi.CopyMemory(scan0Pointer, dataPointer, Math.Min(Math.Abs(bitsStride), Math.Abs(spFixedStride)))
                                scan0Pointer = New IntPtr(scan0Pointer.ToInt64 + spFixedStride)
                                dataPointer = New IntPtr(dataPointer.ToInt64 + bitsStride)
                            Next
                            dataHandle.Free()

                            ' The palette bytes come in groups of four per colour, in the order
                            ' alpha, red, green, blue. Colour ci starts at byte ci * 4.
                            If Not pal Is Nothing Then
                                Dim palColor As modTypes.ColorPaletteARGB
                                ' Set the palette on the picture
                                palColor = New modTypes.ColorPaletteARGB()
                                palColor.Initialize()
                                palColor.flags = PaletteFlags.Halftone
                                palColor.Count = ncolors
                                Dim ci As Integer
                                For ci = 0 To ncolors - 1
                                    palColor.Entries(ci).Alpha = pal(ci * 4)
                                    palColor.Entries(ci).Red = pal(ci * 4 + 1)
                                    palColor.Entries(ci).Green = pal(ci * 4 + 2)
                                    palColor.Entries(ci).Blue = pal(ci * 4 + 3)
                                    ' Once any entry has alpha below 255 the flag becomes
                                    ' HasAlpha. Later opaque entries do not set it back, because
                                    ' this line only ever assigns HasAlpha.
                                    If pal(ci * 4) < 255 Then palColor.flags = PaletteFlags.HasAlpha
                                Next ci
                                Globals.GdPictureBitmapManager.SetImagePaletteARGB(ExtractPageImage, palColor)
                            End If

                            ' The image resolution is read from the PDF after the pixels are in
                            ' place and is written onto the bitmap.
                            m_Stat = Globals.GdPictureBitmapManager.ForcePhotometricZero(ExtractPageImage)
                            Dim resX As Single
                            Dim resY As Single
                            m_NativePDF.GetImageResolution(ImageNo - 1, resX, resY)
                            Globals.GdPictureBitmapManager.SetResolution(ExtractPageImage, resX, resY, False)
                        End If
                    End If
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
    End Function
    ''' <summary>
    ''' Finds occurrence number Occurrence of Text on the current page and returns its box in
    ''' inches. The text is trimmed of leading and trailing spaces before searching. The four ByRef
    ''' outputs are written only when a match is found.
    ''' </summary>
    Public Function SearchText(Text As String, Occurrence As Integer, CaseSensitive As Boolean, WholeWords As Boolean, ByRef Left As Single, ByRef Top As Single, ByRef Width As Single, ByRef Height As Single) As Boolean
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            SearchText = False
            Exit Function
        End If

        Dim occ As Integer
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim l As Single = 0
                Dim t As Single = 0
                Dim w As Single = 0
                Dim h As Single = 0
                Dim bFind As Boolean = False

                bFind = FindTextW(Trim(Text), CaseSensitive, WholeWords, l, t, w, h, Occurrence, occ)
                If bFind Then
                    ' The search gives positions in points, and 72 points make an inch, so a left
                    ' edge of 144 points becomes 2 inches.
                    Left = l / 72
                    Top = t / 72
                    Width = w / 72
                    Height = h / 72
                End If
                SearchText = bFind

            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                SearchText = False
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
            SearchText = False
        End If
    End Function
    ''' <summary>
    ''' Passes -1 for all four bounds, whereas GetPageTextArea passes scaled coordinates. On success
    ''' m_Stat is left as it was.
    ''' </summary>
    Public Function GetPageText() As String
        If HasNativePDF() Then
            If CheckEncryption() Then

                Return m_NativePDF.GetTextArea(-1, -1, -1, -1)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                GetPageText = ""
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
            GetPageText = ""
        End If
    End Function
    ''' <summary>
    ''' The separator is stored on the native object before the text is read. It stays set there for
    ''' later calls.
    ''' </summary>
    Public Function GetPageTextWithCoords(FieldSeparator As String) As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetFieldDelimiter(FieldSeparator)
                Return m_NativePDF.GetText()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                GetPageTextWithCoords = ""
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
            GetPageTextWithCoords = ""
        End If
    End Function
    ''' <summary>
    ''' Takes the area in inches and converts it to points for the native call, so a width of 1.5
    ''' becomes 108.
    ''' </summary>
    Public Function GetPageTextArea(ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                Return m_NativePDF.GetTextArea(Left * 72, Top * 72, Width * 72, Height * 72)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                GetPageTextArea = ""
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
            GetPageTextArea = ""
        End If
    End Function
    ''' <summary>
    ''' Returns the status written by the most recent call that set m_Stat. Not every method sets it
    ''' on success.
    ''' </summary>
    Public Function GetStat() As TorreZoStatus
        GetStat = m_Stat
    End Function
    ''' <summary>
    ''' Public entry that checks the licence. The _Internal variant does the work so
    ''' IsPageImage_Internal can call it without a second licence check.
    ''' </summary>
    Public Function PageHasShape() As Boolean
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return False
        End If
        Return PageHasShape_Internal()
    End Function
    ''' <summary>
    ''' Sets m_Stat to OK before returning the native answer, so callers can tell a real False from
    ''' a failure by checking m_Stat.
    ''' </summary>
    Private Function PageHasShape_Internal() As Boolean
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                Return m_NativePDF.HasShape()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return False
    End Function
    Public Function PageHasText() As Boolean
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return False
        End If
        Return PageHasText_internal()
    End Function
    ''' <summary>
    ''' Same pattern as PageHasShape_Internal: m_Stat is OK only when the native answer was actually
    ''' obtained.
    ''' </summary>
    Private Function PageHasText_internal() As Boolean
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                Return m_NativePDF.HasText()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns True when the current page is nothing but one image filling it. In that case ImageID
    ''' holds that image as a new bitmap, which the caller then owns.
    ''' </summary>
    Public Function IsPageImage(ByRef ImageID As Integer, ByVal AutoRotate As Boolean) As Boolean
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return False
        End If
        Return IsPageImage_Internal(ImageID, AutoRotate)
    End Function

    ''' <summary>
    ''' Every test must pass in turn. There must be no text and no shapes, exactly one image with no
    ''' mask, a successful extraction, and corners that match the page edges for the page rotation.
    ''' Any test that fails leaves the result False.
    ''' </summary>
    Private Function IsPageImage_Internal(ByRef ImageID As Integer, ByVal AutoRotate As Boolean) As Boolean
        IsPageImage_Internal = False
        If HasNativePDF() Then
            If CheckEncryption() Then

                ' Each step also requires m_Stat to be OK, so a failed query counts as a failure
                ' rather than as an answer of No.
                If PageHasText_internal() = False And m_Stat = TorreZoStatus.OK Then
                    If PageHasShape_Internal() = False And m_Stat = TorreZoStatus.OK Then
                        Dim c As Integer = GetPageImageCount()


                        If c = 1 And m_Stat = TorreZoStatus.OK Then
                            If GetPageImageMaskMode(0) = PdfImageMaskType.MaskTypeNone Then
                                ImageID = ExtractPageImage(1)
                                If m_Stat = TorreZoStatus.OK AndAlso Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

                                    ' The unit mode is switched to 0 only to read the page size
                                    ' and image corners, so they can be compared with each other.
                                    ' It is restored right after, so the caller's units are
                                    ' unchanged.
                                    Dim previousMeasurementUnit As Internal.PDF.PdfUnitMode = m_NativePDF.GetUnits()

                                    m_NativePDF.SetUnitMode(0)
                                    Dim f As Boolean
                                    Dim cw As Single
                                    Dim ch As Single

                                    cw = m_NativePDF.PageWidth()
                                    ch = m_NativePDF.PageHeight()
                                    Dim xTopLeft As Single
                                    Dim yTopLeft As Single
                                    Dim xTopRight As Single
                                    Dim yTopRight As Single
                                    Dim xBottomLeft As Single
                                    Dim yBottomLeft As Single
                                    m_NativePDF.GetImageCoordinates(0, xTopLeft, yTopLeft, xTopRight, yTopRight, xBottomLeft, yBottomLeft)

                                    m_NativePDF.SetUnitMode(previousMeasurementUnit)

                                    ' A cropped image is rejected even when its corners match the
                                    ' page.
                                    f = m_NativePDF.GetImageCropState(0) 'Is the image cropped
                                    If f = False Then
                                        Dim Rotation As Integer
                                        Rotation = GetPageRotation()
                                        ' Rotations 90 and 180 have empty cases, so they never
                                        ' give True. Any other angle matches no case either.
                                        Select Case Rotation

                                            Case 0
                                                ' Unrotated page: the corners must round to top-left
                                                ' (0,0), top-right (cw,0) and bottom-left (0,ch). On
                                                ' a 612 by 792 page the image must run from (0,0) to
                                                ' (612,0) and down to (0,792). Math.Round uses
                                                ' banker's rounding, so 0.5 rounds to 0 and 1.5 to
                                                ' 2.
                                                If Math.Round(xTopLeft) = 0 And Math.Round(yTopLeft) = 0 And Math.Round(xTopRight) = Math.Round(cw) And Math.Round(yTopRight) = 0 Then
                                                    If Math.Round(xBottomLeft) = 0 And Math.Round(yBottomLeft) = Math.Round(ch) Then
                                                        IsPageImage_Internal = True
                                                    End If
                                                End If

                                            Case 90

                                            Case 180

                                            Case 270
                                                ' Page rotated 270: top-left must be (0,cw),
                                                ' top-right (0,0) and bottom-left (ch,cw). This is
                                                ' the corner pattern of an image laid on its side
                                                ' across the page.
                                                If Math.Round(xTopLeft) = 0 And Math.Round(yTopLeft) = Math.Round(cw) And Math.Round(xTopRight) = 0 And Math.Round(yTopRight) = 0 Then
                                                    If Math.Round(xBottomLeft) = Math.Round(ch) And Math.Round(yBottomLeft) = Math.Round(cw) Then

                                                        ' With AutoRotate the bitmap itself is turned by 270
                                                        ' degrees. The result is True only if that rotation
                                                        ' reports OK.
                                                        If AutoRotate Then
                                                            'the page is in landscape mode but the image has been turned when digitized. Rotate it to get it portrait.
                                                            m_Stat = Globals.GdPictureBitmapManager.Rotate(ImageID, RotateFlipType.Rotate270FlipNone, False)
                                                            If m_Stat = TorreZoStatus.OK Then
                                                                IsPageImage_Internal = True
                                                            End If
                                                        Else
                                                            IsPageImage_Internal = True

                                                        End If
                                                    End If
                                                End If

                                        End Select
                                    End If

                                Else
                                    m_Stat = TorreZoStatus.GenericError
                                End If
                            End If

                        End If
                    End If
                End If

            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        ' Disposes any extracted bitmap and sets ImageID to 0 either when the status is not OK or
        ' when the page did not qualify. Only a True result hands a bitmap to the caller.
        If Not (m_Stat = TorreZoStatus.OK Or ImageID = 0) Or (ImageID <> 0 And Not IsPageImage_Internal) Then
            Globals.GdPictureBitmapManager.DisposeImage(ImageID)
            ImageID = 0
        End If
    End Function
    ''' <summary>
    ''' Creates a new LicenseManager on each call and returns whether it accepted the key. It does
    ''' not touch m_Stat.
    ''' </summary>
    Public Function SetLicenseNumber(Key As String) As Boolean
        Dim lc As LicenseManager = New LicenseManager()
        SetLicenseNumber = lc.RegisterKEY(Key)
    End Function
    Public Function SupportFunc(ByVal SupportID As Integer, ByRef ParamDouble1 As Double, ByRef ParamDouble2 As Double, ByRef ParamDouble3 As Double, ByRef ParamInteger1 As Integer, ByRef ParamInteger2 As Integer, ByRef ParamInteger3 As Integer, ByRef sParamString1 As String, ByRef sParamString2 As String, ByRef sParamString3 As String) As TorreZoStatus
        ' This entry checks the image-processing licence, not the PDF licence the other methods
        ' use.
        If Not CheckLicenseImageProc(False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            SupportFunc = m_Stat
            Exit Function
        End If
        ' Every ID returns the current status, and the ByRef parameters are never written.
        ' SupportID 112211 (disable PDF errors reporting) has nothing to do: the engine reports
        ' no errors itself.
        Select Case SupportID

            Case 112211
                'Disable PDF errors reporting
        End Select
        SupportFunc = m_Stat
    End Function
    ''' <summary>
    ''' Forwards the coordinate origin to the native object without an encryption check. It does not
    ''' update m_Stat.
    ''' </summary>
    Public Sub SetOrigin(ByVal Origin As PdfOrigin)
        If HasNativePDF() Then
            Call m_NativePDF.Origin(Origin)
        End If
    End Sub
    ''' <summary>
    ''' Sets the unit mode on the native object without an encryption check and without updating
    ''' m_Stat. IsPageImage_Internal saves and restores this same mode around its own reads.
    ''' </summary>
    Public Sub SetMeasurementUnit(ByVal UnitMode As PdfMeasurementUnit)
        If HasNativePDF() Then
            Call m_NativePDF.SetUnitMode(UnitMode)
        End If
    End Sub

    ''' <summary>
    ''' The status returned by the native reset becomes m_Stat, so a failed reset is reported.
    ''' </summary>
    Public Function ResetGraphicsState() As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If

        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.ResetGraphicsState()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        ResetGraphicsState = m_Stat
    End Function

    ''' <summary>
    ''' Saves the graphics state so RestoreGraphicsState can return to it. On success m_Stat is not
    ''' assigned, so the value returned is whatever an earlier call left there. Calls are meant to
    ''' come in Save and Restore pairs.
    ''' </summary>
    Public Function SaveGraphicsState() As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If

        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SaveState()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SaveGraphicsState = m_Stat
    End Function

    ''' <summary>
    ''' Like SaveGraphicsState, success leaves m_Stat as it was. The state restored is the one from
    ''' the matching save.
    ''' </summary>
    Public Function RestoreGraphicsState() As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If

        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.RestoreState()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        RestoreGraphicsState = m_Stat
    End Function

    ''' <summary>
    ''' Passes the width straight through without checking its range, then reports OK.
    ''' </summary>
    Public Function SetLineWidth(ByVal LineWidth As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetLineWidth(LineWidth)
                m_Stat = TorreZoStatus.OK
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SetLineWidth = m_Stat
    End Function

    ''' <summary>
    ''' Passes the lengths of the dash and of the gap to the native object. SetLineNoDash switches
    ''' back to a solid line.
    ''' </summary>
    Public Function SetLineDash(ByVal DashOn As Single, ByVal DashOff As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetLineDash(DashOn, DashOff)
                m_Stat = TorreZoStatus.OK
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SetLineDash = m_Stat
    End Function

    Public Function SetLineNoDash() As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetLineNoDash()
                m_Stat = TorreZoStatus.OK
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SetLineNoDash = m_Stat
    End Function

    ''' <summary>
    ''' Checks the licence first. The blend mode then applies to drawing done after this call.
    ''' </summary>
    Public Function SetBlendMode(ByVal BlendMode As PdfBlendMode) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If

        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetBlendMode(BlendMode)
                m_Stat = TorreZoStatus.OK
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SetBlendMode = m_Stat
    End Function

    ''' <summary>
    ''' Each channel is scaled from 0..255 to 0..1, so 128 becomes about 0.502. Alpha is sent only
    ''' when it is not 255, so an opaque colour leaves any earlier fill alpha in place. m_Stat is
    ''' set to OK afterwards, which replaces whatever status SetFillAlpha wrote.
    ''' </summary>
    Public Function SetFillColor(ByVal FillColor As System.Drawing.Color) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetFillRGBColor(CSng(FillColor.R / 255), CSng(FillColor.G / 255), CSng(FillColor.B / 255))
                If FillColor.A <> 255 Then
                    SetFillAlpha(FillColor.A)
                End If
                m_Stat = TorreZoStatus.OK
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SetFillColor = m_Stat
    End Function

    ''' <summary>
    ''' The byte overload scales RGB the same way but never touches alpha.
    ''' </summary>
    Public Function SetFillColor(ByVal Red As Byte, ByVal Green As Byte, ByVal Blue As Byte) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetFillRGBColor(CSng(Red / 255), CSng(Green / 255), CSng(Blue / 255))
                m_Stat = TorreZoStatus.OK
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SetFillColor = m_Stat
    End Function

    ''' <summary>
    ''' Alpha 0..255 becomes a fill opacity of 0..1, so 51 gives 0.2.
    ''' </summary>
    Public Function SetFillAlpha(ByVal Alpha As Byte) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetFillAlpha(CSng(Alpha / 255))
                m_Stat = TorreZoStatus.OK
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SetFillAlpha = m_Stat
    End Function

    ''' <summary>
    ''' The four-channel overload scales each channel to 0..1 and sends them in the order cyan,
    ''' magenta, yellow, black.
    ''' </summary>
    Public Function SetFillColor(ByVal Cyan As Byte, ByVal Magenta As Byte, ByVal Yellow As Byte, ByVal Black As Byte) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetFillCYMKColor(CSng(Cyan / 255), CSng(Magenta / 255), CSng(Yellow / 255), CSng(Black / 255))
                m_Stat = TorreZoStatus.OK
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SetFillColor = m_Stat
    End Function

    ''' <summary>
    ''' Same scaling as the fill overloads, applied to the stroke colour. Alpha is left unchanged.
    ''' </summary>
    Public Function SetLineColor(ByVal Red As Byte, ByVal Green As Byte, ByVal Blue As Byte) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetLineRGBColor(CSng(Red / 255), CSng(Green / 255), CSng(Blue / 255))
                m_Stat = TorreZoStatus.OK
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SetLineColor = m_Stat
    End Function

    ''' <summary>
    ''' As with SetFillColor(Color), alpha is sent only when it is not 255, and the final status is
    ''' OK whatever SetLineAlpha reported.
    ''' </summary>
    Public Function SetLineColor(ByVal LineColor As System.Drawing.Color) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetLineRGBColor(CSng(LineColor.R / 255), CSng(LineColor.G / 255), CSng(LineColor.B / 255))
                If LineColor.A <> 255 Then
                    SetLineAlpha(LineColor.A)
                End If
                m_Stat = TorreZoStatus.OK
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SetLineColor = m_Stat
    End Function

    Public Function SetLineColor(ByVal Cyan As Byte, ByVal Magenta As Byte, ByVal Yellow As Byte, ByVal Black As Byte) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetLineCYMKColor(CSng(Cyan / 255), CSng(Magenta / 255), CSng(Yellow / 255), CSng(Black / 255))
                m_Stat = TorreZoStatus.OK
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SetLineColor = m_Stat
    End Function

    ''' <summary>
    ''' Sets the stroke opacity separately from the fill opacity that SetFillAlpha controls.
    ''' </summary>
    Public Function SetLineAlpha(ByVal Alpha As Byte) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetStrokeAlpha(CSng(Alpha / 255))
                m_Stat = TorreZoStatus.OK
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SetLineAlpha = m_Stat
    End Function

    ''' <summary>
    ''' The six values form an affine matrix in the order a, b, c, d, e, f, where e and f are the
    ''' translation. The native SetMatrix receives them unchanged.
    ''' </summary>
    Public Function AddTransformationMatrix(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, ByVal e As Single, ByVal f As Single) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If

        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetMatrix(a, b, c, d, e, f)
                m_Stat = TorreZoStatus.OK

            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        AddTransformationMatrix = m_Stat
    End Function

    ''' <summary>
    ''' Changes the page's own rotation, unlike AddRotationAt, which rotates what is drawn next. The
    ''' native status becomes m_Stat.
    ''' </summary>
    Public Function AddPageRotation(ByVal Angle As Integer) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.AddPageRotation(Angle)

            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        AddPageRotation = m_Stat
    End Function
    ''' <summary>
    ''' Only angles from 0 to 360 inclusive are accepted. For example, -90 gives InvalidParameter
    ''' and nothing is rotated. The native call takes the centre point first and the angle last.
    ''' </summary>
    Public Function AddRotationAt(ByVal Angle As Single, ByVal AtX As Single, ByVal AtY As Single) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If

        If HasNativePDF() Then
            If CheckEncryption() Then
                If Angle >= 0 And Angle <= 360 Then
                    m_NativePDF.Rotate(AtX, AtY, Angle)
                    m_Stat = TorreZoStatus.OK
                Else
                    m_Stat = TorreZoStatus.InvalidParameter
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        AddRotationAt = m_Stat
    End Function


    ''' <summary>
    ''' Draws an image that already exists as a page resource, chosen by name, into the given box.
    ''' The native status becomes m_Stat.
    ''' </summary>
    Public Function DrawImage(ByVal ImageResName As String, ByVal DstX As Single, ByVal DstY As Single, ByVal Width As Single, ByVal Height As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then

                m_Stat = m_NativePDF.DrawImage(ImageResName, DstX, DstY, Width, Height)

            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        DrawImage = m_Stat
    End Function
    ''' <summary>
    ''' Like the other shape calls below, success does not assign m_Stat, so the status returned is
    ''' the one left by an earlier call.
    ''' </summary>
    Public Function DrawLine(ByVal StartX As Single, ByVal StartY As Single, ByVal DstX As Single, ByVal DstY As Single) As TorreZoStatus

        If HasNativePDF() Then
            If CheckEncryption() Then
                Call m_NativePDF.DrawLine(StartX, StartY, DstX, DstY)

            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        DrawLine = m_Stat
    End Function
    ''' <summary>
    ''' Fill and Stroke choose whether the ellipse is filled, outlined or both, using the current
    ''' fill and line colours.
    ''' </summary>
    Public Function DrawEllipse(ByVal StartX As Single, ByVal StartY As Single, ByVal Width As Single, ByVal Height As Single, ByVal Fill As Boolean, ByVal Stroke As Boolean) As TorreZoStatus

        If HasNativePDF() Then
            If CheckEncryption() Then
                Call m_NativePDF.DrawEllipse(StartX, StartY, Width, Height, Fill, Stroke)

            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        DrawEllipse = m_Stat
    End Function
    Public Function DrawCircle(ByVal X As Single, ByVal Y As Single, ByVal Radius As Single, ByVal Fill As Boolean, ByVal Stroke As Boolean) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                Call m_NativePDF.DrawCircle(X, Y, Radius, Fill, Stroke)

            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        DrawCircle = m_Stat
    End Function
    ''' <summary>
    ''' Width and height become right and bottom edges for the native call. Left 10 with width 50
    ''' gives a right edge of 60.
    ''' </summary>
    Public Function DrawRectangle(ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Fill As Boolean, ByVal Stroke As Boolean) As TorreZoStatus

        If HasNativePDF() Then
            If CheckEncryption() Then
                Call m_NativePDF.DrawRectangle(Left, Top, Left + Width, Top + Height, Fill, Stroke)

            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        DrawRectangle = m_Stat
    End Function

    ''' <summary>
    ''' Uses the same conversion to right and bottom as DrawRectangle, plus a corner radius.
    ''' </summary>
    Public Function DrawRoundedRectangle(ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Radius As Single, ByVal Fill As Boolean, ByVal Stroke As Boolean) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                Call m_NativePDF.DrawRoundedRectangle(Left, Top, Left + Width, Top + Height, Radius, Fill, Stroke)

            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        DrawRoundedRectangle = m_Stat
    End Function

    ''' <summary>
    ''' Passes False for the sixth native argument and the caller's Close last. DrawPie passes True
    ''' for both, so the same native arc call covers open arcs, closed arcs and pies.
    ''' </summary>
    Public Function DrawArc(ByVal Left As Single, ByVal Top As Single, ByVal Radius As Single, ByVal StartAngle As Single, ByVal EndAngle As Single, ByVal Close As Boolean, ByVal Fill As Boolean, ByVal Stroke As Boolean) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                Call m_NativePDF.DrawArc(Left, Top, Radius, StartAngle, EndAngle, False, Fill, Stroke, Close)

            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        DrawArc = m_Stat
    End Function
    Public Function DrawPie(ByVal Left As Single, ByVal Top As Single, ByVal Radius As Single, ByVal StartAngle As Single, ByVal EndAngle As Single, ByVal Fill As Boolean, ByVal Stroke As Boolean) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                Call m_NativePDF.DrawArc(Left, Top, Radius, StartAngle, EndAngle, True, Fill, Stroke, True)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        DrawPie = m_Stat
    End Function

    ''' <summary>
    ''' Gets the encoded barcode as a string of characters and draws each run of consecutive "1"
    ''' characters as one filled rectangle. Every character takes an equal slice of DstWidth.
    ''' </summary>
    Public Function DrawBarcode1D(ByVal BarcodeType As Barcode1DWriterType, ByVal Data As String, ByVal DstX As Single, ByVal DstY As Single, ByVal DstWidth As Single, ByVal DstHeight As Single, ByVal BarColor As System.Drawing.Color) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                Try
                    Dim BarcodeValue As String
                    BarcodeValue = ""
                    BarcodeValue = TorsaLio.Internal.Barcode.Writer1D.Barcode.BarcodeEncodedValue(BarcodeType, Data, "YOUR_BARCODE_WRITER_KEY")
                    If BarcodeValue.Length > 0 Then

                        Dim nbar As Single
                        ' For example, "1101" over a width of 40 gives slices of 10. The first two
                        ' characters make one bar from DstX that is 20 wide, drawn when the "0" is
                        ' reached. The last "1" is drawn at DstX + 30 with width 10 because it
                        ' ends the string.
                        nbar = DstWidth / BarcodeValue.Length
                        Dim curX As Single
                        Dim nLen As Integer
                        curX = DstX
                        Dim nScanX As Integer
                        Dim bardrw As Boolean
                        Dim curc As Char
                        Dim xStart As Single
                        nScanX = 0
                        ' The bar colour becomes the current fill colour and stays set after this
                        ' method returns. Only its RGB part is used.
                        SetFillColor(BarColor.R, BarColor.G, BarColor.B)
                        For nLen = 1 To BarcodeValue.Length
                            curc = BarcodeValue.Chars(nLen - 1)
                            bardrw = False
                            If curc = "1" Then
                                If nScanX = 0 Then xStart = curX
                                nScanX = nScanX + 1
                                If nLen = BarcodeValue.Length Then bardrw = True
                            Else
                                If nScanX <> 0 Then bardrw = True
                            End If
                            If bardrw = True Then
                                DrawRectangle(xStart, DstY, nbar * nScanX, DstHeight, True, False)
                                nScanX = 0
                            End If
                            curX = curX + nbar
                        Next
                    End If

                Catch ex As Exception
                    ' The exception message is read as a number, and 1000 is added to it to form
                    ' the status.
                    m_Stat = CInt(ex.Message) + 1000
                End Try
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        DrawBarcode1D = m_Stat
    End Function
    ''' <summary>
    ''' The size applies to text drawn afterwards. Success does not assign m_Stat.
    ''' </summary>
    Public Function SetTextSize(ByVal TextSize As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetTextSize(TextSize)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SetTextSize = m_Stat
    End Function
    ''' <summary>
    ''' The mode applies to text drawn afterwards. Success leaves m_Stat as it was.
    ''' </summary>
    Public Function SetTextMode(ByVal TextMode As PdfTextMode) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.SetTextMode(TextMode)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SetTextMode = m_Stat
    End Function

    ''' <summary>
    ''' The font resource is selected first, and a failed selection skips the drawing. The
    ''' parentheses turn each coordinate into an expression, so it is passed by value.
    ''' </summary>
    Public Function DrawText(ByVal FontResName As String, ByVal DstX As Single, ByVal DstY As Single, ByVal Text As String) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SelectFont(FontResName)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = m_NativePDF.DrawText((DstX), (DstY), Text)
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        DrawText = m_Stat
    End Function
    ''' <summary>
    ''' Selects the font the same way as DrawText, then lays the text inside the box formed by the
    ''' four edges, using the two alignment values.
    ''' </summary>
    Public Function DrawTextBox(ByVal FontResName As String, ByVal Left As Single, ByVal Top As Single, ByVal Right As Single, ByVal Bottom As Single, ByVal HorizontalAlignment As TextAlignment, ByVal VerticalAlignment As TextAlignment, ByVal Text As String) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SelectFont(FontResName)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = m_NativePDF.DrawTextBox((Left), (Top), (Right), (Bottom), HorizontalAlignment, VerticalAlignment, Text)
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        DrawTextBox = m_Stat


    End Function

End Class
