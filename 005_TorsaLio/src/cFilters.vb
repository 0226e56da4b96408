' Copies pixels between integer-handle bitmaps and managed arrays, and applies image filters to a
' rectangle of those bitmaps. Each transfer method pins a managed array, points a BitmapData at it
' and brackets GdPictureBitmapManager.BitmapLockBits and BitmapUnlockBits, which fill the array
' from the image or write it back. ApplyFilter hands a filter to the native filter library when
' that library supports it and can be enabled. Otherwise it reads the rectangle into a 32bpp ARGB
' array, runs one of the private routines on it and writes the result back in a form that suits
' the image's pixel format. Every public method first stores FilterRect.Bottom and
' FilterRect.RightRect in m_Height and m_Width, and all private routines size their loops from
' those two fields, so they must run only after a public method has set them.
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Security
Imports TorsaLio.FiltersLibImports
Imports TorsaLio.Globals


''' <summary>
''' One instance keeps the size of the last rectangle it handled, and that size must match the
''' arrays passed to its private routines, so the two travel together through ApplyFilter.
''' </summary>
Friend NotInheritable Class cFilters

#Region "Local variables"

   ''' <summary>
   ''' Row count of the current rectangle, copied from FilterRect.Bottom; the private routines treat
   ''' arrays as m_Height rows of m_Width pixels.
   ''' </summary>
   Private m_Height As Integer
   ''' <summary>
   ''' Pixel count per row of the current rectangle, copied from FilterRect.RightRect; it is also
   ''' the row step in every index computed as (row - 1) * m_Width + column.
   ''' </summary>
   Private m_Width As Integer
   ''' <summary>
   ''' When True, each public method calls CheckLicenseImageProc(False) first and returns
   ''' InvalidLicense if that fails; the constructor turns it on.
   ''' </summary>
   Private m_CheckLicense As Boolean

#End Region

