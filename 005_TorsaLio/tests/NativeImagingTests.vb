Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports GdPictureStatus = TorreZo.GdPictureStatus
Imports DocumentFormat = TorreZo.DocumentFormat
Imports PixelFormat = System.Drawing.Imaging.PixelFormat
Imports TiffCompression = TorreZo.TiffCompression
Imports TorsaLio.FiltersLibImports
Imports TorsaLio.JBIG2EncoderImports
Imports TorsaLio.OMRLibImports

''' <summary>
''' The jobs that go through the native replacements in stubs/ (codec plug-in, filters, JBIG2
''' encoder, OMR), on images the tests make. The public calls begin with licence checks that show
''' a message box or refuse without a key, so the tests start behind them: the image store
''' (GdPictureBitmapManager), cFilters, and the plug-in modules the public calls hand on to.
''' </summary>
Public Class NativeImagingTests
    Inherits ImageStoreTest

    ''' <summary>
    ''' A picture with four coloured quarters (red, green / blue, yellow), so that a flip or a
    ''' mirror shows. With bw it is black on the left half and white on the right, top half only.
    ''' </summary>
    Private Function NewImage(ByVal w As Integer, ByVal h As Integer, Optional ByVal fmt As PixelFormat = PixelFormat.Format24bppRgb, Optional ByVal bw As Boolean = False) As Integer
        Dim id As Integer
        Using bmp As New Bitmap(w, h, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                If bw Then
                    g.Clear(Color.White)
                    g.FillRectangle(Brushes.Black, 0, 0, w \ 2, h \ 2)
                Else
                    g.FillRectangle(Brushes.Red, 0, 0, w \ 2, h \ 2)
                    g.FillRectangle(Brushes.Lime, w \ 2, 0, w - w \ 2, h \ 2)
                    g.FillRectangle(Brushes.Blue, 0, h \ 2, w \ 2, h - h \ 2)
                    g.FillRectangle(Brushes.Yellow, w \ 2, h \ 2, w - w \ 2, h - h \ 2)
                End If
            End Using
            Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromBitmap(id, bmp, False))
        End Using
        Track(id)
        If fmt = PixelFormat.Format1bppIndexed Then
            ' libgdiplus converts to no indexed format while locking bits: the bitonal copy comes
            ' from the library's own threshold conversion.
            Assert.Equal(GdPictureStatus.OK, New GdPictureImaging().ConvertTo1Bpp(id))
        ElseIf fmt <> PixelFormat.Format24bppRgb Then
            Dim conv As Integer
            Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.ConvertPixelFormat(id, fmt, True, conv, False, False))
            Track(conv)
            id = conv
        End If
        Return id
    End Function

    Private Function Load(ByVal p As String) As Integer
        Dim id As Integer
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromFile(id, p, False, False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False))
        Track(id)
        Return id
    End Function

    Private Shared Function Pixel(ByVal id As Integer, ByVal x As Integer, ByVal y As Integer) As Color
        Dim c As Color
        GdPictureBitmapManager.GetPixelColor(id, x, y, c)
        Return c
    End Function

    Private Shared Function SizeOf(ByVal id As Integer) As System.Drawing.Size
        Dim w, h As Integer
        GdPictureBitmapManager.GetWidth(id, w)
        GdPictureBitmapManager.GetHeight(id, h)
        Return New System.Drawing.Size(w, h)
    End Function

    Private Shared Sub AssertNear(ByVal expected As Color, ByVal actual As Color, Optional ByVal tolerance As Integer = 40)
        Assert.True(Math.Abs(CInt(expected.R) - actual.R) <= tolerance AndAlso Math.Abs(CInt(expected.G) - actual.G) <= tolerance AndAlso Math.Abs(CInt(expected.B) - actual.B) <= tolerance,
                    "expected " & expected.ToString() & " but was " & actual.ToString())
    End Sub

    ''' <summary>Tag 259 (compression) of the first page of a little-endian TIFF file.</summary>
    Private Shared Function TiffCompressionTag(ByVal p As String) As Integer
        Dim b() As Byte = File.ReadAllBytes(p)
        Dim ifd As Integer = BitConverter.ToInt32(b, 4)
        Dim n As Integer = BitConverter.ToUInt16(b, ifd)
        For i As Integer = 0 To n - 1
            Dim e As Integer = ifd + 2 + i * 12
            If BitConverter.ToUInt16(b, e) = 259 Then Return BitConverter.ToUInt16(b, e + 8)
        Next
        Return 1
    End Function

    ' ---------------------------------------------------------------- codec plug-in

    <Theory>
    <InlineData("tga")>
    <InlineData("j2k")>
    <InlineData("ico")>
    Public Sub PluginFormat_ColourImage_SavedAndLoadedBack(ByVal ext As String)
        Dim id As Integer = NewImage(32, 32)
        Dim p As String = Path.Combine(m_Dir, "a." & ext)
        Dim st As GdPictureStatus
        Select Case ext
            Case "tga" : st = GdPictureBitmapManager.SaveAsTGAGdImgPlug(id, p)
            Case "j2k" : st = GdPictureBitmapManager.SaveAsJ2KGdImgPlug(id, p, 1)
            Case Else : st = GdPictureBitmapManager.SaveAsICOGdImgPlug(id, p)
        End Select
        Assert.Equal(GdPictureStatus.OK, st)
        Dim back As Integer = Load(p)
        Assert.Equal(New System.Drawing.Size(32, 32), SizeOf(back))
        AssertNear(Color.Red, Pixel(back, 4, 4))
        AssertNear(Color.Yellow, Pixel(back, 28, 28))
    End Sub

    <Theory>
    <InlineData("pbm")>
    <InlineData("wbmp")>
    Public Sub PluginFormat_BitonalImage_SavedAndLoadedBack(ByVal ext As String)
        Dim id As Integer = NewImage(24, 16, PixelFormat.Format1bppIndexed, True)
        Dim p As String = Path.Combine(m_Dir, "a." & ext)
        If ext = "pbm" Then
            Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.SaveAsPBMGdImgPlug(id, p))
        Else
            Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.SaveAsWBMPGdImgPlug(id, p))
        End If
        Dim back As Integer = Load(p)
        Assert.Equal(New System.Drawing.Size(24, 16), SizeOf(back))
        AssertNear(Color.Black, Pixel(back, 2, 2))
        AssertNear(Color.White, Pixel(back, 20, 2))
        AssertNear(Color.White, Pixel(back, 2, 14))
    End Sub

    <Theory>
    <InlineData(TiffCompression.TiffCompressionJPEG, 7)>
    <InlineData(TiffCompression.TiffCompressionADOBEDEFLATE, 8)>
    Public Sub Tiff_JpegAndDeflate_AreWrittenWithThatCompression(ByVal compression As TiffCompression, ByVal tag As Integer)
        Dim id As Integer = NewImage(40, 30)
        Dim p As String = Path.Combine(m_Dir, "c.tif")
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.SaveAsTiffGdImgPlug(id, p, compression, 90, False))
        Assert.Equal(tag, TiffCompressionTag(p))
        Dim back As Integer = Load(p)
        AssertNear(Color.Red, Pixel(back, 5, 5))
        AssertNear(Color.Yellow, Pixel(back, 35, 25))
    End Sub

    <Fact>
    Public Sub DirectAccess_OpensTheFileThroughThePlugin()
        Dim p As String = Path.Combine(m_Dir, "da.tga")
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.SaveAsTGAGdImgPlug(NewImage(20, 10), p))
        Dim dib As IntPtr
        Assert.Equal(GdPictureStatus.OK, modgdimgplug.GDIMGPLUG_LoaderDA(p, modgdimgplug.GDIMGPLUG_GetFileType(p), True, dib))
        Dim imaging As New GdPictureImaging()
        Assert.Equal(20, imaging.DAGetWidth(dib))
        Assert.Equal(10, imaging.DAGetHeight(dib))
        Assert.Equal(24, imaging.DAGetBitDepth(dib))
        Assert.Equal(ImageColorSpace.ImageColorSpaceRGB, imaging.DAGetColorSpace(dib))
        Assert.False(imaging.DAHasICCProfile(dib))
        imaging.DAClose(dib)
    End Sub

    <Fact>
    Public Sub DirectAccess_MissingFile_IsFileNotFound()
        Dim dib As IntPtr
        Assert.Equal(GdPictureStatus.FileNotFound, modgdimgplug.GDIMGPLUG_LoaderDA(Path.Combine(m_Dir, "none.tif"), modgdimgplug.GDIMGPLUG_FORMAT.FIF_TIFF, True, dib))
        Assert.Equal(IntPtr.Zero, dib)
    End Sub

    ''' <summary>
    ''' A JPEG whose APP13 (Photoshop 8BIM resource 0x0404) holds an IPTC caption, written by the
    ''' test: the plug-in load hands the IPTC record to the image, where IPTCGetValueString and
    ''' IPTCGetValueBytes read it.
    ''' </summary>
    <Fact>
    Public Sub Iptc_CaptionOfAJpeg_IsRead()
        Dim jpeg() As Byte
        Using ms As New MemoryStream(), bmp As New Bitmap(8, 8)
            bmp.Save(ms, ImageFormat.Jpeg)
            jpeg = ms.ToArray()
        End Using
        Dim caption() As Byte = Text.Encoding.ASCII.GetBytes("Harbour at dawn")
        Dim iptc As New List(Of Byte) From {&H1C, 2, &H78, 0, CByte(caption.Length)}
        iptc.AddRange(caption)
        If iptc.Count Mod 2 = 1 Then iptc.Add(0)
        Dim body As New List(Of Byte)(Text.Encoding.ASCII.GetBytes("Photoshop 3.0" & Chr(0) & "8BIM"))
        body.AddRange(New Byte() {4, 4, 0, 0, 0, 0, 0, CByte(iptc.Count)})
        body.AddRange(iptc)
        Dim file As New List(Of Byte) From {jpeg(0), jpeg(1), &HFF, &HED, 0, CByte(body.Count + 2)}
        file.AddRange(body)
        file.AddRange(jpeg.Skip(2))
        Dim p As String = Path.Combine(m_Dir, "iptc.jpg")
        System.IO.File.WriteAllBytes(p, file.ToArray())
        Dim id As Integer = Load(p)
        Dim imaging As New GdPictureImaging()
        Assert.Equal(1, imaging.IPTCCount(id))
        Assert.Equal(IPTCTags.IPTCTagCaption, imaging.IPTCGetID(id, 1))
        Assert.Equal("Harbour at dawn", imaging.IPTCGetValueString(id, 1).TrimEnd(Chr(0)))
        Dim data() As Byte = Nothing
        imaging.IPTCGetValueBytes(id, 1, data)
        Assert.Equal(GdPictureStatus.OK, imaging.GetStat())
        Assert.Equal("Harbour at dawn", Text.Encoding.ASCII.GetString(data).TrimEnd(Chr(0)))
    End Sub

    ''' <summary>
    ''' An ICC profile (a minimal valid header the test writes) attached to a TIFF through the
    ''' plug-in, the way ICCAddProfileToFile does it, is in the file when it is opened again.
    ''' </summary>
    <Fact>
    Public Sub Icc_ProfileAttachedThroughThePlugin_IsReadBack()
        Dim p As String = Path.Combine(m_Dir, "icc.tif")
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.SaveAsTiffGdImgPlug(NewImage(16, 16), p, TiffCompression.TiffCompressionLZW, 75, False))
        Dim icc(127) As Byte
        Dim size As Byte() = BitConverter.GetBytes(128)
        Array.Reverse(size)
        Array.Copy(size, icc, 4)
        Array.Copy(Text.Encoding.ASCII.GetBytes("mntrRGB XYZ "), 0, icc, 12, 12)
        Array.Copy(Text.Encoding.ASCII.GetBytes("acsp"), 0, icc, 36, 4)
        Dim iccPath As String = Path.Combine(m_Dir, "p.icc")
        File.WriteAllBytes(iccPath, icc)
        Dim multi As Boolean
        Dim dib As IntPtr = modgdimgplug.GDIMGPLUG_LoadFromFile(modgdimgplug.GDIMGPLUG_FORMAT.FIF_TIFF, p, multi, True, False, False, False)
        Assert.NotEqual(IntPtr.Zero, dib)
        Assert.Equal(1, modgdimgplug.GDIMGPLUG_CreateICCProfileFromFile(dib, iccPath))
        Assert.True(modgdimgplug.GDIMGPLUG_Save(modgdimgplug.GDIMGPLUG_FORMAT.FIF_TIFF, dib, p, 1 Or modgdimgplug.GDIMGPLUG_GetTiffCompression(dib)))
        modgdimgplug.GDIMGPLUG_Unload(dib)
        Assert.Equal(5, TiffCompressionTag(p))
        Dim da As IntPtr
        modgdimgplug.GDIMGPLUG_LoaderDA(p, modgdimgplug.GDIMGPLUG_FORMAT.FIF_TIFF, False, da)
        Assert.True(New GdPictureImaging().DAHasICCProfile(da))
        Assert.Equal(128, modgdimgplug.GDIMGPLUG_GetICCProfileLength(da))
        modgdimgplug.GDIMGPLUG_Unload(da)
    End Sub

    <Fact>
    Public Sub LosslessJpeg_RotateAndCrop()
        Dim p As String = Path.Combine(m_Dir, "a.jpg")
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.SaveAsJPEGGdImgPlug(NewImage(64, 32), p, 95, False))
        Dim r As String = Path.Combine(m_Dir, "r.jpg"), c As String = Path.Combine(m_Dir, "c.jpg")
        ' 5 = rotate 90 degrees clockwise, as JPEGLosslessRotate90 passes it
        Assert.Equal(1, modgdimgplug.GDIMGPLUG_JPEGTransformU(p, r, 5, 1))
        Dim rot As Integer = Load(r)
        Assert.Equal(New System.Drawing.Size(32, 64), SizeOf(rot))
        AssertNear(Color.Blue, Pixel(rot, 4, 4))
        AssertNear(Color.Red, Pixel(rot, 28, 4))
        Assert.Equal(1, modgdimgplug.GDIMGPLUG_JPEGCropU(p, c, 32, 0, 64, 16))
        Dim crop As Integer = Load(c)
        Assert.Equal(New System.Drawing.Size(32, 16), SizeOf(crop))
        AssertNear(Color.Lime, Pixel(crop, 8, 8))
    End Sub

    <Fact>
    Public Sub LosslessJpeg_NotAJpeg_Fails()
        Dim p As String = Path.Combine(m_Dir, "a.tga")
        GdPictureBitmapManager.SaveAsTGAGdImgPlug(NewImage(16, 16), p)
        Assert.Equal(0, modgdimgplug.GDIMGPLUG_JPEGTransformU(p, Path.Combine(m_Dir, "o.jpg"), 5, 1))
        Assert.False(File.Exists(Path.Combine(m_Dir, "o.jpg")))
    End Sub

    ' ---------------------------------------------------------------- filters (cFilters)

    Private Shared Function Filter(ByVal f As modFiltersDll.GdPictureFilter, ByVal id As Integer, ByVal factor As Double, Optional ByVal p1 As Double = 0, Optional ByVal p2 As Double = 0, Optional ByRef output As Double = 0) As GdPictureStatus
        Dim filters As New cFilters()
        filters.CheckLicense = False
        Dim rect As New RECT()
        Return filters.ApplyFilter(f, id, factor, rect, Nothing, 0, 0.5F, 1.0F, p1, p2, 0, output)
    End Function

    <Fact>
    Public Sub Filters_ColourFilters_ChangeThePixels()
        Dim id As Integer = NewImage(20, 20)
        Assert.Equal(GdPictureStatus.OK, Filter(modFiltersDll.GdPictureFilter.fNEGATIVE, id, 0))
        AssertNear(Color.Cyan, Pixel(id, 2, 2), 2)
        Assert.Equal(GdPictureStatus.OK, Filter(modFiltersDll.GdPictureFilter.fGRAYSCALE, id, 0))
        Dim g As Color = Pixel(id, 2, 2)
        Assert.True(g.R = g.G AndAlso g.G = g.B)
        Dim before As Integer = Pixel(id, 2, 2).R
        Assert.Equal(GdPictureStatus.OK, Filter(modFiltersDll.GdPictureFilter.fBRIGHTNESS, id, -40))
        Assert.True(Pixel(id, 2, 2).R < before)
    End Sub

    <Fact>
    Public Sub Filters_EffectFilters_Blur_SoftensAnEdge()
        Dim id As Integer = NewImage(20, 20)
        Assert.Equal(GdPictureStatus.OK, Filter(modFiltersDll.GdPictureFilter.fBLUR, id, 0))
        Dim edge As Color = Pixel(id, 9, 5)
        Assert.True(edge.R > 0 AndAlso edge.G > 0, "the red/green edge is mixed: " & edge.ToString())
    End Sub

    <Fact>
    Public Sub Filters_BlankDetection()
        Dim picture As Integer = NewImage(40, 40)
        Dim blankPage As Integer = NewBitonalPage(Sub(g)
                                                  End Sub, 40, 40)
        Dim blank As Double
        Assert.Equal(GdPictureStatus.OK, Filter(modFiltersDll.GdPictureFilter.fISBLANK, blankPage, 0, 99, 0, blank))
        Assert.Equal(1.0, blank)
        Assert.Equal(GdPictureStatus.OK, Filter(modFiltersDll.GdPictureFilter.fISBLANK, picture, 0, 99, 0, blank))
        Assert.Equal(0.0, blank)
    End Sub

    ''' <summary>A page with five 3-degree slanted bars: the detected skew is about 3 degrees.</summary>
    <Fact>
    Public Sub Deskew_FindsTheSkewAngle()
        Dim id As Integer
        Using bmp As New Bitmap(400, 300, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.RotateTransform(3)
                For y As Integer = 20 To 270 Step 12
                    g.FillRectangle(Brushes.Black, 20, y, 340, 5)
                Next
            End Using
            GdPictureBitmapManager.LoadFromBitmap(id, bmp, False)
            Track(id)
        End Using
        Assert.Equal(GdPictureStatus.OK, New GdPictureImaging().ConvertTo1Bpp(id))
        Dim scan0 As IntPtr, stride As Integer
        GdPictureBitmapManager.GetScan0(id, scan0, True)
        GdPictureBitmapManager.GetImageStride(id, stride)
        Dim angle As Double
        Assert.Equal(0, modFiltersDll.GDPICTUREFILTERS_GetSkewAngle(scan0, 400, 300, stride, angle, 10, 0.1, 1))
        Assert.InRange(angle, 2.5, 3.5)
    End Sub

    <Fact>
    Public Sub Despeckle_RemovesIsolatedDots_KeepsLines()
        Dim id As Integer = NewBitonalPage(Sub(g)
                                               g.FillRectangle(Brushes.Black, 10, 10, 1, 1)
                                               g.FillRectangle(Brushes.Black, 30, 30, 2, 1)
                                               g.FillRectangle(Brushes.Black, 10, 60, 80, 3)
                                           End Sub)
        Assert.Equal(GdPictureStatus.OK, Filter(modFiltersDll.GdPictureFilter.fBITONALDESPECKLE, id, 0))
        AssertNear(Color.White, Pixel(id, 10, 10), 0)
        AssertNear(Color.White, Pixel(id, 30, 30), 0)
        AssertNear(Color.Black, Pixel(id, 50, 61), 0)
    End Sub

    Private Function NewBitonalPage(ByVal draw As Action(Of Graphics), Optional ByVal w As Integer = 100, Optional ByVal h As Integer = 100) As Integer
        Dim id As Integer
        Using bmp As New Bitmap(w, h, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                draw(g)
            End Using
            GdPictureBitmapManager.LoadFromBitmap(id, bmp, False)
        End Using
        Track(id)
        Assert.Equal(GdPictureStatus.OK, New GdPictureImaging().ConvertTo1Bpp(id))
        Return id
    End Function

    <Fact>
    Public Sub RemoveLines_TakesAwayALongLine_KeepsAShortMark()
        Dim id As Integer = NewBitonalPage(Sub(g)
                                               g.FillRectangle(Brushes.Black, 5, 50, 190, 2)
                                               g.FillRectangle(Brushes.Black, 90, 20, 8, 8)
                                           End Sub, 200, 100)
        Dim scan0 As IntPtr, stride As Integer
        GdPictureBitmapManager.GetScan0(id, scan0, False)
        GdPictureBitmapManager.GetImageStride(id, stride)
        Assert.Equal(0, modFiltersDll.GDPICTUREFILTERS_LineRemoval(scan0, 1, 0, 0, 0, 0, 0, 0, 0, 200, 100, 1, stride, 0, 0, 0, 0))
        AssertNear(Color.White, Pixel(id, 100, 50), 0)
        AssertNear(Color.Black, Pixel(id, 93, 23), 0)
    End Sub

    <Fact>
    Public Sub HolePunch_RemovesTheDiscInTheLeftMargin()
        Dim id As Integer = NewBitonalPage(Sub(g)
                                               g.FillEllipse(Brushes.Black, 8, 150, 20, 20)
                                               g.FillRectangle(Brushes.Black, 100, 100, 200, 6)
                                           End Sub, 400, 400)
        ' The public call shows the core licence message first, answered like a user.
        LicenceMessage.AnswerWhenShown()
        Assert.Equal(GdPictureStatus.OK, New GdPictureImaging().RemoveHolePunch(id, HolePunchMargins.MarginLeft))
        AssertNear(Color.White, Pixel(id, 18, 160), 0)
        AssertNear(Color.Black, Pixel(id, 200, 103), 0)
    End Sub

    ''' <summary>Blobs within the given sizes go; a larger one stays.</summary>
    <Fact>
    Public Sub RemoveBlob_TakesAwayTheSpecks_KeepsTheBlock()
        Dim id As Integer = NewBitonalPage(Sub(g)
                                               g.FillRectangle(Brushes.Black, 20, 20, 4, 4)
                                               g.FillRectangle(Brushes.Black, 150, 70, 5, 3)
                                               g.FillRectangle(Brushes.Black, 60, 30, 40, 40)
                                           End Sub, 201, 100)
        LicenceMessage.AnswerWhenShown()
        Assert.Equal(GdPictureStatus.OK, New GdPictureImaging().RemoveBlob(id, 1, 1, 10, 10, BlobRemoveMode.FavorQuality))
        AssertNear(Color.White, Pixel(id, 21, 21), 0)
        AssertNear(Color.White, Pixel(id, 152, 71), 0)
        AssertNear(Color.Black, Pixel(id, 80, 50), 0)
    End Sub

    ''' <summary>The form's lines are dropped from a filled-in page; what was written on it stays.</summary>
    <Fact>
    Public Sub FormDropOut_TakesAwayTheForm_KeepsTheFilling()
        Dim form As Action(Of Graphics) = Sub(g)
                                              g.DrawRectangle(Pens.Black, 20, 20, 160, 50)
                                              g.DrawLine(Pens.Black, 20, 45, 180, 45)
                                          End Sub
        Dim template As Integer = NewBitonalPage(form, 201, 100)
        Dim page As Integer = NewBitonalPage(Sub(g)
                                                 form(g)
                                                 g.FillRectangle(Brushes.Black, 60, 28, 12, 12)
                                             End Sub, 201, 100)
        LicenceMessage.AnswerWhenShown()
        Assert.Equal(GdPictureStatus.OK, New GdPictureImaging().FormDropOut(page, template, False))
        AssertNear(Color.White, Pixel(page, 100, 20), 0)
        AssertNear(Color.White, Pixel(page, 120, 45), 0)
        AssertNear(Color.Black, Pixel(page, 66, 34), 0)
    End Sub

    ''' <summary>A 200 x 150 white page with a 100 x 60 block: the crop keeps the block.</summary>
    <Fact>
    Public Sub BorderCrop_KeepsTheContent()
        Dim id As Integer
        Using bmp As New Bitmap(200, 150, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.FillRectangle(Brushes.Navy, 30, 40, 100, 60)
            End Using
            GdPictureBitmapManager.LoadFromBitmap(id, bmp, False)
            Track(id)
        End Using
        LicenceMessage.AnswerWhenShown()
        Assert.Equal(GdPictureStatus.OK, New GdPictureImaging().CropWhiteBorders(id))
        Assert.Equal(New System.Drawing.Size(100, 60), SizeOf(id))
        AssertNear(Color.Navy, Pixel(id, 0, 0), 8)
        AssertNear(Color.Navy, Pixel(id, 99, 59), 8)
    End Sub

    ' ---------------------------------------------------------------- JBIG2

    <Fact>
    Public Sub Jbig2_SinglePage_SavedAndLoadedBack()
        Dim id As Integer = NewImage(64, 40, PixelFormat.Format1bppIndexed, True)
        Dim p As String = Path.Combine(m_Dir, "a.jb2")
        Dim scan0 As IntPtr, stride As Integer
        GdPictureBitmapManager.GetScan0(id, scan0, True)
        GdPictureBitmapManager.GetImageStride(id, stride)
        Assert.Equal(0, modJBig2Encoder.JBIG2ENCODER_RAW2JBG2(scan0, 64, 40, stride, 200, 200, p, "", 0, 0, 1, 0))
        Assert.Equal(DocumentFormat.DocumentFormatJBIG2, GdPictureBitmapManager.GetDocumentFormatFromFile(p))
        Dim back As Integer = Load(p)
        Assert.Equal(New System.Drawing.Size(64, 40), SizeOf(back))
        AssertNear(Color.Black, Pixel(back, 5, 5), 0)
        AssertNear(Color.White, Pixel(back, 50, 5), 0)
        AssertNear(Color.White, Pixel(back, 5, 35), 0)
    End Sub

    <Fact>
    Public Sub Jbig2_Multipage_HasEveryPage()
        Dim a As Integer = NewImage(32, 32, PixelFormat.Format1bppIndexed, True)
        Dim p As String = Path.Combine(m_Dir, "m.jb2")
        Dim h As IntPtr = modJBig2Encoder.JBIG2ENCODER_NewImage(0, p, -1)
        Assert.NotEqual(IntPtr.Zero, h)
        Dim scan0 As IntPtr, stride As Integer
        GdPictureBitmapManager.GetScan0(a, scan0, True)
        GdPictureBitmapManager.GetImageStride(a, stride)
        For i As Integer = 1 To 3
            Assert.Equal(0, modJBig2Encoder.JBIG2ENCODER_AppendPage(h, scan0, 32, 32, stride, 300, 300))
        Next
        Assert.Equal(0, modJBig2Encoder.JBIG2ENCODER_EndImage(h))
        Dim back As Integer = Load(p)
        Dim pages As Integer
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.JB2GetPageCount(back, pages))
        Assert.Equal(3, pages)
    End Sub

    ' ---------------------------------------------------------------- OMR

    ''' <summary>Three boxes, the middle one filled in: only it reads as marked.</summary>
    <Fact>
    Public Sub Omr_FilledBoxIsMarked_EmptyBoxesAreNot()
        Dim id As Integer = NewBitonalPage(Sub(g)
                                               For i As Integer = 0 To 2
                                                   g.DrawRectangle(Pens.Black, 20 + i * 60, 30, 30, 30)
                                               Next
                                               g.FillRectangle(Brushes.Black, 84, 34, 22, 22)
                                           End Sub, 200, 100)
        Dim hbmp As IntPtr
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.CreateHBITMAPFromBitmap(id, hbmp, 0))
        Dim marks As IntPtr = modOmrDll.GDPICTUROMR_OMRNewMarks(3), conf As IntPtr = modOmrDll.GDPICTUROMR_NewConfidence(3)
        For i As Integer = 0 To 2
            modOmrDll.GDPICTUROMR_SetMarkItemArea(marks, i, 20 + i * 60, 30, 51 + i * 60, 61, 200, 100)
        Next
        Assert.Equal(0, modOmrDll.GDPICTUREOMR_OMRDetectMarks(marks, hbmp, 2, conf, 0))
        Assert.Equal(New Integer() {0, 1, 0}, Enumerable.Range(0, 3).Select(Function(i) modOmrDll.GDPICTUROMR_GetMarkItemResult(marks, i)).ToArray())
        Assert.InRange(modOmrDll.GDPICTUROMR_GetItemConfidence(conf, 1), 50, 100)
        modOmrDll.GDPICTUROMR_DeleteMarks(marks)
        modOmrDll.GDPICTUROMR_DeleteConfidence(conf)
        ' As OMRDetectMarks does past its plug-in licence check: the bitmap handle is given back.
        Call New GdPictureImaging().ReleaseHBitmap(hbmp)
    End Sub

    ''' <summary>Fill holes in both directions (0) fills a white pixel between black ones in a row and one in a column.</summary>
    <Fact>
    Public Sub FillHoles_BothDirections_FillsTheRowAndTheColumnHole()
        Dim id As Integer = NewBitonalPage(Sub(g)
                                               For Each p As Point In {New Point(1, 7), New Point(3, 7), New Point(4, 3), New Point(4, 5)}
                                                   g.FillRectangle(Brushes.Black, p.X, p.Y, 1, 1)
                                               Next
                                           End Sub, 10, 10)
        Dim filters As New cFilters()
        filters.CheckLicense = False
        Dim rect As New RECT() With {.Bottom = 10, .RightRect = 10}
        Assert.Equal(GdPictureStatus.OK, filters.ApplyFilter(modFiltersDll.GdPictureFilter.fFillHolesBLACK, id, 0, rect, Nothing))
        AssertNear(Color.Black, Pixel(id, 2, 7), 0)
        AssertNear(Color.Black, Pixel(id, 4, 4), 0)
        AssertNear(Color.White, Pixel(id, 6, 6), 0)
    End Sub

    ''' <summary>
    ''' A pattern that turns a black 3 x 3 block into (0, 200, 200), on a black 4 x 3 image: the
    ''' windows centred on (1, 1) and (2, 1) overlap and both match the source, so (3, 1) turns too.
    ''' </summary>
    <Fact>
    Public Sub MatrixFilterFindsOverlappingMatchesInTheSource()
        Dim id As Integer
        Using bmp As New Bitmap(4, 3, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Black)
            End Using
            Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromBitmap(id, bmp, False))
        End Using
        Track(id)
        Dim pattern As New Matrix3x3xFilter()
        pattern.Matrix3x3xIN.Initialize()
        pattern.Matrix3x3xOUT.Initialize()
        For i As Integer = 0 To 8
            pattern.Matrix3x3xOUT.n3xPixelsMatrix(i).Green = 200
            pattern.Matrix3x3xOUT.n3xPixelsMatrix(i).Blue = 200
        Next
        Dim filters As New cFilters()
        filters.CheckLicense = False
        Dim rect As New RECT() With {.Bottom = 3, .RightRect = 4}
        Assert.Equal(GdPictureStatus.OK, filters.ApplyFilter(modFiltersDll.GdPictureFilter.fMATRIX, id, 0, rect, pattern))
        AssertNear(Color.FromArgb(0, 200, 200), Pixel(id, 3, 1), 0)
    End Sub

    ''' <summary>
    ''' FxSwirl (factor 1) on a 20 x 20 image whose pixel (x, y) is (10x, 10y, 100): (12, 0) turns
    ''' about the centre on its own side and takes the colour of (17, 4), not the mirrored (1, 4).
    ''' </summary>
    <Fact>
    Public Sub Swirl_TurnsEachPixelOnItsOwnSideOfTheCentre()
        Dim id As Integer
        Using bmp As New Bitmap(20, 20, PixelFormat.Format24bppRgb)
            For y As Integer = 0 To 19
                For x As Integer = 0 To 19
                    bmp.SetPixel(x, y, Color.FromArgb(x * 10, y * 10, 100))
                Next
            Next
            Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromBitmap(id, bmp, False))
        End Using
        Track(id)
        LicenceMessage.AnswerWhenShown()
        Assert.Equal(GdPictureStatus.OK, New GdPictureImaging().FxSwirl(id, 1))
        AssertNear(Color.FromArgb(170, 40, 100), Pixel(id, 12, 0), 0)
    End Sub
End Class