#Region "Internal methods"

    ''' <summary>
    ''' Lets the caller skip the per-call license check, for example when an outer method has
    ''' already done it.
    ''' </summary>
    Friend Property CheckLicense As Boolean
        Get
            Return m_CheckLicense
        End Get
        Set(value As Boolean)
            m_CheckLicense = value
        End Set
    End Property

    ''' <summary>
    ''' Moves the rectangle as 32-bit premultiplied ARGB values, one Integer per pixel in row order.
    ''' When bGet is True it resizes arPixel and fills it from the image. When bGet is False it
    ''' writes the caller's arPixel into the image, so arPixel must already hold at least width *
    ''' height values. The return value is the status of the license check, the allocation, the lock
    ''' or the unlock, whichever fails first.
    ''' </summary>
    Friend Function PixelArrayARGB32(nBitmap As Integer, ByRef arPixel() As Integer, ByRef FilterRect As RECT, ByRef bGet As Boolean) As GdPictureStatus

      If m_CheckLicense Then
	     ' Returning here leaves arPixel and the size fields unchanged.
	     If Not CheckLicenseImageProc(False) Then Return GdPictureStatus.InvalidLicense
      End If

    	Dim bmd As BitmapData = Nothing
    	Dim h As GCHandle = Nothing

      Dim gdStatus As GdPictureStatus = GdPictureStatus.OK

      ' Bottom and RightRect are read as the rectangle's height and width, not as edge
      ' coordinates; for example Bottom = 10 and RightRect = 20 give a 200-element array.
      m_Height = FilterRect.Bottom
      m_Width = FilterRect.RightRect
      bmd.Height = m_Height
      bmd.Width = m_Width

         If bGet Then
            Try
               ' An exception from the allocation is reported as OutOfMemory; a zero-area
               ' rectangle gives an upper bound of -1, which is an empty array.
               ReDim arPixel((m_Width * m_Height) - 1)
            Catch
               gdStatus = GdPictureStatus.OutOfMemory
            End Try

            If gdStatus = GdPictureStatus.OK Then
               ' Pinning stops the garbage collector from moving arPixel while its address sits in
               ' Scan0; the handle is released after the unlock.
               h = GCHandle.Alloc(arPixel, GCHandleType.Pinned)
               bmd.Scan0 = h.AddrOfPinnedObject
               bmd.PixelFormat = PixelFormat.Format32bppPArgb
               ' The row pitch is taken from GetStrideNext32 at 32 bits per pixel, so it describes
               ' the same back-to-back rows as the arPixel array.
               bmd.Stride = GdPictureBitmapManager.GetStrideNext32(m_Width, 32)
               ' UserInputBuffer marks the buffer at Scan0 as the one to use, and ReadOnly asks
               ' for the image's pixels to be copied into it in the requested format.
               gdStatus = GdPictureBitmapManager.BitmapLockBits(nBitmap, FilterRect, ImageLockMode.UserInputBuffer Or ImageLockMode.ReadOnly, PixelFormat.Format32bppPArgb, bmd, True)
            End If

         Else

            ' The write branch does not resize arPixel: the caller supplies the pixels, and the
            ' array is pinned as it is.
            h = GCHandle.Alloc(arPixel, GCHandleType.Pinned)
            bmd.Scan0 = h.AddrOfPinnedObject
            bmd.Stride = GdPictureBitmapManager.GetStrideNext32(m_Width, 32)
            ' With WriteOnly and a user buffer, the pixels in arPixel reach the image when it is
            ' unlocked, so the unlock below is the step that completes the write.
            gdStatus = GdPictureBitmapManager.BitmapLockBits(nBitmap, FilterRect, ImageLockMode.UserInputBuffer Or ImageLockMode.WriteOnly, PixelFormat.Format32bppPArgb, bmd, True)

         End If


         ' The unlock runs only after a successful lock, and its status becomes the method's
         ' result.
         If gdStatus = GdPictureStatus.OK Then
            gdStatus = GdPictureBitmapManager.BitmapUnlockBits(nBitmap, bmd)
         End If

      h.Free()

      Return gdStatus

    End Function

   ''' <summary>
   ''' Byte version of PixelArrayARGB32, in non-premultiplied 32bpp ARGB: each pixel takes four
   ''' bytes in the order blue, green, red, alpha. When read is True, arPixel is resized to 4 *
   ''' width * height and filled. When it is False, the caller's bytes are written into the
   ''' rectangle.
   ''' </summary>
   Friend Function PixelArrayARGB32B(nBitmap As Integer, ByRef arPixel() As Byte, ByRef FilterRect As RECT, read As Boolean) As GdPictureStatus

      If m_CheckLicense Then
		If Not CheckLicenseImageProc(False) Then Return GdPictureStatus.InvalidLicense
      End If

		Dim bmd As BitmapData = Nothing
		Dim h As GCHandle = Nothing

		Dim gdStatus As GdPictureStatus = GdPictureStatus.OK

		m_Height = FilterRect.Bottom
		m_Width = FilterRect.RightRect
		bmd.Height = m_Height
		bmd.Width = m_Width
		' The stride is set before the branch because both the read and the write lock need it.
		bmd.Stride = GdPictureBitmapManager.GetStrideNext32(m_Width, 32)

		If read Then
			Try
				' Example: a 20 by 10 rectangle gives 800 bytes, four for each of its 200 pixels.
				ReDim arPixel((4 * m_Width * m_Height) - 1)
			Catch
			gdStatus = GdPictureStatus.OutOfMemory
			End Try

			If gdStatus = GdPictureStatus.OK Then
			   h = GCHandle.Alloc(arPixel, GCHandleType.Pinned)
			   bmd.Scan0 = h.AddrOfPinnedObject
			   ' Format32bppArgb keeps colour values unscaled by alpha, so the alpha bytes can be
			   ' read back on their own; GetAlphaChannel relies on this.
			   gdStatus = GdPictureBitmapManager.BitmapLockBits(nBitmap, FilterRect, ImageLockMode.UserInputBuffer Or ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb, bmd, True)
			End If
		Else
			' As in the Integer version, the write path uses arPixel as given, and its length must
			' cover the rectangle.
			h = GCHandle.Alloc(arPixel, GCHandleType.Pinned)
			bmd.Scan0 = h.AddrOfPinnedObject
			gdStatus = GdPictureBitmapManager.BitmapLockBits(nBitmap, FilterRect, ImageLockMode.UserInputBuffer Or ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb, bmd, True)
		End If

		If gdStatus = GdPictureStatus.OK Then
		gdStatus = GdPictureBitmapManager.BitmapUnlockBits(nBitmap, bmd)
		End If

		h.Free()

      Return gdStatus

    End Function

    ''' <summary>
    ''' Fills arPixel with one alpha byte per pixel of the rectangle, in row order. For a 32-bit
    ''' image with an alpha channel, it reads those bytes straight from the bitmap memory. For any
    ''' other format it reads the rectangle through PixelArrayARGB32B and keeps every fourth byte.
    ''' </summary>
    Friend Function GetAlphaChannel(nBitmap As Integer, ByRef arPixel() As Byte, ByRef FilterRect As RECT) As GdPictureStatus

        If m_CheckLicense Then
            If Not CheckLicenseImageProc(False) Then Return GdPictureStatus.InvalidLicense
        End If

		Dim gdStatus As GdPictureStatus = GdPictureStatus.OK

		m_Height = FilterRect.Bottom
		m_Width = FilterRect.RightRect

		Try
            ' arPixel is sized before the format is checked, so both paths write into the same
            ' width * height array.
            ReDim arPixel((m_Width * m_Height) - 1)
		Catch
            gdStatus = GdPictureStatus.OutOfMemory
		End Try

		Dim nStride As Integer, nIdx As Integer, nPixelOffset As Integer, nColorOffset As Integer, nOffset As Integer, ptrBitmap As IntPtr
		Dim j As Integer, i As Integer
		Dim pixelFormatBitDepth As Integer

		If gdStatus = GdPictureStatus.OK Then

            pixelFormatBitDepth = GdPictureBitmapManager.GetPixelFormatBitDepth(GdPictureBitmapManager.GetGdPictureImagePixelFormat(nBitmap))

            ' Only 32-bit formats with alpha are read in place, because only then does each pixel
            ' occupy four bytes with alpha as the last one.
            If pixelFormatBitDepth = 32 AndAlso GdPictureBitmapManager.IsPixelFormatHasAlpha(GdPictureBitmapManager.GetGdPictureImagePixelFormat(nBitmap)) Then

                gdStatus = GdPictureBitmapManager.GetImageStride(nBitmap, nStride)

                If gdStatus = GdPictureStatus.OK Then

                    nIdx = 0
                    ' Byte offset of the rectangle's first pixel: Top rows of nStride bytes plus
                    ' LeftRect pixels of 4 bytes. With Left = 2, Top = 1 and a stride of 80, the
                    ' first alpha byte is at 80 + 8 + 3 = 91.
                    nPixelOffset = FilterRect.LeftRect * 4
                    nColorOffset = (FilterRect.Top * nStride)

                    ' The copy runs only if the image's first-row address is obtained; the status
                    ' from GetScan0 is not kept.
                    If GdPictureBitmapManager.GetScan0(nBitmap, ptrBitmap, True) = GdPictureStatus.OK Then

                        For j = 0 To m_Height - 1
                            ' Each row starts again from its own base, so padding at the end of an
                            ' image row is skipped; + 3 selects the alpha byte of the blue, green,
                            ' red, alpha group.
                            nOffset = nColorOffset + nPixelOffset + j * nStride + 3
                            For i = 0 To m_Width - 1
                                arPixel(nIdx) = Marshal.ReadByte(ptrBitmap, nOffset)
                                nOffset += 4
                                nIdx += 1
                            Next
                        Next
                    End If

                End If

            Else

                ' The fallback converts the rectangle to 32-bit ARGB bytes; PixelArrayARGB32B
                ' repeats the license check and sets the same size fields from the same
                ' FilterRect.
                Dim pixels() As Byte = Nothing
                gdStatus = PixelArrayARGB32B(nBitmap, pixels, FilterRect, True)

                If gdStatus = GdPictureStatus.OK Then
                    nIdx = 0
                    ' Starting at index 3 and stepping by 4 visits only the alpha byte of each
                    ' pixel, so nIdx runs from 0 to width * height - 1.
                    For i = 3 To pixels.Length - 1 Step 4
                        arPixel(nIdx) = pixels(i)
                        nIdx += 1
                    Next
                End If

            End If

        End If

        Return gdStatus

	End Function

    ''' <summary>
    ''' Writes one alpha byte per pixel from arPixel into the rectangle, in row order, leaving the
    ''' colour bytes untouched. Only 32-bit images with an alpha channel are accepted; any other
    ''' format returns UnsupportedPixelFormat. The bytes are written straight into the bitmap memory
    ''' without a lock and unlock, and arPixel is never resized.
    ''' </summary>
    Friend Function SetAlphaChannel(nBitmap As Integer, ByRef arPixel() As Byte, ByRef FilterRect As RECT) As GdPictureStatus

        If m_CheckLicense Then
            If Not CheckLicenseImageProc(False) Then Return GdPictureStatus.InvalidLicense
        End If

		Dim gdStatus As GdPictureStatus = GdPictureStatus.OK

		m_Height = FilterRect.Bottom
		m_Width = FilterRect.RightRect

        ' Example: a 20 by 10 rectangle needs at least 200 bytes; a shorter array returns
        ' InvalidParameter before the image is touched.
        If arPixel.Length < (m_Width * m_Height) Then
            gdStatus = GdPictureStatus.InvalidParameter
        End If

		Dim nStride As Integer, nIdx As Integer, nPixelOffset As Integer, nColorOffset As Integer, nOffset As Integer, ptrBitmap As IntPtr
		Dim j As Integer, i As Integer

		If gdStatus = GdPictureStatus.OK Then

            If GdPictureBitmapManager.GetPixelFormatBitDepth(GdPictureBitmapManager.GetGdPictureImagePixelFormat(nBitmap)) = 32 AndAlso GdPictureBitmapManager.IsPixelFormatHasAlpha(GdPictureBitmapManager.GetGdPictureImagePixelFormat(nBitmap)) Then

                gdStatus = GdPictureBitmapManager.GetImageStride(nBitmap, nStride)

                If gdStatus = GdPictureStatus.OK Then

                    nIdx = 0
                    ' The same offset arithmetic as GetAlphaChannel, so a byte read there and
                    ' written here refers to the same pixel.
                    nPixelOffset = FilterRect.LeftRect * 4
                    nColorOffset = (FilterRect.Top * nStride)

                    If GdPictureBitmapManager.GetScan0(nBitmap, ptrBitmap, True) = GdPictureStatus.OK Then

                        For j = 0 To m_Height - 1
                            nOffset = nColorOffset + nPixelOffset + j * nStride + 3
                            For i = 0 To m_Width - 1
                                ' Only the fourth byte of each pixel changes, so the colour values
                                ' stay exactly as they were.
                                Marshal.WriteByte(ptrBitmap, nOffset, arPixel(nIdx))
                                nOffset += 4
                                nIdx += 1
                            Next
                        Next
                    End If

                End If

            Else
                gdStatus = GdPictureStatus.UnsupportedPixelFormat
            End If

        End If

        Return gdStatus

	End Function

    ''' <summary>
    ''' Copies the rectangle as raw bytes in the given pixel format, with each row packed tightly
    ''' rather than padded. When bGet is True, arPixel is resized to stride * height and filled.
    ''' When bGet is False, the caller's bytes are written into the rectangle.
    ''' </summary>
    Friend Function PixelArrayB(nBitmap As Integer, ByRef arPixel() As Byte, ByRef FilterRect As RECT, ByRef bGet As Boolean, nPixelFormat As PixelFormat) As GdPictureStatus

      If m_CheckLicense Then
	     If Not CheckLicenseImageProc(False) Then Return GdPictureStatus.InvalidLicense
      End If

      Dim bmd As BitmapData = Nothing
      Dim h As GCHandle = Nothing

      Dim gdStatus As GdPictureStatus = GdPictureStatus.OK

      m_Height = FilterRect.Bottom
      m_Width = FilterRect.RightRect
      bmd.Height = m_Height
      bmd.Width = m_Width

      ' The row length in bytes is bytes-per-pixel times width: for example 24bpp at a width of 10
      ' gives 30, and with 4 rows the array holds 120 bytes. The Select sets no stride for any
      ' other format.
      Select Case nPixelFormat
           Case PixelFormat.Format32bppPArgb: bmd.Stride = 4 * m_Width
           Case PixelFormat.Format24bppRgb: bmd.Stride = 3 * m_Width
           Case PixelFormat.Format8bppIndexed: bmd.Stride = m_Width
      End Select

         If bGet Then
            Try
                ReDim arPixel((bmd.Stride * m_Height) - 1)
            Catch
               gdStatus = GdPictureStatus.OutOfMemory
            End Try

            If gdStatus = GdPictureStatus.OK Then
               h = GCHandle.Alloc(arPixel, GCHandleType.Pinned)
               bmd.Scan0 = h.AddrOfPinnedObject
               bmd.PixelFormat = nPixelFormat
               gdStatus = GdPictureBitmapManager.BitmapLockBits(nBitmap, FilterRect, ImageLockMode.UserInputBuffer Or ImageLockMode.ReadOnly, nPixelFormat, bmd, True)
            End If

         Else

            h = GCHandle.Alloc(arPixel, GCHandleType.Pinned)
            bmd.Scan0 = h.AddrOfPinnedObject
            ' The write path takes the caller's arPixel as it is, so its length and layout must
            ' match the stride worked out above.
            gdStatus = GdPictureBitmapManager.BitmapLockBits(nBitmap, FilterRect, ImageLockMode.UserInputBuffer Or ImageLockMode.WriteOnly, nPixelFormat, bmd, True)

         End If


         If gdStatus = GdPictureStatus.OK Then
            gdStatus = GdPictureBitmapManager.BitmapUnlockBits(nBitmap, bmd)
         End If

      h.Free()

      Return gdStatus

   End Function

    ''' <summary>
    ''' Applies filter nFilter to FilterRect of image nBitmap and returns a status. Filters that
    ''' answer a question put their answer in nOutputValue instead of changing the image. nFactor,
    ''' nParam1 to nParam3 and the hue, saturation and luminosity values mean different things for
    ''' different filters, as each Case shows. Native-library filters work on the whole locked image
    ''' and are limited to the rectangle by the coordinates they receive. The managed filters work
    ''' on a copy of the rectangle only.
    ''' </summary>
    Friend Function ApplyFilter(nFilter As GdPictureFilter, nBitmap As Integer, nFactor As Double, ByRef FilterRect As RECT, ByRef oMatrix3x3xFilter As Matrix3x3xFilter, Optional nHue As Single = 0.0F, Optional nSaturation As Single = 0.5F, Optional nLuminosity As Single = 1.0F, Optional nParam1 As Double = 0.0#, Optional nParam2 As Double = 0.0#, Optional nParam3 As Double = 0.0#, Optional ByRef nOutputValue As Double = 0.0#) As GdPictureStatus

      Dim gdStatus As GdPictureStatus = GdPictureStatus.OK
      ' Bit weights used when packing 1bpp output; only indices 1 to 8 are filled and read.
      Dim BitVal(8) As Byte
      Dim nStride As Integer, nSize As Integer
      Dim bmd As BitmapData = Nothing, bmdOut As BitmapData = Nothing

      If m_CheckLicense Then
	     If Not CheckLicenseImageProc(False) Then Return GdPictureStatus.InvalidLicense
      End If

      ' Checked after the license, so an unlicensed call returns InvalidLicense even for an
      ' invalid handle.
      If Not GdPictureBitmapManager.IsValidGdPictureImage(nBitmap) Then
        Return GdPictureStatus.InvalidParameter
      End If

			Dim nHeight As Integer
			Dim nWidth As Integer
			Dim nBitDepth As Integer
			Dim nPixelFormat As PixelFormat

			' The full image size is read here, apart from FilterRect: the native path locks the
			' whole image, and Twirl and MirrorRounded compare it with the rectangle.
			GdPictureBitmapManager.GetHeight(nBitmap, nHeight)
			GdPictureBitmapManager.GetWidth(nBitmap, nWidth)
			GdPictureBitmapManager.GetBitDepth(nBitmap, nBitDepth)
			nPixelFormat = GdPictureBitmapManager.GetGdPictureImagePixelFormat(nBitmap)

			' Keeps the starting format because the native path may convert the image to 24bpp,
			' and the decision to return to 1bpp afterwards depends on the starting format.
			Dim originalPixelFormat As PixelFormat = nPixelFormat

			Dim pPalARGB As New ColorPaletteARGB
			Dim bGrayScalePalette As Boolean = False
			' For indexed images the palette is read; an 8bpp gray palette later decides both how
			' 8bpp results are written and the fISGRAYSCALE answer.
			If GdPictureBitmapManager.IsPixelFormatIndexed(nPixelFormat) Then
				pPalARGB.Initialize()
				GdPictureBitmapManager.GetImagePaletteARGB(nBitmap, pPalARGB)
				If nBitDepth = 8 Then
					bGrayScalePalette = GdPictureBitmapManager.HasGrayPalette(pPalARGB, False)
				End If
			End If

			Dim bPreserveIndexedPixelFormat As Boolean

  ' The native route is taken when the library has the filter and it can be enabled; if enabling
  ' fails the method returns Aborted rather than falling back to the managed filters.
  If GDPICTUREFILTERS_HasLibFilterSupport(nFilter) Then
			If EnableGdFILTERS(True) Then

                bPreserveIndexedPixelFormat = False
                ' If the library cannot work on the image's current format, the image is first
                ' brought to 24bpp.
                Dim bHasNativePixelFormat As Boolean = GDPICTUREFILTERS_HasNativePixelFormatSupport(nFilter, GDPICTUREFILTERS_GetFilterPixelFormat(nBitmap))
                Dim nNewBitmap As Integer = Nothing

                If Not bHasNativePixelFormat Then
                    ' For fISBLANK the conversion goes into a new image and nBitmap is switched to
                    ' it, so the caller's image keeps its format; that copy is disposed after the
                    ' filter. The other branch keeps working on nBitmap itself.
                    If nFilter = GdPictureFilter.fISBLANK Then
                        bPreserveIndexedPixelFormat = True
                        gdStatus = GdPictureBitmapManager.ConvertPixelFormat(nBitmap, PixelFormat.Format24bppRgb, True, nNewBitmap, False, False)
                        nBitmap = nNewBitmap
                    Else
                        gdStatus = GdPictureBitmapManager.ConvertPixelFormat(nBitmap, PixelFormat.Format24bppRgb, False, 0, False, True)
                    End If

                    ' The depth and format are updated only after a successful conversion, because
                    ' the lock and every native call use them.
                    If gdStatus = GdPictureStatus.OK Then
                        nBitDepth = 24
                        nPixelFormat = PixelFormat.Format24bppRgb
                    End If
                End If

                If gdStatus = GdPictureStatus.OK Then

                    ' The whole image is locked; RECT fields are used here as height and width.
                    Dim rectFilter As New RECT With {.Bottom = nHeight, .RightRect = nWidth}
                    ' Without UserInputBuffer, Scan0 points at the image's own pixels, so the
                    ' native routines change the image directly through nScan0 and nScanStride.
                    gdStatus = GdPictureBitmapManager.BitmapLockBits(nBitmap, rectFilter, ImageLockMode.WriteOnly, nPixelFormat, bmd, False)
                    If gdStatus <> GdPictureStatus.OK Then Return gdStatus

                    Dim nScan0 As IntPtr = bmd.Scan0
                    Dim nScanStride As Integer = bmd.Stride

                    ' Cases that set filterDone to False are the ones whose result is reduced back
                    ' to 1bpp when the image started as 1bpp.
                    Dim filterDone As Boolean = True
                    ' Set only by the fISNEGATIVE and fISBLANK queries, so that reading an image
                    ' does not mark it as edited.
                    Dim filterLocked As Boolean = False

                    Select Case nFilter
                        ' Every Case passes the same image description plus the rectangle's
                        ' LeftRect, Top, RightRect and Bottom, and casts the routine's integer
                        ' result to GdPictureStatus.
                        Case GdPictureFilter.fNEGATIVE : filterDone = False : gdStatus = CType(GDPICTUREFILTERS_Negative(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fCONNECTION : gdStatus = CType(GDPICTUREFILTERS_ConnectedContour(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        ' CInt rounds nFactor to the nearest integer, with halves going to the
                        ' even number, so 2.5 becomes 2 and 3.5 becomes 4.
                        Case GdPictureFilter.fBRIGHTNESS : gdStatus = CType(GDPICTUREFILTERS_Brightness(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fSWAPBANK : gdStatus = CType(GDPICTUREFILTERS_SwapBank(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fADDNOISE : gdStatus = CType(GDPICTUREFILTERS_AddNoise(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fMEDIAN : gdStatus = CType(GDPICTUREFILTERS_Median(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        ' Unlike the other cases, nParam1 reaches this routine as a Double, and
                        ' nParam2 is rounded to an integer.
                        Case GdPictureFilter.fUNSHARPMASK : gdStatus = CType(GDPICTUREFILTERS_UnsharpMask(nScan0, CInt(nFactor), CDbl(nParam1), CInt(nParam2), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fGAUSSIAN : gdStatus = CType(GDPICTUREFILTERS_Gaussian(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fMIN : filterDone = False : gdStatus = CType(GDPICTUREFILTERS_Minimum(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fMAX : filterDone = False : gdStatus = CType(GDPICTUREFILTERS_Maximum(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        ' fDESPECKLE and fDESPECKLEMORE both call the median routine, with fixed
                        ' values of 1 and 2 in place of nFactor.
                        Case GdPictureFilter.fDESPECKLE : filterDone = False : gdStatus = CType(GDPICTUREFILTERS_Median(nScan0, 1, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fBITONALDESPECKLE : filterDone = False : gdStatus = CType(GDPICTUREFILTERS_BitonalDespeckle(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fBITONALDESPECKLEMORE : filterDone = False : gdStatus = CType(GDPICTUREFILTERS_BitonalDespeckleMore(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fSTUCKIBW : filterDone = False : gdStatus = CType(GDPICTUREFILTERS_StuckiBW(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fBURKEBW : filterDone = False : gdStatus = CType(GDPICTUREFILTERS_BurkeBW(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fFLOYDSTEINBERGBW : filterDone = False : gdStatus = CType(GDPICTUREFILTERS_FloydSteinbergBW(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fDIFFUSE : gdStatus = CType(GDPICTUREFILTERS_Diffuse(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        ' Counting filters store their result in nOutputValue and leave gdStatus
                        ' at OK, whatever the routine returns.
                        Case GdPictureFilter.fCOUNTCOLOR : nOutputValue = CInt(GDPICTUREFILTERS_CountColor(nScan0, CInt(nParam1), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom))
                        Case GdPictureFilter.fTransparencyColor : gdStatus = CType(GDPICTUREFILTERS_TransparencyColor(nScan0, CInt(nParam1), CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fTransparencyColorChromaKey : gdStatus = CType(GDPICTUREFILTERS_TransparencyChromaKey(nScan0, CInt(nParam1), CInt(nParam2), CInt(nParam3), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fSWAPCOLOR : filterDone = False : gdStatus = CType(GDPICTUREFILTERS_SwapColor(nScan0, CInt(nParam1), CInt(nParam2), CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fCOLORIZE : gdStatus = CType(GDPICTUREFILTERS_Colorize(nScan0, nHue, nSaturation, nLuminosity, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fSOFTEN : gdStatus = CType(GDPICTUREFILTERS_Soften(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fEMBOSS : gdStatus = CType(GDPICTUREFILTERS_Emboss(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fENGRAVE : gdStatus = CType(GDPICTUREFILTERS_Engrave(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fEMBOSSMORE : gdStatus = CType(GDPICTUREFILTERS_EmbossMore(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fENGRAVEMORE : gdStatus = CType(GDPICTUREFILTERS_EngraveMore(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fADJUSTRGB : gdStatus = CType(GDPICTUREFILTERS_AdjustRGB(nScan0, CInt(nParam1), CInt(nParam2), CInt(nParam3), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fCONTOUR : gdStatus = CType(GDPICTUREFILTERS_Contour(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fNEARESTCOLORBW : gdStatus = CType(GDPICTUREFILTERS_NearestColorBW(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fRedComponentsScale : gdStatus = CType(GDPICTUREFILTERS_RedComponentScale(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fRedComponentsRemove : gdStatus = CType(GDPICTUREFILTERS_RedComponentRemove(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fRedComponents : gdStatus = CType(GDPICTUREFILTERS_RedComponent(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fGreenComponents : gdStatus = CType(GDPICTUREFILTERS_GreenComponent(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fBlueComponents : gdStatus = CType(GDPICTUREFILTERS_BlueComponent(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fBlueComponentsRemove : gdStatus = CType(GDPICTUREFILTERS_BlueComponentRemove(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fGreenComponentsRemove : gdStatus = CType(GDPICTUREFILTERS_GreenComponentRemove(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fGreenComponentsScale : gdStatus = CType(GDPICTUREFILTERS_GreenComponentScale(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fBlueComponentsScale : gdStatus = CType(GDPICTUREFILTERS_BlueComponentScale(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fEDGE : gdStatus = CType(GDPICTUREFILTERS_EdgeEnahnce(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fERODEBLACK : gdStatus = CType(GDPICTUREFILTERS_BinaryMax(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fDILATEBLACK : gdStatus = CType(GDPICTUREFILTERS_BinaryMin(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fBLUR : gdStatus = CType(GDPICTUREFILTERS_Blur(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fSUBTRACTBGK : gdStatus = CType(GDPICTUREFILTERS_SubtractBGK(nScan0, CInt(nFactor), CInt(nParam1), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        ' The raw result of the native routine is returned in nOutputValue,
                        ' because this path returns before the 0-or-1 mapping at the end of the
                        ' method.
                        Case GdPictureFilter.fISNEGATIVE : filterLocked = True : nOutputValue = GDPICTUREFILTERS_IsNegativeDocument(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom)
                        ' This call gets the whole locked image, with no rectangle coordinates, a
                        ' fixed 160, nParam1 and nParam2 rounded to an integer.
                        Case GdPictureFilter.fISBLANK : filterLocked = True : nOutputValue = GDPICTUREFILTERS_IsBlank(nScan0, 160, nParam1, CInt(nParam2), nWidth, nHeight, nBitDepth, nScanStride)
                        Case GdPictureFilter.fAVERAGECOLOR : nOutputValue = CInt(GDPICTUREFILTERS_AverageColor(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom))
                        Case GdPictureFilter.fTRANSPARENCYTOBLUE : nOutputValue = GDPICTUREFILTERS_TransparencyToBlue(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom)
                        Case GdPictureFilter.fDESPECKLEMORE : filterDone = False : gdStatus = CType(GDPICTUREFILTERS_Median(nScan0, 2, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fRedEyesCorrection : gdStatus = CType(GDPICTUREFILTERS_RedEyesCorrection(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fSCANLINE : gdStatus = CType(GDPICTUREFILTERS_Scanline(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fORDEREDDITHERBW : gdStatus = CType(GDPICTUREFILTERS_OrderedDitherBW(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fEQUALIZEINTENSITY : gdStatus = CType(GDPICTUREFILTERS_HistogramEqualize(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fTRANSPARENCY : gdStatus = CType(GDPICTUREFILTERS_Transparency(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fERODE : gdStatus = CType(GDPICTUREFILTERS_Erode(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fDILATE : gdStatus = CType(GDPICTUREFILTERS_Dilate(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fRELIEF : gdStatus = CType(GDPICTUREFILTERS_Relief(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fSHARPEN : gdStatus = CType(GDPICTUREFILTERS_Sharpen(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fSMOOTH : gdStatus = CType(GDPICTUREFILTERS_Smooth(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fSATURATION : gdStatus = CType(GDPICTUREFILTERS_Saturate(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fGAMMA : gdStatus = CType(GDPICTUREFILTERS_Gamma(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fCONTRAST : gdStatus = CType(GDPICTUREFILTERS_Contrast(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fGRAYSCALE : gdStatus = CType(GDPICTUREFILTERS_GrayScale(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        Case GdPictureFilter.fSTRETCH : gdStatus = CType(GDPICTUREFILTERS_StretchHistogram(nScan0, nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                        ' Brightness, contrast, saturation and gamma are applied in turn from
                        ' nFactor, nParam1, nParam2 and nParam3. Each step is skipped at its
                        ' neutral value (0 for the first three, 100 for gamma), and the chain
                        ' stops at the first failure. For example nFactor = 10, nParam1 = 0,
                        ' nParam2 = 0 and nParam3 = 100 runs only the brightness step.
                        Case GdPictureFilter.fBCSG
                            If nFactor <> 0.0# Then gdStatus = CType(GDPICTUREFILTERS_Brightness(nScan0, CInt(nFactor), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                            If gdStatus = GdPictureStatus.OK Then
                                If nParam1 <> 0.0# Then gdStatus = CType(GDPICTUREFILTERS_Contrast(nScan0, CInt(nParam1), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                                If gdStatus = GdPictureStatus.OK Then
                                    If nParam2 <> 0.0# Then gdStatus = CType(GDPICTUREFILTERS_Saturate(nScan0, CInt(nParam2), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                                    ' Gamma's neutral value is 100, not 0, so a gamma step runs
                                    ' only when nParam3 differs from 100.
                                    If gdStatus = GdPictureStatus.OK Then If nParam3 <> 100 Then gdStatus = CType(GDPICTUREFILTERS_Gamma(nScan0, CInt(nParam3), nWidth, nHeight, nBitDepth, nScanStride, FilterRect.LeftRect, FilterRect.Top, FilterRect.RightRect, FilterRect.Bottom), GdPictureStatus)
                                End If
                            End If
                    End Select

                    ' The status of this unlock is not kept; gdStatus still holds the filter's
                    ' result.
                    GdPictureBitmapManager.BitmapUnlockBits(nBitmap, bmd)

                    If gdStatus = GdPictureStatus.OK Then
                        If Not bPreserveIndexedPixelFormat Then
                            ' An image that started as 1bpp is reduced back to 1bpp only after
                            ' filters that cleared filterDone; the other filters leave the image
                            ' in the format they produced.
                            If originalPixelFormat = PixelFormat.Format1bppIndexed AndAlso Not filterDone Then
                                Dim ImgProc As New GdPictureImaging
                                Try
                                    gdStatus = ImgProc.ConvertTo1BppFast(nBitmap)
                                Finally
                                    If ImgProc IsNot Nothing Then ImgProc.Dispose()
                                End Try
                            End If
                            ' Only images whose pixels were meant to change are marked as edited.
                            If Not filterLocked Then GdPictureBitmapManager.MarkAsEdited(nBitmap)
                        Else
                            ' This branch runs only for fISBLANK on a converted copy; disposing
                            ' the copy does not touch the caller's image, whose handle was passed
                            ' by value.
                            GdPictureBitmapManager.DisposeImage(nBitmap)
                        End If
                    End If

                End If
                ' The native path always returns here, so none of the managed code below runs for
                ' filters the library supports.
                Return gdStatus

            Else
                ' The library has the filter but could not be enabled.
                Return GdPictureStatus.Aborted
            End If

        End If

        ' Flags for the managed path; the query results at the end of the method are built from
        ' them.
        Dim bColorModified As Boolean = False, bIsBlank As Boolean = False, bIsGrayScale As Boolean = False, bIsNegative As Boolean = False, bIsBitonal As Boolean = False
        Dim SourceARGB As ColorARGB() = Nothing, DestinationARGB As ColorARGB() = Nothing

        pPalARGB.Initialize()
        m_Height = FilterRect.Bottom
        m_Width = FilterRect.RightRect

        ' A rectangle with zero or negative width or height skips all pixel work; gdStatus stays
        ' OK and query filters answer 0.
        If m_Height > 0 AndAlso m_Width > 0 Then

            Try
                ' One ColorARGB per pixel of the rectangle, in row order: 20 by 10 gives 200
                ' entries. The private routines index it with m_Width and m_Height set just above.
                ReDim SourceARGB(((m_Width * m_Height)) - 1)
            Catch
                gdStatus = GdPictureStatus.OutOfMemory
            End Try

            Dim h As GCHandle
            If gdStatus = GdPictureStatus.OK Then
                ' SourceARGB stays pinned, and bmd keeps pointing at it, until h.Free below,
                ' because the same bmd is used again for the later writes.
                h = GCHandle.Alloc(SourceARGB, GCHandleType.Pinned)
                bmd.Height = m_Height
                bmd.Width = m_Width
                bmd.PixelFormat = PixelFormat.Format32bppPArgb
                bmd.Stride = GdPictureBitmapManager.GetStrideNext32(m_Width, 32)
                bmd.Scan0 = h.AddrOfPinnedObject
                If gdStatus = GdPictureStatus.OK Then
                    ' The rectangle is read as premultiplied ARGB, so each colour value is already
                    ' scaled by its pixel's alpha when the filters see it.
                    gdStatus = GdPictureBitmapManager.BitmapLockBits(nBitmap, FilterRect, ImageLockMode.UserInputBuffer Or ImageLockMode.ReadOnly, PixelFormat.Format32bppPArgb, bmd, True)
                    If gdStatus = GdPictureStatus.OK Then gdStatus = GdPictureBitmapManager.BitmapUnlockBits(nBitmap, bmd)
                End If
            End If

            ' These filters read neighbouring or moved pixels, so they need an untouched copy. The
            ' copy goes in as bDATA and is only read, while the routine writes its result into
            ' SourceARGB. Without the copy, pixels already changed would feed the pixels computed
            ' after them.
            If gdStatus = GdPictureStatus.OK And (nFilter = GdPictureFilter.fMATRIX Or nFilter = GdPictureFilter.fPIXELIZE Or nFilter = GdPictureFilter.fHWAVES Or nFilter = GdPictureFilter.fVWAVES Or nFilter = GdPictureFilter.fTWIRL Or nFilter = GdPictureFilter.fMIRRORROUNDED Or nFilter = GdPictureFilter.fSWIRL Or nFilter = GdPictureFilter.fREMOVEISOLATEDBLACK Or nFilter = GdPictureFilter.fFillHolesBLACK Or nFilter = GdPictureFilter.fREMOVELINES Or nFilter = GdPictureFilter.fAQUA Or nFilter = GdPictureFilter.fREMOVEISOLATEDBLACK2X2) Then
                Try
                    ReDim DestinationARGB(SourceARGB.Length - 1)
                    SourceARGB.CopyTo(DestinationARGB, 0)
                Catch
                    gdStatus = GdPictureStatus.OutOfMemory
                End Try
            End If

            If gdStatus = GdPictureStatus.OK Then
                Select Case nFilter
                    Case GdPictureFilter.fPIXELIZE : Pixelize(CInt(nFactor), SourceARGB, DestinationARGB)
                    Case GdPictureFilter.fAQUA : Aqua(SourceARGB, DestinationARGB)
                    Case GdPictureFilter.fISGRAYSCALE
                        ' When the palette is already gray the pixel scan is skipped;
                        ' bGrayScalePalette doubles as the fISGRAYSCALE result.
                        If Not bGrayScalePalette Then bGrayScalePalette = IsGrayscale(SourceARGB)
                    ' nParam1 is the threshold on the sum of red, green and blue; 0 asks for pure
                    ' black and white only.
                    Case GdPictureFilter.fISBITONAL : bIsBitonal = IsBitonal(SourceARGB, CInt(nParam1))
                    Case GdPictureFilter.fHWAVES : hwaves(nParam1, nParam2, SourceARGB, DestinationARGB)
                    Case GdPictureFilter.fVWAVES : vWaves(nParam1, nParam2, SourceARGB, DestinationARGB)
                    Case GdPictureFilter.fMATRIX : MatrixFilter(oMatrix3x3xFilter, SourceARGB, DestinationARGB)
                    Case GdPictureFilter.fFIRE : Fire(SourceARGB)
                    Case GdPictureFilter.fTWIRL
                        ' When the rectangle is smaller than the image in either direction,
                        ' unmapped pixels keep their original colour instead of turning white. For
                        ' example a 50 by 80 rectangle in a 100 by 80 image passes False.
                        If nHeight > m_Height Or nWidth > m_Width Then
                            Twirl(nFactor, False, SourceARGB, DestinationARGB)
                        Else
                            Twirl(nFactor, True, SourceARGB, DestinationARGB)
                        End If
                    Case GdPictureFilter.fMIRRORROUNDED
                        If nHeight > m_Height Or nWidth > m_Width Then
                            MirrorRounded(False, SourceARGB, DestinationARGB)
                        Else
                            MirrorRounded(True, SourceARGB, DestinationARGB)
                        End If
                    ' A radius of 0 tells Swirl to use half the rectangle's diagonal.
                    Case GdPictureFilter.fSWIRL : Swirl(nFactor, 0, 0, SourceARGB, DestinationARGB)
                    Case GdPictureFilter.fREMOVEISOLATEDBLACK : RemoveIsolatedBlack(SourceARGB, DestinationARGB)
                    Case GdPictureFilter.fFillHolesBLACK : FillHoles(CInt(nFactor), SourceARGB, DestinationARGB)
                    Case GdPictureFilter.fREMOVELINES : RemoveLines(CInt(nFactor), CInt(nParam1), SourceARGB, DestinationARGB)
                    Case GdPictureFilter.fREMOVEISOLATEDBLACK2X2 : RemoveIsolatedBlack2x2x(SourceARGB, DestinationARGB)
                    Case GdPictureFilter.fHALO : HALO(SourceARGB, CInt(nParam1), CInt(nParam2), CInt(nParam3))
                End Select

                ' The three query filters never write back, so the image is unchanged after they
                ' run.
                If gdStatus = GdPictureStatus.OK AndAlso nFilter <> GdPictureFilter.fISBLANK AndAlso nFilter <> GdPictureFilter.fISGRAYSCALE AndAlso nFilter <> GdPictureFilter.fISBITONAL Then
                    Select Case nPixelFormat

                        ' For 1bpp images the result is packed into bits, with each row padded to
                        ' the stride GetStrideNext32 gives for 1 bit per pixel.
                        Case PixelFormat.Format1bppIndexed
                            bmdOut.Height = m_Height
                            bmdOut.Width = m_Width
                            nStride = GdPictureBitmapManager.GetStrideNext32(m_Width, 1)
                            bmdOut.Stride = nStride
                            nSize = nStride * m_Height
                            Dim pPixels() As Byte = New Byte(nSize - 1) {}
                            Dim hdl As GCHandle = GCHandle.Alloc(pPixels, GCHandleType.Pinned)
                            bmdOut.Scan0 = hdl.AddrOfPinnedObject
                            Dim pArrayRGB() As ColorARGB = SourceARGB
                            Dim unused As Integer = 0, offv As Integer = 0, pixel As Integer = 9
                            ' Fills BitVal(1) to BitVal(8) with 1, 2, 4 and so on up to 128.
                            For iv As Integer = 0 To 7
                                BitVal(iv + 1) = CByte(Math.Pow(2, iv))
                            Next
                            For k As Integer = 1 To m_Height
                                ' The counter is reset on every row because each row starts on a
                                ' new byte. It drops to 8 before the first pixel, so the leftmost
                                ' pixel of a byte uses weight 128 and the eighth uses 1.
                                pixel = 9
                                For id As Integer = 1 To m_Width
                                    pixel -= 1
                                    ' A pixel whose red, green and blue add up to more than 380
                                    ' sets its bit; all others leave it 0, since the new array
                                    ' starts as zeros.
                                    If CInt(pArrayRGB(offv).Blue) + pArrayRGB(offv).Red + pArrayRGB(offv).Green > 380 Then
                                        ' Int of a negative number rounds down, so -Int(-(id / 8))
                                        ' is id / 8 rounded up. This makes the index nStride * (k
                                        ' - 1) + ceiling(id / 8) - 1: pixels 1 to 8 of a row go to
                                        ' byte 0, pixel 9 to byte 1.
                                        unused = CInt(nStride * (k - 1) - Int(-(id / 8)) - 1)
                                        ' Each bit is added once per pixel, so the byte never goes
                                        ' past 255.
                                        pPixels(unused) += BitVal(pixel)
                                    End If
                                    If pixel = 1 Then pixel = 9
                                    offv += 1
                                Next
                            Next

                            ' The packed bits are written into the rectangle; pPixels stays pinned
                            ' until the unlock has finished.
                            gdStatus = GdPictureBitmapManager.BitmapLockBits(nBitmap, FilterRect, ImageLockMode.UserInputBuffer Or ImageLockMode.WriteOnly, PixelFormat.Format1bppIndexed, bmdOut, True)
                            If gdStatus = GdPictureStatus.OK Then gdStatus = GdPictureBitmapManager.BitmapUnlockBits(nBitmap, bmdOut)
                            hdl.Free()

                        ' For 8bpp images with a gray palette, each pixel's blue value becomes its
                        ' palette index, with rows packed at one byte per pixel. Otherwise the
                        ' colours are written back at 32 bits and the image is quantised to 256
                        ' colours.
                        Case PixelFormat.Format8bppIndexed
                            If bGrayScalePalette Then
                                Dim pPixels() As Byte
                                bmdOut.Height = m_Height
                                bmdOut.Width = m_Width
                                ' One byte per pixel with no row padding, so the index into
                                ' SourceARGB and pPixels is the same.
                                nStride = m_Width : bmdOut.Stride = nStride
                                nSize = nStride * m_Height
                                ReDim pPixels(nSize - 1)
                                Dim hdl2 As GCHandle = GCHandle.Alloc(pPixels, GCHandleType.Pinned)
                                bmdOut.Scan0 = hdl2.AddrOfPinnedObject
                                Dim offv As Integer = 0
                                For vv As Integer = 1 To m_Height
                                    For hv As Integer = 1 To m_Width
                                        pPixels(offv) = SourceARGB(offv).Blue
                                        offv += +1
                                    Next
                                Next
                                gdStatus = GdPictureBitmapManager.BitmapLockBits(nBitmap, FilterRect, ImageLockMode.UserInputBuffer Or ImageLockMode.WriteOnly, PixelFormat.Format8bppIndexed, bmdOut, True)
                                If gdStatus = GdPictureStatus.OK Then gdStatus = GdPictureBitmapManager.BitmapUnlockBits(nBitmap, bmdOut)
                                hdl2.Free()
                            Else
                                ' Writes the filtered 32-bit pixels into the 8bpp image through
                                ' the bmd that still points at the pinned SourceARGB.
                                gdStatus = GdPictureBitmapManager.BitmapLockBits(nBitmap, FilterRect, ImageLockMode.UserInputBuffer Or ImageLockMode.WriteOnly, PixelFormat.Format32bppPArgb, bmd, True)
                                If gdStatus = GdPictureStatus.OK Then gdStatus = GdPictureBitmapManager.BitmapUnlockBits(nBitmap, bmd)
                                If gdStatus = GdPictureStatus.OK Then
                                    Dim nNewBitmap As Integer = Nothing
                                    ' Quantises the image into a new 8bpp image and puts it in
                                    ' nBitmap's place; the status of UpdateGdPictureImage is not
                                    ' checked.
                                    If GdPictureBitmapManager.Quantization(nBitmap, nNewBitmap, 256, False, Nothing, True, PixelFormat.Format8bppIndexed, 0) = GdPictureStatus.OK Then
                                        GdPictureBitmapManager.UpdateGdPictureImage(nBitmap, nNewBitmap)
                                    End If
                                End If
                            End If

                        ' Every other pixel format takes the 32-bit result as it is, written by
                        ' the block below.
                        Case Else
                            bColorModified = True

                    End Select
                End If

                ' bColorModified is set only by the Case Else above, so 1bpp and 8bpp images,
                ' which were already written, are not written twice.
                If bColorModified Then
                    ' Writes SourceARGB back through the same bmd that described it for the read,
                    ' while h still pins it.
                    gdStatus = GdPictureBitmapManager.BitmapLockBits(nBitmap, FilterRect, ImageLockMode.UserInputBuffer Or ImageLockMode.WriteOnly, PixelFormat.Format32bppPArgb, bmd, True)
                    If gdStatus = GdPictureStatus.OK Then gdStatus = GdPictureBitmapManager.BitmapUnlockBits(nBitmap, bmd)
                End If
            End If
            ' The handle is allocated only if SourceARGB could be created, so the check avoids
            ' freeing a handle that was never allocated.
            If h.IsAllocated Then h.Free()

        End If

        ' Query filters report 1 or 0 in nOutputValue; a failed status always gives 0.
        If nFilter = GdPictureFilter.fISGRAYSCALE Or nFilter = GdPictureFilter.fISBLANK Or nFilter = GdPictureFilter.fISBITONAL Or nFilter = GdPictureFilter.fISNEGATIVE Then
            nOutputValue = 0
            Select Case nFilter
                Case GdPictureFilter.fISGRAYSCALE
                    If gdStatus = GdPictureStatus.OK Then If bGrayScalePalette Then nOutputValue = 1
                Case GdPictureFilter.fISNEGATIVE
                    If gdStatus = GdPictureStatus.OK Then If bIsNegative Then nOutputValue = 1
                Case GdPictureFilter.fISBLANK
                    If gdStatus = GdPictureStatus.OK Then If bIsBlank Then nOutputValue = 1
                Case GdPictureFilter.fISBITONAL
                    If gdStatus = GdPictureStatus.OK Then If bIsBitonal Then nOutputValue = 1
            End Select
        End If

        Return gdStatus

    End Function
#End Region

#Region "Private functions"
    ''' <summary>
    ''' Recolours pixels whose blue is at least their red: red is raised by the mean of the three
    ''' channels, then blue becomes the distance between the new red and a new mean. Assigning the
    ''' Double results to Integer rounds them, and each channel is clamped to 0..255. Example: B =
    ''' 100, G = 50, R = 80 gives R = 157 and B = |157 - 307 / 3| rounded to 55, with green
    ''' unchanged. Pixels with less blue than red are left as they are.
    ''' </summary>
    Private Sub Fire(ByVal iDATA() As ColorARGB)
        Dim B, G, R, nX As Integer

        For nX = 0 To m_Width * m_Height - 1
            B = iDATA(nX).Blue
            G = iDATA(nX).Green
            R = iDATA(nX).Red
            If B >= R Then
                R = R + (R + G + B) / 3
                ' The mean here already uses the raised red and the original blue.
                B = Math.Abs(R - (R + G + B) / 3)
            End If
            If R < 0 Then R = 0
            If R > 255 Then R = 255
            If G < 0 Then G = 0
            If G > 255 Then G = 255
            If B < 0 Then B = 0
            If B > 255 Then B = 255
            iDATA(nX).Blue = B
            iDATA(nX).Green = G
            iDATA(nX).Red = R
        Next nX

    End Sub

    ''' <summary>
    ''' Returns False at the first pixel whose red, green and blue differ, and True when all pixels
    ''' have equal channels.
    ''' </summary>
    Private Function IsGrayscale(iDATA() As ColorARGB) As Boolean
        Dim nX As Integer

        For nX = 0 To m_Width * m_Height - 1
            If iDATA(nX).Red <> iDATA(nX).Blue Or iDATA(nX).Red <> iDATA(nX).Green Then
                Return False
            End If
        Next nX

        Return True
    End Function

    ''' <summary>
    ''' Decides whether the rectangle is close to black and white by testing each pixel's channel
    ''' sum. With Threshold 0, every sum must be exactly 0 or 765. Otherwise the share of pixels
    ''' within Threshold of either end must reach (765 - Threshold) / 7.65 percent. Example:
    ''' Threshold = 153 needs at least 80 percent of pixels with a sum of at most 153 or at least
    ''' 612.
    ''' </summary>
    Private Function IsBitonal(iDATA() As ColorARGB, Threshold As Integer) As Boolean
        Dim nX As Integer, temp As Integer
        Dim nLength As Integer
        nLength = m_Width * m_Height
        ' The threshold is capped at 765, the largest possible sum of three channels.
        If Threshold > 255 * 3 Then Threshold = 255 * 3
        If Threshold > 255 * 3 Then Threshold = 255 * 3
        If Threshold = 0 Then
            For nX = 0 To nLength - 1
                temp = CInt(iDATA(nX).Red) + iDATA(nX).Green + iDATA(nX).Blue
                Select Case temp
                    Case 0
                    Case 3 * 255
                    Case Else
                        Return False
                End Select
            Next nX
        Else
            Dim Ref As Integer = 0
            Dim Prc As Double
            Dim Dif0 As Integer, Dif255 As Integer
            For nX = 0 To nLength - 1
                temp = CInt(iDATA(nX).Red) + iDATA(nX).Green + iDATA(nX).Blue
                ' Dif0 is the distance from white (765) and Dif255 the distance from black (0).
                Dif0 = System.Math.Abs(255 * 3 - temp)
                Dif255 = (temp)
                If Dif0 <= Threshold OrElse Dif255 <= Threshold Then
                    Ref += 1
                End If
            Next nX
            ' The division is never by zero, because ApplyFilter calls this routine only for a
            ' rectangle with a positive area.
            Prc = Ref / (m_Width * m_Height) * 100
            Return (Prc >= ((255 * 3 - Threshold) / (255 * 3 / 100)))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Turns white every inner pixel that is black in the copy and whose four direct neighbours are
    ''' white in the copy. Only the blue channel is compared, and alpha is never changed. Because
    ''' the test reads bDATA, whitening one pixel does not change the result for its neighbours.
    ''' </summary>
    Private Sub RemoveIsolatedBlack(iDATA() As ColorARGB, bDATA() As ColorARGB)
        Dim nIdx As Integer = 0, j As Integer, i As Integer

            ' Rows and columns run from 2 to one less than the size, 1-based, so every pixel has a
            ' neighbour on each side.
            For j = 2 To m_Height - 1
                For i = 2 To m_Width - 1
                    nIdx = (j - 1) * m_Width + i - 1
                    ' Converts 1-based (i, j) to a 0-based index: with a width of 5, i = 2 and j =
                    ' 2 give 6.
                    If bDATA(nIdx).Blue = 0 AndAlso _
                        bDATA(nIdx - 1).Blue = 255 AndAlso bDATA(nIdx + 1).Blue = 255 AndAlso _
                         bDATA(nIdx - m_Width).Blue = 255 AndAlso bDATA(nIdx + m_Width).Blue = 255 Then

                        iDATA(nIdx).Blue = 255
                        iDATA(nIdx).Green = 255
                        iDATA(nIdx).Red = 255

                    End If
                Next i
            Next j

    End Sub


    ''' <summary>
    ''' Whitens a 2 by 2 black block when all 12 pixels in the ring around it are white in the copy;
    ''' as elsewhere, only the blue channel is tested.
    ''' </summary>
    Private Sub RemoveIsolatedBlack2x2x(iDATA() As ColorARGB, bDATA() As ColorARGB)
        Dim nIdx As Integer = 0, j As Integer, i As Integer


            ' The block reaches one column and one row further than its corner and the ring one
            ' more, so stopping two short of the size keeps every index inside the rectangle.
            For j = 2 To m_Height - 2
                For i = 2 To m_Width - 2
                    nIdx = (j - 1) * m_Width + i - 1
                    ' nIdx is the block's top-left pixel; the ring takes the row above, the row
                    ' two below and the columns just left and right of the block.
                    If _
                    bDATA(nIdx).Blue = 0 AndAlso
                    bDATA(nIdx + 1).Blue = 0 AndAlso
                    bDATA(nIdx + m_Width).Blue = 0 AndAlso
                    bDATA(nIdx + m_Width + 1).Blue = 0 AndAlso
                    bDATA(nIdx - m_Width - 1).Blue = 255 AndAlso
                    bDATA(nIdx - m_Width).Blue = 255 AndAlso
                    bDATA(nIdx - m_Width + 1).Blue = 255 AndAlso
                    bDATA(nIdx - m_Width + 2).Blue = 255 AndAlso
                    bDATA(nIdx - 1).Blue = 255 AndAlso
                    bDATA(nIdx + 2).Blue = 255 AndAlso
                    bDATA(nIdx + m_Width - 1).Blue = 255 AndAlso
                    bDATA(nIdx + m_Width + 2).Blue = 255 AndAlso
                    bDATA(nIdx + m_Width * 2 - 1).Blue = 255 AndAlso
                    bDATA(nIdx + m_Width * 2).Blue = 255 AndAlso
                    bDATA(nIdx + m_Width * 2 + 1).Blue = 255 AndAlso
                    bDATA(nIdx + m_Width * 2 + 2).Blue = 255 Then

                        iDATA(nIdx).Blue = 255
                        iDATA(nIdx).Green = 255
                        iDATA(nIdx).Red = 255
                        iDATA(nIdx + 1).Blue = 255
                        iDATA(nIdx + 1).Green = 255
                        iDATA(nIdx + 1).Red = 255
                        iDATA(nIdx + m_Width).Blue = 255
                        iDATA(nIdx + m_Width).Green = 255
                        iDATA(nIdx + m_Width).Red = 255
                        iDATA(nIdx + m_Width + 1).Blue = 255
                        iDATA(nIdx + m_Width + 1).Green = 255
                        iDATA(nIdx + m_Width + 1).Red = 255
                    End If
                Next i
            Next j

    End Sub

    ''' <summary>
    ''' Fills single white pixels lying between two black ones. Direction 1 checks left and right, 2
    ''' checks above and below, and 0 runs both. Any other value does nothing.
    ''' </summary>
    Private Sub FillHoles(nDirection As Integer, iDATA() As ColorARGB, bDATA() As ColorARGB)
        Dim nIdx As Integer = 0, j As Integer, i As Integer

            Select Case nDirection

                Case 0
                    FillHoles(1, iDATA, bDATA)
                    ' Copies the horizontal result into the copy so the vertical pass tests
                    ' against pixels already filled, not the original image.
                    iDATA.CopyTo(bDATA, 0)
                    FillHoles(2, iDATA, bDATA)

                ' The horizontal pass covers every row but leaves out the first and last columns,
                ' which lack a neighbour on one side.
                Case 1
                    For j = 1 To m_Height
                        For i = 2 To m_Width - 1
                            nIdx = (j - 1) * m_Width + i - 1
                            If bDATA(nIdx).Blue = 255 AndAlso bDATA(nIdx - 1).Blue = 0 AndAlso bDATA(nIdx + 1).Blue = 0 Then

                                iDATA(nIdx).Blue = 0
                                iDATA(nIdx).Green = 0
                                iDATA(nIdx).Red = 0
                            End If
                        Next i
                    Next j

                ' The vertical pass covers every column but leaves out the first and last rows.
                Case 2
                    For j = 2 To m_Height - 1
                        For i = 1 To m_Width
                            nIdx = (j - 1) * m_Width + i - 1
                            If bDATA(nIdx).Blue = 255 AndAlso bDATA(nIdx - m_Width).Blue = 0 AndAlso bDATA(nIdx + m_Width).Blue = 0 Then

                                iDATA(nIdx).Blue = 0
                                iDATA(nIdx).Green = 0
                                iDATA(nIdx).Red = 0
                            End If
                        Next i
                    Next j

            End Select

    End Sub

    ''' <summary>
    ''' Whitens a run of exactly nLineSize black pixels (1 to 3) that has white on both ends in the
    ''' copy. Direction 1 looks along a row and 2 down a column. Example: size 2 and direction 1
    ''' matches white, black, black, white in a row. Other sizes or directions do nothing.
    ''' </summary>
    Private Sub RemoveLines(nDirection As Integer, nLineSize As Integer, iDATA() As ColorARGB, bDATA() As ColorARGB)
        Dim nIdx As Integer = 0, j As Integer, i As Integer

            Select Case nLineSize

                ' A single black pixel with white on both sides along the chosen direction.
                Case 1
                    Select Case nDirection

                        ' The test runs along rows, with neighbours one index apart.
                        Case 1
                            For j = 1 To m_Height
                                For i = 2 To m_Width - 1
                                    nIdx = (j - 1) * m_Width + i - 1
                                    If bDATA(nIdx).Blue = 0 AndAlso bDATA(nIdx - 1).Blue = 255 AndAlso bDATA(nIdx + 1).Blue = 255 Then

                                        iDATA(nIdx).Blue = 255
                                        iDATA(nIdx).Green = 255
                                        iDATA(nIdx).Red = 255
                                    End If
                                Next i
                            Next j

                        ' The test runs down columns, with neighbours m_Width apart.
                        Case 2
                            For j = 2 To m_Height - 1
                                For i = 1 To m_Width
                                    nIdx = (j - 1) * m_Width + i - 1
                                    If bDATA(nIdx).Blue = 0 AndAlso bDATA(nIdx - m_Width).Blue = 255 AndAlso bDATA(nIdx + m_Width).Blue = 255 Then

                                        iDATA(nIdx).Blue = 255
                                        iDATA(nIdx).Green = 255
                                        iDATA(nIdx).Red = 255
                                    End If
                                Next i
                            Next j

                    End Select

                ' Two black pixels with white on both ends; the second pixel is also whitened.
                Case 2
                    Select Case nDirection

                        Case 1
                            For j = 1 To m_Height
                                For i = 2 To m_Width - 2
                                    nIdx = (j - 1) * m_Width + i - 1
                                    ' The run's start is nIdx and its closing white pixel is at
                                    ' nIdx + 2, so columns stop two short of the width.
                                    If _
                                    bDATA(nIdx).Blue = 0 AndAlso
                                    bDATA(nIdx - 1).Blue = 255 AndAlso
                                    bDATA(nIdx + 1).Blue = 0 AndAlso
                                    bDATA(nIdx + 2).Blue = 255 Then

                                        iDATA(nIdx).Blue = 255
                                        iDATA(nIdx).Green = 255
                                        iDATA(nIdx).Red = 255
                                        iDATA(nIdx + 1).Blue = 255
                                        iDATA(nIdx + 1).Green = 255
                                        iDATA(nIdx + 1).Red = 255
                                    End If
                                Next i
                            Next j

                        Case 2
                            For j = 2 To m_Height - 2
                                For i = 1 To m_Width
                                    nIdx = (j - 1) * m_Width + i - 1
                                    If _
                                    bDATA(nIdx).Blue = 0 AndAlso
                                    bDATA(nIdx - m_Width).Blue = 255 AndAlso
                                    bDATA(nIdx + m_Width).Blue = 0 AndAlso
                                    bDATA(nIdx + m_Width * 2).Blue = 255 Then

                                        iDATA(nIdx).Blue = 255
                                        iDATA(nIdx).Green = 255
                                        iDATA(nIdx).Red = 255
                                        iDATA(nIdx + m_Width).Blue = 255
                                        iDATA(nIdx + m_Width).Green = 255
                                        iDATA(nIdx + m_Width).Red = 255
                                    End If
                                Next i
                            Next j

                    End Select

                ' Three black pixels with white on both ends; all three are whitened.
                Case 3
                    Select Case nDirection

                        Case 1
                            For j = 1 To m_Height
                                ' Columns run from 3 to three short of the width, which keeps the
                                ' closing white pixel at nIdx + 3 inside the row.
                                For i = 3 To m_Width - 3
                                    nIdx = (j - 1) * m_Width + i - 1
                                    If _
                                    bDATA(nIdx).Blue = 0 AndAlso
                                    bDATA(nIdx - 1).Blue = 255 AndAlso
                                    bDATA(nIdx + 1).Blue = 0 AndAlso
                                    bDATA(nIdx + 2).Blue = 0 AndAlso
                                    bDATA(nIdx + 3).Blue = 255 Then

                                        iDATA(nIdx).Blue = 255
                                        iDATA(nIdx).Green = 255
                                        iDATA(nIdx).Red = 255
                                        iDATA(nIdx + 1).Blue = 255
                                        iDATA(nIdx + 1).Green = 255
                                        iDATA(nIdx + 1).Red = 255
                                        iDATA(nIdx + 2).Blue = 255
                                        iDATA(nIdx + 2).Green = 255
                                        iDATA(nIdx + 2).Red = 255
                                    End If
                                Next i
                            Next j

                        Case 2
                            For j = 3 To m_Height - 3
                                For i = 1 To m_Width
                                    nIdx = (j - 1) * m_Width + i - 1
                                    If _
                                    bDATA(nIdx).Blue = 0 AndAlso
                                    bDATA(nIdx - m_Width).Blue = 255 AndAlso
                                    bDATA(nIdx + m_Width).Blue = 0 AndAlso
                                    bDATA(nIdx + m_Width * 2).Blue = 0 AndAlso
                                    bDATA(nIdx + m_Width * 3).Blue = 255 Then

                                        iDATA(nIdx).Blue = 255
                                        iDATA(nIdx).Green = 255
                                        iDATA(nIdx).Red = 255
                                        iDATA(nIdx + m_Width).Blue = 255
                                        iDATA(nIdx + m_Width).Green = 255
                                        iDATA(nIdx + m_Width).Red = 255
                                        iDATA(nIdx + m_Width * 2).Blue = 255
                                        iDATA(nIdx + m_Width * 2).Green = 255
                                        iDATA(nIdx + m_Width * 2).Red = 255
                                    End If
                                Next i
                            Next j

                    End Select

            End Select

    End Sub


    ''' <summary>
    ''' Squeezes each row toward the centre by a factor that depends on how far the row is from the
    ''' middle row, following a circle's curve, so the picture takes a rounded outline. Source
    ''' pixels are read in order and placed at stretched or compressed columns. When several land on
    ''' one column the last one wins.
    ''' </summary>
    Private Sub MirrorRounded(bBlankUnusedPx As Boolean, iDATA() As ColorARGB, bDATA() As ColorARGB)
        Dim bx As Integer, bxStart As Integer, Pw1 As Integer, Pw2 As Integer
        Dim r As Double, l As Double
        Dim IdxDst As Integer, IdxSrc As Integer = 0
        Dim j As Integer, i As Integer

        ' Pre-fills the output with white so columns no source pixel reaches end up white rather
        ' than keeping the original.
        If bBlankUnusedPx Then
            For j = 1 To m_Height
                For i = 1 To m_Width
                    iDATA(IdxSrc).Red = 255
                    iDATA(IdxSrc).Blue = 255
                    iDATA(IdxSrc).Green = 255
                    IdxSrc += 1
                Next i
            Next j
            IdxSrc = 0
        End If

        ' Integer halves of the size; the division is rounded on assignment, so a width of 5 gives
        ' 2.
        Pw1 = m_Width / 2
        Pw2 = m_Height / 2
        For j = 1 To m_Height
            ' Squared distance of the row from the middle, as a fraction of half the height,
            ' capped at 1.
            r = ((CDbl(j - Pw2)) / CDbl(Pw2)) ^ 2
            If r > 1 Then r = 1
            ' Left edge of the row's band. For 100 by 100, row 50 gives r = 0 and bxStart = -1,
            ' while row 10 gives r = 0.64 and bxStart = CInt(50 * 0.4) - 1 = 19.
            bxStart = CInt(Pw1 * (1 - Math.Sqrt(1 - r))) - 1
            ' Scale from source column to output column. For row 10 of that example, (100 - 38) /
            ' 100 = 0.62, so 100 source pixels fit into about 62 columns.
            l = ((CDbl(m_Width - 2 * bxStart)) / CDbl(m_Width))
            bx = bxStart
            For i = 1 To m_Width
                If bx < 0 Then
                    bx = 0
                ElseIf bx > m_Width - 1 Then
                    bx = m_Width - 1
                End If
                ' Clamping above keeps bx inside the row, so the index never crosses into another
                ' row.
                IdxDst = (j - 1) * m_Width + bx
                iDATA(IdxDst).Red = bDATA(IdxSrc).Red
                iDATA(IdxDst).Green = bDATA(IdxSrc).Green
                iDATA(IdxDst).Blue = bDATA(IdxSrc).Blue
                ' Column for the next source pixel; the first pixel of the row is placed at
                ' bxStart itself.
                bx = CInt(bxStart + i * l)
                IdxSrc += 1
            Next i
        Next j

    End Sub

    ''' <summary>
    ''' Rotates each pixel about the centre by an angle that grows with its distance from the
    ''' centre, sampling the copy at the rotated position. Positions outside the rectangle become
    ''' white when bBlankUnusedPx is set, and otherwise keep their current colour. Coordinates are
    ''' 1-based, and the Doubles are rounded when assigned to Integers.
    ''' </summary>
    Private Sub Twirl(nFactor As Double, bBlankUnusedPx As Boolean, iDATA() As ColorARGB, bDATA() As ColorARGB)
        Dim i As Integer = 0
        Dim nIdx As Integer = 0
        Dim R As Double, snip As Integer

        ' The larger side is the distance at which the full twist angle is reached.
        If m_Height > m_Width Then
            snip = m_Height
        Else
            snip = m_Width
        End If
        Dim nI As Integer = m_Width / 2, nJ As Integer, nXo As Integer
        nJ = m_Height / 2
        ' nFactor is clamped to 1..100, so the twist reaches between 0.1 pi and 10 pi radians at
        ' that distance.
        If nFactor < 1 Then nFactor = 1
        If nFactor > 100 Then nFactor = 100
        ' Example: nFactor = 10 gives pi, so a pixel half that distance from the centre turns by
        ' pi / 2.
        Dim nAmount As Double = nFactor / 10 * Math.PI
        Dim nXdp As Integer, nYdp As Integer, Q As Double, Cos_Q As Double, Sin_Q As Double
        For j As Integer = 1 To m_Height
            For i = 1 To m_Width
                ' Distance of the output pixel from the centre, in pixels.
                R = Math.Sqrt((CDbl(i - nI)) ^ 2 + (CDbl(j - nJ)) ^ 2)
                Q = R / snip * nAmount
                Sin_Q = Math.Sin(Q)
                Cos_Q = Math.Cos(Q)
                ' Rotated source column; the row is computed only if the column falls inside the
                ' rectangle.
                nXdp = nI + (i - nI) * Cos_Q - (j - nJ) * Sin_Q
                If (nXdp < 1) Or (nXdp > m_Width) Then
                    If bBlankUnusedPx Then
                        With iDATA(nIdx)
                            .Green = 255
                            .Blue = 255
                            .Red = 255
                        End With
                    End If
                Else
                    nYdp = nJ + (j - nJ) * Cos_Q + (i - nI) * Sin_Q
                    If (nYdp < 1) Or (nYdp > m_Height) Then
                        If bBlankUnusedPx Then
                            With iDATA(nIdx)
                                .Green = 255
                                .Blue = 255
                                .Red = 255
                            End With
                        End If
                    Else
                        ' Converts the 1-based source position to an index into the copy.
                        nXo = (nYdp - 1) * m_Width + nXdp - 1
                        With iDATA(nIdx)
                            .Green = bDATA(nXo).Green
                            .Blue = bDATA(nXo).Blue
                            .Red = bDATA(nXo).Red
                        End With
                    End If
                End If
                nIdx += 1
            Next i
        Next j
    End Sub

    ''' <summary>
    ''' Replaces each PixSize by PixSize block with the rounded-down average colour of its pixels,
    ''' read from the copy. Blocks at the right and bottom edges are clipped and averaged over the
    ''' pixels they actually contain. A size of 0 or less is treated as 3.
    ''' </summary>
    Private Sub Pixelize(ByVal PixSize As Integer, iDATA() As ColorARGB, bDATA() As ColorARGB)
        Dim nXo As Integer, i As Integer, r As Integer, x As Integer
        Dim Top As Integer, Left As Integer

        Dim j As Integer, Idx As Integer = 0

        ' A non-positive size would make the Mod below fail or never match, so it falls back to 3.
        If PixSize <= 0 Then
            PixSize = 3
        End If

        Dim RedSum As Integer = 0, GreenSum As Integer = 0, BlueSum As Integer = 0

         For i = 1 To m_Height
            j = 0
            Do While j < m_Width
                ' The average is computed only at the first column of each block and then reused
                ' for the rest of that block's columns in the same row.
                If j Mod PixSize = 0 Then
                    Left = (j \ PixSize) * PixSize
                    ' Top is the block's first row, 1-based: with PixSize 3, rows 1 to 3 give 1
                    ' and rows 4 to 6 give 4.
                    Top = ((i - 1) \ PixSize) * PixSize + 1
                    RedSum = 0
                    GreenSum = 0
                    BlueSum = 0
                    x = 0
                    ' r is a 0-based column and Idx a 1-based row; both are checked below so
                    ' clipped blocks read only inside the rectangle.
                    For r = Left To Left + PixSize - 1
                        For Idx = Top To Top + PixSize - 1
                            ' Example: width 7 and PixSize 3 give blocks at columns 0-2, 3-5 and a
                            ' one-column block at 6.
                            If r < m_Width AndAlso Idx <= m_Height Then
                                RedSum += bDATA((Idx - 1) * m_Width + r).Red
                                GreenSum += bDATA((Idx - 1) * m_Width + r).Green
                                BlueSum += bDATA((Idx - 1) * m_Width + r).Blue
                                x += 1
                            End If
                        Next Idx
                    Next r
                    If x > 0 Then
                        RedSum \= x
                        GreenSum \= x
                        BlueSum \= x
                    End If
                End If
                ' nXo walks the output in plain row order, one pixel per step.
                iDATA(nXo).Blue = CByte(BlueSum)
                iDATA(nXo).Green = CByte(GreenSum)
                iDATA(nXo).Red = CByte(RedSum)
                nXo += 1
                j += 1
            Loop
        Next i

    End Sub

    ''' <summary>
    ''' For each pixel at least two rows and columns from the border, and for each channel
    ''' separately, looks at the four 3 by 3 windows that share this pixel as a corner. It takes the
    ''' mean and total absolute deviation of each window and keeps the mean of the window with the
    ''' smallest deviation. Border pixels keep their original colour.
    ''' </summary>
    Private Sub Aqua(iDATA() As ColorARGB, bDATA() As ColorARGB)
        Dim j As Integer, i As Integer, nXo As Integer = 0, k As Integer
        Dim mDst(4) As Integer
        Dim s(4) As Integer, Mins As Integer, Ori As Integer

        ' Starting at 3 and ending two short of the size keeps every window, which reaches two
        ' rows and columns away, inside the rectangle.
        For j = 3 To m_Height - 2
            For i = 3 To m_Width - 2
                nXo = (j - 1) * m_Width + i - 1
                ' Window 1 sums the 3 by 3 block to the upper left, ending at the current pixel.
                s(1) = CInt(bDATA(nXo - 2 - 2 * m_Width).Red) + bDATA(nXo - 1 - 2 * m_Width).Red + bDATA(nXo - 2 * m_Width).Red + _
                       bDATA(nXo - 2 - m_Width).Red + bDATA(nXo - 1 - m_Width).Red + bDATA(nXo - m_Width).Red + _
                       bDATA(nXo - 2).Red + bDATA(nXo - 1).Red + bDATA(nXo).Red

                ' Window 2 is the block to the upper right, window 3 the lower left and window 4
                ' the lower right.
                s(2) = CInt(bDATA(nXo + 2 - m_Width * 2).Red) + bDATA(nXo + 1 - m_Width * 2).Red + bDATA(nXo - m_Width * 2).Red + _
                       bDATA(nXo + 2 - m_Width).Red + bDATA(nXo + 1 - m_Width).Red + bDATA(nXo - m_Width).Red + _
                       bDATA(nXo + 2).Red + bDATA(nXo + 1).Red + bDATA(nXo).Red

                s(3) = CInt(bDATA(nXo - 2 + m_Width * 2).Red) + bDATA(nXo - 1 + m_Width * 2).Red + bDATA(nXo + m_Width * 2).Red + _
                       bDATA(nXo - 2 + m_Width).Red + bDATA(nXo - 1 + m_Width).Red + bDATA(nXo + m_Width).Red + _
                       bDATA(nXo - 2).Red + bDATA(nXo - 1).Red + bDATA(nXo).Red

                s(4) = CInt(bDATA(nXo + 2 + m_Width * 2).Red) + bDATA(nXo + 1 + m_Width * 2).Red + bDATA(nXo + m_Width * 2).Red + _
                       bDATA(nXo + 2 + m_Width).Red + bDATA(nXo + 1 + m_Width).Red + bDATA(nXo + m_Width).Red + _
                       bDATA(nXo + 2).Red + bDATA(nXo + 1).Red + bDATA(nXo).Red

                ' Integer division gives each window's mean rounded down.
                s(1) \= 9
                s(2) \= 9
                s(3) \= 9
                s(4) \= 9

                ' Total absolute deviation of each window from its mean; a flatter window gives a
                ' smaller value.
                mDst(1) = Math.Abs(bDATA(nXo - 2 - 2 * m_Width).Red - s(1)) + Math.Abs(bDATA(nXo - 1 - 2 * m_Width).Red - s(1)) + Math.Abs(bDATA(nXo - 2 * m_Width).Red - s(1)) + _
                          Math.Abs(bDATA(nXo - 2 - m_Width).Red - s(1)) + Math.Abs(bDATA(nXo - 1 - m_Width).Red - s(1)) + Math.Abs(bDATA(nXo - m_Width).Red - s(1)) + _
                          Math.Abs(bDATA(nXo - 2).Red - s(1)) + Math.Abs(bDATA(nXo - 1).Red - s(1)) + Math.Abs(bDATA(nXo).Red - s(1))

                mDst(2) = Math.Abs(bDATA(nXo + 2 - m_Width * 2).Red - s(2)) + Math.Abs(bDATA(nXo + 1 - m_Width * 2).Red - s(2)) + Math.Abs(bDATA(nXo - m_Width * 2).Red - s(2)) + _
                          Math.Abs(bDATA(nXo + 2 - m_Width).Red - s(2)) + Math.Abs(bDATA(nXo + 1 - m_Width).Red - s(2)) + Math.Abs(bDATA(nXo - m_Width).Red - s(2)) + _
                          Math.Abs(bDATA(nXo + 2).Red - s(2)) + Math.Abs(bDATA(nXo + 1).Red - s(2)) + Math.Abs(bDATA(nXo).Red - s(2))

                mDst(3) = Math.Abs(bDATA(nXo - 2 + m_Width * 2).Red - s(3)) + Math.Abs(bDATA(nXo - 1 + m_Width * 2).Red - s(3)) + Math.Abs(bDATA(nXo + m_Width * 2).Red - s(3)) + _
                          Math.Abs(bDATA(nXo - 2 + m_Width).Red - s(3)) + Math.Abs(bDATA(nXo - 1 + m_Width).Red - s(3)) + Math.Abs(bDATA(nXo + m_Width).Red - s(3)) + _
                          Math.Abs(bDATA(nXo - 2).Red - s(3)) + Math.Abs(bDATA(nXo - 1).Red - s(3)) + Math.Abs(bDATA(nXo).Red - s(3))

                mDst(4) = Math.Abs(bDATA(nXo + 2 + m_Width * 2).Red - s(4)) + Math.Abs(bDATA(nXo + 1 + m_Width * 2).Red - s(4)) + Math.Abs(bDATA(nXo + m_Width * 2).Red - s(4)) + _
                          Math.Abs(bDATA(nXo + 2 + m_Width).Red - s(4)) + Math.Abs(bDATA(nXo + 1 + m_Width).Red - s(4)) + Math.Abs(bDATA(nXo + m_Width).Red - s(4)) + _
                          Math.Abs(bDATA(nXo + 2).Red - s(4)) + Math.Abs(bDATA(nXo + 1).Red - s(4)) + Math.Abs(bDATA(nXo).Red - s(4))

                ' The starting value is larger than the greatest possible deviation (9 * 255 =
                ' 2295), so a window is always chosen; with the strict < comparison, ties go to
                ' the lower-numbered window.
                Mins = 99999
                Ori = 0
                For k = 1 To 4
                    If mDst(k) < Mins Then
                        Mins = mDst(k)
                        Ori = k
                    End If
                Next k
                ' Red is written now, but the next channels still read only the copy, so the order
                ' of channels does not affect the result.
                iDATA(nXo).Red = s(Ori)

                ' The same selection repeated for blue, and then for green below.
                s(1) = CInt(bDATA(nXo - 2 - 2 * m_Width).Blue) + bDATA(nXo - 1 - 2 * m_Width).Blue + bDATA(nXo - 2 * m_Width).Blue + _
                       bDATA(nXo - 2 - m_Width).Blue + bDATA(nXo - 1 - m_Width).Blue + bDATA(nXo - m_Width).Blue + _
                       bDATA(nXo - 2).Blue + bDATA(nXo - 1).Blue + bDATA(nXo).Blue

                s(2) = CInt(bDATA(nXo + 2 - m_Width * 2).Blue) + bDATA(nXo + 1 - m_Width * 2).Blue + bDATA(nXo - m_Width * 2).Blue + _
                       bDATA(nXo + 2 - m_Width).Blue + bDATA(nXo + 1 - m_Width).Blue + bDATA(nXo - m_Width).Blue + _
                       bDATA(nXo + 2).Blue + bDATA(nXo + 1).Blue + bDATA(nXo).Blue

                s(3) = CInt(bDATA(nXo - 2 + m_Width * 2).Blue) + bDATA(nXo - 1 + m_Width * 2).Blue + bDATA(nXo + m_Width * 2).Blue + _
                       bDATA(nXo - 2 + m_Width).Blue + bDATA(nXo - 1 + m_Width).Blue + bDATA(nXo + m_Width).Blue + _
                       bDATA(nXo - 2).Blue + bDATA(nXo - 1).Blue + bDATA(nXo).Blue

                s(4) = CInt(bDATA(nXo + 2 + m_Width * 2).Blue) + bDATA(nXo + 1 + m_Width * 2).Blue + bDATA(nXo + m_Width * 2).Blue + _
                       bDATA(nXo + 2 + m_Width).Blue + bDATA(nXo + 1 + m_Width).Blue + bDATA(nXo + m_Width).Blue + _
                       bDATA(nXo + 2).Blue + bDATA(nXo + 1).Blue + bDATA(nXo).Blue

                s(1) \= 9
                s(2) \= 9
                s(3) \= 9
                s(4) \= 9

                mDst(1) = Math.Abs(bDATA(nXo - 2 - 2 * m_Width).Blue - s(1)) + Math.Abs(bDATA(nXo - 1 - 2 * m_Width).Blue - s(1)) + Math.Abs(bDATA(nXo - 2 * m_Width).Blue - s(1)) + _
                          Math.Abs(bDATA(nXo - 2 - m_Width).Blue - s(1)) + Math.Abs(bDATA(nXo - 1 - m_Width).Blue - s(1)) + Math.Abs(bDATA(nXo - m_Width).Blue - s(1)) + _
                          Math.Abs(bDATA(nXo - 2).Blue - s(1)) + Math.Abs(bDATA(nXo - 1).Blue - s(1)) + Math.Abs(bDATA(nXo).Blue - s(1))

                mDst(2) = Math.Abs(bDATA(nXo + 2 - m_Width * 2).Blue - s(2)) + Math.Abs(bDATA(nXo + 1 - m_Width * 2).Blue - s(2)) + Math.Abs(bDATA(nXo - m_Width * 2).Blue - s(2)) + _
                          Math.Abs(bDATA(nXo + 2 - m_Width).Blue - s(2)) + Math.Abs(bDATA(nXo + 1 - m_Width).Blue - s(2)) + Math.Abs(bDATA(nXo - m_Width).Blue - s(2)) + _
                          Math.Abs(bDATA(nXo + 2).Blue - s(2)) + Math.Abs(bDATA(nXo + 1).Blue - s(2)) + Math.Abs(bDATA(nXo).Blue - s(2))

                mDst(3) = Math.Abs(bDATA(nXo - 2 + m_Width * 2).Blue - s(3)) + Math.Abs(bDATA(nXo - 1 + m_Width * 2).Blue - s(3)) + Math.Abs(bDATA(nXo + m_Width * 2).Blue - s(3)) + _
                          Math.Abs(bDATA(nXo - 2 + m_Width).Blue - s(3)) + Math.Abs(bDATA(nXo - 1 + m_Width).Blue - s(3)) + Math.Abs(bDATA(nXo + m_Width).Blue - s(3)) + _
                          Math.Abs(bDATA(nXo - 2).Blue - s(3)) + Math.Abs(bDATA(nXo - 1).Blue - s(3)) + Math.Abs(bDATA(nXo).Blue - s(3))

                mDst(4) = Math.Abs(bDATA(nXo + 2 + m_Width * 2).Blue - s(4)) + Math.Abs(bDATA(nXo + 1 + m_Width * 2).Blue - s(4)) + Math.Abs(bDATA(nXo + m_Width * 2).Blue - s(4)) + _
                          Math.Abs(bDATA(nXo + 2 + m_Width).Blue - s(4)) + Math.Abs(bDATA(nXo + 1 + m_Width).Blue - s(4)) + Math.Abs(bDATA(nXo + m_Width).Blue - s(4)) + _
                          Math.Abs(bDATA(nXo + 2).Blue - s(4)) + Math.Abs(bDATA(nXo + 1).Blue - s(4)) + Math.Abs(bDATA(nXo).Blue - s(4))

                Mins = 99999
                Ori = 0
                For k = 1 To 4
                    If mDst(k) < Mins Then
                        Mins = mDst(k)
                        Ori = k
                    End If
                Next k
                iDATA(nXo).Blue = s(Ori)

                ' Green pass, identical in form to the red and blue passes above.
                s(1) = CInt(bDATA(nXo - 2 - 2 * m_Width).Green) + bDATA(nXo - 1 - 2 * m_Width).Green + bDATA(nXo - 2 * m_Width).Green + _
                       bDATA(nXo - 2 - m_Width).Green + bDATA(nXo - 1 - m_Width).Green + bDATA(nXo - m_Width).Green + _
                       bDATA(nXo - 2).Green + bDATA(nXo - 1).Green + bDATA(nXo).Green

                s(2) = CInt(bDATA(nXo + 2 - m_Width * 2).Green) + bDATA(nXo + 1 - m_Width * 2).Green + bDATA(nXo - m_Width * 2).Green + _
                       bDATA(nXo + 2 - m_Width).Green + bDATA(nXo + 1 - m_Width).Green + bDATA(nXo - m_Width).Green + _
                       bDATA(nXo + 2).Green + bDATA(nXo + 1).Green + bDATA(nXo).Green

                s(3) = CInt(bDATA(nXo - 2 + m_Width * 2).Green) + bDATA(nXo - 1 + m_Width * 2).Green + bDATA(nXo + m_Width * 2).Green + _
                       bDATA(nXo - 2 + m_Width).Green + bDATA(nXo - 1 + m_Width).Green + bDATA(nXo + m_Width).Green + _
                       bDATA(nXo - 2).Green + bDATA(nXo - 1).Green + bDATA(nXo).Green

                s(4) = CInt(bDATA(nXo + 2 + m_Width * 2).Green) + bDATA(nXo + 1 + m_Width * 2).Green + bDATA(nXo + m_Width * 2).Green + _
                       bDATA(nXo + 2 + m_Width).Green + bDATA(nXo + 1 + m_Width).Green + bDATA(nXo + m_Width).Green + _
                       bDATA(nXo + 2).Green + bDATA(nXo + 1).Green + bDATA(nXo).Green

                s(1) \= 9
                s(2) \= 9
                s(3) \= 9
                s(4) \= 9

                mDst(1) = Math.Abs(bDATA(nXo - 2 - 2 * m_Width).Green - s(1)) + Math.Abs(bDATA(nXo - 1 - 2 * m_Width).Green - s(1)) + Math.Abs(bDATA(nXo - 2 * m_Width).Green - s(1)) + _
                          Math.Abs(bDATA(nXo - 2 - m_Width).Green - s(1)) + Math.Abs(bDATA(nXo - 1 - m_Width).Green - s(1)) + Math.Abs(bDATA(nXo - m_Width).Green - s(1)) + _
                          Math.Abs(bDATA(nXo - 2).Green - s(1)) + Math.Abs(bDATA(nXo - 1).Green - s(1)) + Math.Abs(bDATA(nXo).Green - s(1))

                mDst(2) = Math.Abs(bDATA(nXo + 2 - m_Width * 2).Green - s(2)) + Math.Abs(bDATA(nXo + 1 - m_Width * 2).Green - s(2)) + Math.Abs(bDATA(nXo - m_Width * 2).Green - s(2)) + _
                          Math.Abs(bDATA(nXo + 2 - m_Width).Green - s(2)) + Math.Abs(bDATA(nXo + 1 - m_Width).Green - s(2)) + Math.Abs(bDATA(nXo - m_Width).Green - s(2)) + _
                          Math.Abs(bDATA(nXo + 2).Green - s(2)) + Math.Abs(bDATA(nXo + 1).Green - s(2)) + Math.Abs(bDATA(nXo).Green - s(2))

                mDst(3) = Math.Abs(bDATA(nXo - 2 + m_Width * 2).Green - s(3)) + Math.Abs(bDATA(nXo - 1 + m_Width * 2).Green - s(3)) + Math.Abs(bDATA(nXo + m_Width * 2).Green - s(3)) + _
                          Math.Abs(bDATA(nXo - 2 + m_Width).Green - s(3)) + Math.Abs(bDATA(nXo - 1 + m_Width).Green - s(3)) + Math.Abs(bDATA(nXo + m_Width).Green - s(3)) + _
                          Math.Abs(bDATA(nXo - 2).Green - s(3)) + Math.Abs(bDATA(nXo - 1).Green - s(3)) + Math.Abs(bDATA(nXo).Green - s(3))

                mDst(4) = Math.Abs(bDATA(nXo + 2 + m_Width * 2).Green - s(4)) + Math.Abs(bDATA(nXo + 1 + m_Width * 2).Green - s(4)) + Math.Abs(bDATA(nXo + m_Width * 2).Green - s(4)) + _
                          Math.Abs(bDATA(nXo + 2 + m_Width).Green - s(4)) + Math.Abs(bDATA(nXo + 1 + m_Width).Green - s(4)) + Math.Abs(bDATA(nXo + m_Width).Green - s(4)) + _
                          Math.Abs(bDATA(nXo + 2).Green - s(4)) + Math.Abs(bDATA(nXo + 1).Green - s(4)) + Math.Abs(bDATA(nXo).Green - s(4))

                Mins = 99999
                Ori = 0
                For k = 1 To 4
                    If mDst(k) < Mins Then
                        Mins = mDst(k)
                        Ori = k
                    End If
                Next k
                iDATA(nXo).Green = s(Ori)
            Next i
        Next j

    End Sub

    ''' <summary>
    ''' Moves each column up or down by a sine-shaped number of rows: m_WidthWave sets how far and
    ''' m_HeightWave how quickly the offset changes from column to column. Both are raised to at
    ''' least 1. Moved pixels that would leave the rectangle are dropped, and output pixels nothing
    ''' lands on keep their original colour.
    ''' </summary>
    Private Sub hwaves(ByVal m_WidthWave As Double, ByVal m_HeightWave As Double, iDATA() As ColorARGB, bDATA() As ColorARGB)
        Dim nIdx As Integer = 0

        ' A floor of 1 also keeps the divisor in the sine argument away from zero.
        If m_WidthWave < 1 Then m_WidthWave = 1
        If m_HeightWave < 1 Then m_HeightWave = 1
        Dim nStep As Integer, O As Integer
        Dim nx As Integer = 0
        For j As Integer = 0 To m_Width - 1
            nx += 1
            ' Example: m_WidthWave = 10 and m_HeightWave = 20 give column 30 (nx = 31) a shift of
            ' sin(1.55) * 10, stored as 10 rows.
            nStep = Math.Sin(nx / m_HeightWave) * m_WidthWave
            For i As Integer = 1 To m_Height
                nIdx = (i - 1) * m_Width + j
                ' Subtracting whole rows keeps the pixel in its own column; a positive shift moves
                ' it up.
                O = ((i - 1) * m_Width + j) - (nStep * m_Width)
                ' Only destinations inside the array are written, so pixels moved past the top or
                ' bottom are lost.
                If O >= 0 AndAlso O < m_Width * m_Height Then
                    iDATA(O).Red = bDATA(nIdx).Red
                    iDATA(O).Green = bDATA(nIdx).Green
                    iDATA(O).Blue = bDATA(nIdx).Blue
                End If
            Next i
        Next j

    End Sub

    ''' <summary>
    ''' Row-wise counterpart of hwaves: each row is moved sideways by a sine of its row number, with
    ''' the same parameters and floors.
    ''' </summary>
    Private Sub vWaves(ByVal m_WidthWave As Double, ByVal m_HeightWave As Double, iDATA() As ColorARGB, bDATA() As ColorARGB)
        Dim nIdx As Integer = 0

        If m_WidthWave < 1 Then m_WidthWave = 1
        If m_HeightWave < 1 Then m_HeightWave = 1

        Dim nStep As Integer, O As Integer
        Dim nx As Integer = 0
        For j As Integer = 1 To m_Height
            nx += 1
            nStep = Math.Sin(nx / m_HeightWave) * m_WidthWave
            For i As Integer = 0 To m_Width - 1
                nIdx = (j - 1) * m_Width + i
                ' The shift is applied to the linear index, so a pixel moved past the start of its
                ' row lands at the end of the previous row.
                O = ((j - 1) * m_Width + i) - nStep
                If O >= 0 AndAlso O < m_Width * m_Height Then
                    iDATA(O).Red = bDATA(nIdx).Red
                    iDATA(O).Green = bDATA(nIdx).Green
                    iDATA(O).Blue = bDATA(nIdx).Blue
                End If
            Next i
        Next j

    End Sub

    ''' <summary>
    ''' Finds every inner pixel whose 3 by 3 neighbourhood in the copy matches Matrix3x3xIN exactly
    ''' on red, green and blue, and writes Matrix3x3xOUT over that neighbourhood in the output.
    ''' Entries 0 to 8 run row by row from the top-left, with 4 as the centre. Alpha is neither
    ''' compared nor written.
    ''' </summary>
    Private Sub MatrixFilter(ByRef oMatrix3x3xFilter As Matrix3x3xFilter, iDATA() As ColorARGB, bDATA() As ColorARGB)
        Dim bModifyColor As Boolean
        Dim nXo As Integer = 0
        Dim i As Integer, j As Integer

        ' Inner rows and columns only, so each of the nine neighbours exists.
        For j = 2 To m_Height - 1
            For i = 2 To m_Width - 1
                bModifyColor = False
                nXo = (j - 1) * m_Width + i - 1
                ' Matches are tested against the copy, so overlapping matches are all found; where
                ' their outputs overlap, the one further right or down is written last.
                If bDATA(nXo - 1 - m_Width).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(0).Red AndAlso _
                    bDATA(nXo - 1 - m_Width).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(0).Green AndAlso _
                     bDATA(nXo - 1 - m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(0).Blue AndAlso _
                   bDATA(nXo - m_Width).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(1).Red AndAlso _
                    bDATA(nXo - m_Width).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(1).Green AndAlso _
                     bDATA(nXo - m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(1).Blue AndAlso _
                    bDATA(nXo + 1 - m_Width).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(2).Red AndAlso _
                     bDATA(nXo + 1 - m_Width).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(2).Green AndAlso _
                      bDATA(nXo + 1 - m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(2).Blue AndAlso _
                     bDATA(nXo - 1).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(3).Red AndAlso _
                      bDATA(nXo - 1).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(3).Green AndAlso _
                       bDATA(nXo - 1).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(3).Blue AndAlso _
                      bDATA(nXo).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(4).Red AndAlso _
                       bDATA(nXo).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(4).Green AndAlso _
                        bDATA(nXo).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(4).Blue AndAlso _
                      bDATA(nXo + 1).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(5).Red AndAlso _
                       bDATA(nXo + 1).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(5).Green AndAlso _
                        bDATA(nXo + 1).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(5).Blue AndAlso _
                    bDATA(nXo - 1 + m_Width).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(6).Red AndAlso _
                     bDATA(nXo - 1 + m_Width).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(6).Green AndAlso _
                      bDATA(nXo - 1 + m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(6).Blue AndAlso _
                     bDATA(nXo + m_Width).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(7).Red AndAlso _
                      bDATA(nXo + m_Width).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(7).Green AndAlso _
                       bDATA(nXo + m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(7).Blue AndAlso _
                    bDATA(nXo + 1 + m_Width).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(8).Red AndAlso _
                     bDATA(nXo + 1 + m_Width).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(8).Green AndAlso _
                      bDATA(nXo + 1 + m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(8).Blue Then

                    bModifyColor = True

                End If
                ' On a match, all nine output pixels are replaced, not just the centre.
                If bModifyColor Then
                    iDATA(nXo - 1 - m_Width).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(0).Red
                    iDATA(nXo - 1 - m_Width).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(0).Green
                    iDATA(nXo - 1 - m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(0).Blue

                    iDATA(nXo - m_Width).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(1).Red
                    iDATA(nXo - m_Width).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(1).Green
                    iDATA(nXo - m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(1).Blue

                    iDATA(nXo + 1 - m_Width).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(2).Red
                    iDATA(nXo + 1 - m_Width).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(2).Green
                    iDATA(nXo + 1 - m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(2).Blue

                    iDATA(nXo - 1).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(3).Red
                    iDATA(nXo - 1).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(3).Green
                    iDATA(nXo - 1).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(3).Blue

                    iDATA(nXo).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(4).Red
                    iDATA(nXo).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(4).Green
                    iDATA(nXo).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(4).Blue

                    iDATA(nXo + 1).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(5).Red
                    iDATA(nXo + 1).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(5).Green
                    iDATA(nXo + 1).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(5).Blue

                    iDATA(nXo - 1 + m_Width).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(6).Red
                    iDATA(nXo - 1 + m_Width).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(6).Green
                    iDATA(nXo - 1 + m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(6).Blue

                    iDATA(nXo + m_Width).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(7).Red
                    iDATA(nXo + m_Width).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(7).Green
                    iDATA(nXo + m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(7).Blue

                    iDATA(nXo + 1 + m_Width).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(8).Red
                    iDATA(nXo + 1 + m_Width).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(8).Green
                    iDATA(nXo + 1 + m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(8).Blue
                End If
            Next i
        Next j

    End Sub

    ''' <summary>
    ''' Rotates pixels within rMax of the rectangle's centre by an angle that grows with their
    ''' distance from it, sampling the copy at the rotated point. Pixels outside that radius keep
    ''' their original colour. Alpha is copied along with the colour, and the source point is
    ''' clamped to the rectangle's edges.
    ''' </summary>
    Private Sub Swirl(ByVal Koeff As Double, ByVal rMax As Double, ByVal TranspColor As Integer, iDATA() As ColorARGB, bDATA() As ColorARGB)
        Dim Alpha As Double, Beta As Double
        Dim Xs As Integer, Ys As Integer, Xd As Integer, Yd As Integer
        Dim nXo As Integer = 0, rAbs As Double
        Dim Lx As Integer = m_Width, Ly As Integer = m_Height

        ' A radius of 0 means half the diagonal: 100 by 100 gives about 70.7.
        If rMax = 0 Then
            rMax = Math.Sqrt(Lx * Lx + Ly * Ly) / 2
        End If

        If Koeff < 1 Then Koeff = 1
        If Koeff > 100 Then Koeff = 100

        ' After clamping to 1..100, Koeff becomes the distance over which the turn grows by one
        ' radian. In the 100 by 100 example, Koeff 10 gives 7.07, so a pixel 35.35 from the centre
        ' turns by 5 radians.
        Koeff = rMax / Koeff

        ' Columns form the outer loop, but nXo is computed afresh from Xd and Yd, so the visiting
        ' order does not affect the result.
        For Xd = 1 To Lx
            For Yd = 1 To Ly
                Xs = Lx / 2 - Xd
                Ys = Ly / 2 - Yd
                rAbs = Math.Sqrt(Xs * Xs + Ys * Ys)
                nXo = Xd + (Yd - 1) * m_Width - 1
                ' Pixels at or beyond rMax are skipped, so output and copy agree there.
                If rAbs < rMax Then
                    Alpha = Math.Atan2(Ys, Xs)
                    Beta = Alpha + rAbs / Koeff
                    Xs = Lx / 2 - rAbs * Math.Cos(Beta)
                    Ys = Ly / 2 - rAbs * Math.Sin(Beta)
                    ' Clamping maps rotated points that fall outside the rectangle onto its
                    ' nearest edge instead of skipping them.
                    If Xs < 1 Then Xs = 1
                    If Ys < 1 Then Ys = 1
                    If Xs > Lx Then Xs = Lx
                    If Ys > Ly Then Ys = Ly
                    ' Converts the clamped 1-based source point to an index into the copy.
                    Dim RefnXo As Integer = Xs - 1 + (Ys - 1) * m_Width
                    With iDATA(nXo)
                        .Blue = bDATA(RefnXo).Blue
                        .Green = bDATA(RefnXo).Green
                        .Red = bDATA(RefnXo).Red
                        .Alpha = bDATA(RefnXo).Alpha
                    End With
                End If
            Next Yd
        Next Xd

    End Sub

    ''' <summary>
    ''' Brightens a disc of radius Ray around (X, Y) by adding the same amount to red, green and
    ''' blue. The amount falls in a straight line from 255 at the centre to 0 at distance Ray, and
    ''' each channel is capped at 255. It works in place on the image array, without a copy.
    ''' </summary>
    Private Sub HALO(iDATA() As ColorARGB, X As Integer, Y As Integer, Ray As Integer)
        Dim D, nX As Integer, nXo As Integer = 0

        nX = m_Width * m_Height - 1
        ' Loop bounds are clipped to the rectangle so only rows and columns within Ray of the
        ' centre are visited.
        For i As Integer = Math.Max(0, Y - Ray) To Math.Min(Y + Ray, m_Height - 1)
            For j As Integer = Math.Max(0, X - Ray) To Math.Min(X + Ray, m_Width - 1)
                ' The coordinates are turned into an index with (i - 1) * m_Width + j - 1; the
                ' check below skips indices that fall outside the array.
                nXo = (i - 1) * m_Width + j - 1
                If nXo >= 0 AndAlso nXo <= nX Then
                    ' Example: at the centre D = 255, at half the radius D = 255 - 127 = 128, and
                    ' at the edge D = 0.
                    D = 255 - Math.Min(Math.Truncate(255 * (Math.Sqrt((j - X) ^ 2 + (i - Y) ^ 2) / Ray)), 255)
                    ' The sum can pass 255, so it is capped before being stored back into the
                    ' channel.
                    iDATA(nXo).Red = Math.Min(255, iDATA(nXo).Red + D)
                    iDATA(nXo).Green = Math.Min(255, iDATA(nXo).Green + D)
                    iDATA(nXo).Blue = Math.Min(255, iDATA(nXo).Blue + D)
                End If
            Next j
        Next i

    End Sub
#End Region

#Region "New & Dispose"
    ''' <summary>
    ''' License checking is on by default and can be turned off through CheckLicense.
    ''' </summary>
    Friend Sub New()

        m_CheckLicense = True

    End Sub

#End Region

End Class
