' Wraps GDI+ flat-API calls so the rest of the program gets a GdPictureStatus back instead of a
' raw native status, and turns ImageID integers into native image handles through oImgManager. The
' higher-level drawing helpers follow one pattern: create a temporary Graphics from a device
' context, a window handle or another managed image, apply rendering settings, draw, then delete
' that Graphics. When a draw fails, they retry with other quality settings and, as a last resort,
' draw the image in three horizontal bands. GetImageDC and ReleaseImageDC share the DC and
' Graphics handles stored on the image descriptor, so they must be called in pairs. The bit-depth
' helpers map pixel formats to bits per pixel.
Imports System.Runtime.InteropServices
Imports TorsaLio.Gdiplus

Namespace Globals
Partial Module GdPictureBitmapManager

	''' <summary>
	''' Both colors go to GDI+ as packed ARGB integers from ToArgb; the new brush handle is written
	''' back through lineGradient, and the caller owns it.
	''' </summary>
	Friend Function CreateLineBrushFromRect(ByRef RECT As modTypes.RECTF, color1 As System.Drawing.Color, color2 As System.Drawing.Color, Mode As Integer, WrapMd As Integer, ByRef lineGradient As IntPtr) As GdPictureStatus
		Return CType(GdiPlusImports.GdipCreateLineBrushFromRect(RECT, color1.ToArgb, color2.ToArgb, Mode, WrapMd, lineGradient), GdPictureStatus)
	End Function

	Friend Function DeleteStringFormat(ByVal nStringFormat As IntPtr) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDeleteStringFormat(nStringFormat), GdPictureStatus)
    End Function

    ''' <summary>
    ''' The flags value is passed through unchanged, so callers combine the individual flag bits
    ''' before calling.
    ''' </summary>
    Friend Function SetStringFormatFlags(ByVal StringFormat As IntPtr, ByVal flags As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipSetStringFormatFlags(StringFormat, flags), GdPictureStatus)
    End Function

    ''' <summary>
    ''' GDI+ reads Count consecutive points starting at the referenced one and writes the
    ''' transformed coordinates back into the same memory, so the caller's points change in place.
    ''' </summary>
    Friend Function TransformPoints(ByVal graphics As IntPtr, ByVal destSpace As Integer, ByVal srcSpace As Integer, ByRef Points As System.Drawing.PointF, ByVal Count As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipTransformPoints(graphics, destSpace, srcSpace, Points, Count), GdPictureStatus)
    End Function

    Friend Function DrawRectangleI(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDrawRectangleI(graphics, pen, X, y, Width, Height), GdPictureStatus)
    End Function

    ''' <summary>
    ''' As with the other ByRef point and rectangle wrappers below, native code reads Count
    ''' consecutive structures starting at the referenced one, so Count must not exceed the elements
    ''' available from that position.
    ''' </summary>
    Friend Function DrawRectangles(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByRef rects As modTypes.RECTF, ByVal Count As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDrawRectangles(graphics, pen, rects, Count), GdPictureStatus)
	End Function

    Friend Function DrawClosedCurveI(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByRef Points As System.Drawing.Point, ByVal Count As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDrawClosedCurveI(graphics, pen, Points, Count), GdPictureStatus)
    End Function

    Friend Function DrawCurveI(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByRef Points As System.Drawing.Point, ByVal Count As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDrawCurveI(graphics, pen, Points, Count), GdPictureStatus)
    End Function

    Friend Function DrawPolygonI(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByRef Points As System.Drawing.Point, ByVal Count As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDrawPolygonI(graphics, pen, Points, Count), GdPictureStatus)
    End Function

    ''' <summary>
    ''' fillmd is passed straight through as the GDI+ fill mode, which decides how overlapping parts
    ''' of the polygon are filled.
    ''' </summary>
    Friend Function FillPolygonI(ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByRef Points As System.Drawing.Point, ByVal Count As Integer, ByVal fillmd As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipFillPolygonI(graphics, Brush, Points, Count, fillmd), GdPictureStatus)
    End Function

    ''' <summary>
    ''' tension controls how tightly the closed cardinal spline follows the points; fillMD is the
    ''' same fill-mode value that FillPolygonI takes.
    ''' </summary>
    Friend Function FillClosedCurve2I(ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByRef Points As System.Drawing.Point, ByVal Count As Integer, ByVal tension As Single, ByVal fillMD As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipFillClosedCurve2I(graphics, Brush, Points, Count, tension, fillMD), GdPictureStatus)
    End Function

    Friend Function DrawEllipseI(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDrawEllipseI(graphics, pen, X, y, Width, Height), GdPictureStatus)
    End Function

    Friend Function FillEllipseI(ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipFillEllipseI(graphics, Brush, X, y, Width, Height), GdPictureStatus)
    End Function

    Friend Function DrawPie(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single, ByVal StartAngle As Single, ByVal sweepAngle As Single) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDrawPie(graphics, pen, X, y, Width, Height, StartAngle, sweepAngle), GdPictureStatus)
    End Function

    Friend Function DrawArcI(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal StartAngle As Single, ByVal sweepAngle As Single) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDrawArcI(graphics, pen, X, y, Width, Height, StartAngle, sweepAngle), GdPictureStatus)
    End Function

    Friend Function DrawBezierI(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X1 As Integer, ByVal y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal X3 As Integer, ByVal Y3 As Integer, ByVal x4 As Integer, ByVal y4 As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDrawBezierI(graphics, pen, X1, y1, X2, Y2, X3, Y3, x4, y4), GdPictureStatus)
    End Function

    Friend Function DrawFillPie(ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByVal X As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single, ByVal StartAngle As Single, ByVal sweepAngle As Single) As GdPictureStatus
        Return CType(GdiPlusImports.GdipFillPie(graphics, Brush, X, y, Width, Height, StartAngle, sweepAngle), GdPictureStatus)
    End Function

    ''' <summary>
    ''' The new path handle comes back through nPath and must later be freed with DeletePath;
    ''' brushmode becomes the path's fill mode.
    ''' </summary>
    Friend Function CreatePath(ByVal brushmode As Integer, ByRef nPath As IntPtr) As GdPictureStatus
        Return CType(GdiPlusImports.GdipCreatePath(brushmode, nPath), GdPictureStatus)
    End Function

    ''' <summary>
    ''' The gradient brush takes its shape from the existing path, so the path should already
    ''' contain figures, for example ones added by AddPathEllipseI or AddPathPolygonI.
    ''' </summary>
    Friend Function CreatePathGradientFromPath(ByVal Path As IntPtr, ByRef polyGradient As IntPtr) As GdPictureStatus
        Return CType(GdiPlusImports.GdipCreatePathGradientFromPath(Path, polyGradient), GdPictureStatus)
    End Function

    Friend Function SetPathGradientCenterColor(ByVal Brush As IntPtr, ByVal lColors As System.Drawing.Color) As GdPictureStatus
        Return CType(GdiPlusImports.GdipSetPathGradientCenterColor(Brush, lColors.ToArgb), GdPictureStatus)
    End Function

    ''' <summary>
    ''' The region is built from the path's current figures; figures added to the path afterwards
    ''' are not in the region.
    ''' </summary>
    Friend Function CreateRegionPath(ByVal nPath As IntPtr, ByRef nRegion As IntPtr) As GdPictureStatus
        Return CType(GdiPlusImports.GdipCreateRegionPath(nPath, nRegion), GdPictureStatus)
    End Function

    Friend Function AddPathEllipseI(ByVal Path As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipAddPathEllipseI(Path, X, y, Width, Height), GdPictureStatus)
    End Function

    Friend Function SetPathGradientCenterPointI(ByVal Brush As IntPtr, ByRef Points As System.Drawing.Point) As GdPictureStatus
        Return CType(GdiPlusImports.GdipSetPathGradientCenterPointI(Brush, Points), GdPictureStatus)
    End Function

    ''' <summary>
    ''' Count is ByRef because GDI+ writes back how many surround colors it actually applied.
    ''' </summary>
    Friend Function SetPathGradientSurroundColorsWithCount(ByVal Brush As IntPtr, ByVal ARGB() As System.Drawing.Color, ByRef Count As Integer) As GdPictureStatus
        ' Each Color becomes a packed ARGB integer, which is the form the native call takes; an
        ' empty ARGB array makes colors(0) throw before any native call happens.
        Dim colors() As Integer = Array.ConvertAll(ARGB, Function(c As System.Drawing.Color) c.ToArgb)
        Return CType(GdiPlusImports.GdipSetPathGradientSurroundColorsWithCount(Brush, colors(0), Count), GdPictureStatus)
    End Function

    Friend Function SetPathGradientFocusScales(ByVal Brush As IntPtr, ByVal xScale As Single, ByVal yScale As Single) As GdPictureStatus
        Return CType(GdiPlusImports.GdipSetPathGradientFocusScales(Brush, xScale, yScale), GdPictureStatus)
    End Function

    Friend Function AddPathPolygonI(ByVal nPath As IntPtr, ByRef Points As System.Drawing.Point, ByVal nPoints As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipAddPathPolygonI(nPath, Points, nPoints), GdPictureStatus)
    End Function

    Friend Function fillPath(ByVal graphics As IntPtr, ByVal nBrushBG As IntPtr, ByVal nPath As IntPtr) As GdPictureStatus
        Return CType(GdiPlusImports.GdipFillPath(graphics, nBrushBG, nPath), GdPictureStatus)
    End Function

    Friend Function AddPathLine(ByVal nPath As IntPtr, ByVal X1 As Single, ByVal y1 As Single, ByVal X2 As Single, ByVal Y2 As Single) As GdPictureStatus
        Return CType(GdiPlusImports.GdipAddPathLine(nPath, X1, y1, X2, Y2), GdPictureStatus)
    End Function

    Friend Function AddPathArc(ByVal nPath As IntPtr, ByVal X As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single, ByVal StartAngle As Single, ByVal sweepAngle As Single) As GdPictureStatus
        Return CType(GdiPlusImports.GdipAddPathArc(nPath, X, y, Width, Height, StartAngle, sweepAngle), GdPictureStatus)
    End Function

    ''' <summary>
    ''' Frees a handle from CreatePath; using nPath again after this call is invalid.
    ''' </summary>
    Friend Function DeletePath(ByVal nPath As IntPtr) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDeletePath(nPath), GdPictureStatus)
    End Function

	Friend Function DrawPath(ByVal graphics As IntPtr, ByVal npen As IntPtr, ByVal nPath As IntPtr) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDrawPath(graphics, npen, nPath), GdPictureStatus)
    End Function

	''' <summary>
	''' On success, graphics receives a new native Graphics bound to hdc, which the caller must
	''' release with DeleteGraphics, as the drawing helpers below do.
	''' </summary>
	Friend Function CreateFromHDC(ByVal hdc As IntPtr, ByRef graphics As IntPtr) As GdPictureStatus
        Return CType(GdiPlusImports.GdipCreateFromHDC(hdc, graphics), GdPictureStatus)
    End Function

    ''' <summary>
    ''' Draws a managed image scaled into a destination rectangle on a device context, using a
    ''' Graphics that exists only for this call. If the Graphics cannot be created, its status is
    ''' returned and nothing is drawn.
    ''' </summary>
    Friend Function DrawGdPictureImageOnHDC(ByVal ImageID As Integer, ByVal nHDC As IntPtr, ByVal nXDst As Single, ByVal nYDst As Single, ByVal nWidth As Single, ByVal nHeight As Single, Optional ByVal nSmoothingMode As Integer = 3, Optional ByVal nInterpolationMode As Integer = 0, Optional ByVal nUnitMode As Integer = 2) As GdPictureStatus
        Dim Graph As IntPtr
        Dim retourcode As GdPictureStatus = CreateFromHDC(nHDC, Graph)
        If retourcode = GdPictureStatus.OK Then
            ' Out-of-range modes are replaced instead of rejected; for example, nSmoothingMode = 9
            ' becomes 3 and nInterpolationMode = -1 becomes 5, while the default interpolation
            ' value 0 is kept because it lies inside 0..7.
            If (nSmoothingMode < 0) Or (nSmoothingMode > 4) Then
                nSmoothingMode = 3
            End If
            If (nInterpolationMode < 0) Or (nInterpolationMode > 7) Then
                nInterpolationMode = 5
            End If
            ' The status values of these setter calls are ignored; only the draw status reaches
            ' the caller.
            SetPageUnit(Graph, nUnitMode)
            SetSmoothingMode(Graph, nSmoothingMode)
            SetInterpolationMode(Graph, nInterpolationMode)
            ' This resolves to the Single overload of DrawImageRect, which falls back to banded
            ' drawing if the plain draw fails.
            retourcode = DrawImageRect(Graph, ImageID, nXDst, nYDst, nWidth, nHeight)
            ' The temporary Graphics is deleted whether the draw succeeded or not, so it never
            ' outlives this call.
            DeleteGraphics(Graph)
        End If
        Return retourcode
    End Function
    ''' <summary>
    ''' Copies a source rectangle of a managed image into a destination rectangle on a device
    ''' context, clamping smoothing and interpolation the same way as DrawGdPictureImageOnHDC. The
    ''' page unit is not set here.
    ''' </summary>
    Friend Function DrawGdPictureImageRectOnHDC(ByVal ImageID As Integer, ByVal nHDC As IntPtr, ByVal nDstX As Integer, ByVal nDstY As Integer, ByVal nDstWidth As Integer, ByVal nDstHeight As Integer, ByVal nSrcX As Integer, ByVal nSrcY As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, Optional ByVal nSmoothingMode As Integer = 3, Optional ByVal nInterpolationMode As Integer = 0, Optional ByVal nUnitMode As Integer = 2) As GdPictureStatus
        Dim Graph As IntPtr
        Dim retourcode As GdPictureStatus = CType(GdiPlusImports.GdipCreateFromHDC(nHDC, Graph), GdPictureStatus)
        ' nImageAttr is never assigned, so a zero handle is passed, which means no image
        ' attributes are applied.
        Dim nImageAttr As IntPtr
        If retourcode = GdPictureStatus.OK Then
            If (nSmoothingMode < 0) Or (nSmoothingMode > 4) Then
                nSmoothingMode = 3
            End If
            If (nInterpolationMode < 0) Or (nInterpolationMode > 7) Then
                nInterpolationMode = 5
            End If
            SetSmoothingMode(Graph, nSmoothingMode)
            SetInterpolationMode(Graph, nInterpolationMode)
            ' Compositing quality and pixel offset are fixed here and are not taken from
            ' parameters.
            SetCompositingQuality(Graph, 3)
            SetPixelOffsetMode(Graph, 4)
            retourcode = DrawImageRectRectI(Graph, ImageID, nDstX, nDstY, nDstWidth, nDstHeight, nSrcX, nSrcY, nSrcWidth, nSrcHeight, 2, nImageAttr)
            DeleteGraphics(Graph)
        End If
        Return retourcode
    End Function
    ''' <summary>
    ''' Same as DrawGdPictureImageRectOnHDC, except that the temporary Graphics comes from a window
    ''' handle through GdipCreateFromHWND instead of from a device context.
    ''' </summary>
    Friend Function DrawGdPictureImageRectOnHwnd(ByVal ImageID As Integer, ByVal HANDLE As IntPtr, ByVal nDstX As Integer, ByVal nDstY As Integer, ByVal nDstWidth As Integer, ByVal nDstHeight As Integer, ByVal nSrcX As Integer, ByVal nSrcY As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, Optional ByVal nSmoothingMode As Integer = 3, Optional ByVal nInterpolationMode As Integer = 0, Optional ByVal nUnitMode As Integer = 2) As GdPictureStatus
        Dim Graph As IntPtr
        Dim retourcode As GdPictureStatus = CType(GdiPlusImports.GdipCreateFromHWND(HANDLE, Graph), GdPictureStatus)
        Dim nImageAttr As IntPtr
        If retourcode = GdPictureStatus.OK Then
            If (nSmoothingMode < 0) Or (nSmoothingMode > 4) Then
                nSmoothingMode = 3
            End If
            If (nInterpolationMode < 0) Or (nInterpolationMode > 7) Then
                nInterpolationMode = 5
            End If
            SetSmoothingMode(Graph, nSmoothingMode)
            SetInterpolationMode(Graph, nInterpolationMode)
            SetCompositingQuality(Graph, 3)
            SetPixelOffsetMode(Graph, 4)
            retourcode = DrawImageRectRectI(Graph, ImageID, nDstX, nDstY, nDstWidth, nDstHeight, nSrcX, nSrcY, nSrcWidth, nSrcHeight, 2, nImageAttr)
            DeleteGraphics(Graph)
        End If
        Return retourcode
    End Function

    ''' <summary>
    ''' nXsrc and nYsrc are used as the destination position of the scaled image on the window;
    ''' unlike the HDC variant, this one also fixes compositing quality and pixel offset mode.
    ''' </summary>
    Friend Function DrawGdPictureImageOnHwnd(ByVal ImageID As Integer, ByVal HANDLE As IntPtr, ByVal nXsrc As Integer, ByVal nYsrc As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, Optional ByVal nSmoothingMode As Integer = 3, Optional ByVal nInterpolationMode As Integer = 0, Optional ByVal nUnitMode As Integer = 2) As GdPictureStatus
        Dim Graph As IntPtr
        Dim retourcode As GdPictureStatus = CType(GdiPlusImports.GdipCreateFromHWND(HANDLE, Graph), GdPictureStatus)
        If retourcode = GdPictureStatus.OK Then
            If (nSmoothingMode < 0) Or (nSmoothingMode > 4) Then
                nSmoothingMode = 3
            End If
            If (nInterpolationMode < 0) Or (nInterpolationMode > 7) Then
                nInterpolationMode = 5
            End If
            SetPageUnit(Graph, nUnitMode)
            SetSmoothingMode(Graph, nSmoothingMode)
            SetInterpolationMode(Graph, nInterpolationMode)
            SetCompositingQuality(Graph, 3)
            SetPixelOffsetMode(Graph, 4)
            ' This goes through the Single overload of DrawImageRect, so the integer coordinates
            ' are widened and the banded fallback can still apply.
            retourcode = DrawImageRect(Graph, ImageID, nXsrc, nYsrc, nWidth, nHeight)
            DeleteGraphics(Graph)
        End If
        Return retourcode
    End Function

    ''' <summary>
    ''' Validity is decided entirely by oImgManager; the False argument is passed through unchanged.
    ''' </summary>
    Friend Function IsValidGdPictureImage(ByVal ImageID As Integer) As Boolean
        Return oImgManager.IsValidGdPictureImage(ImageID, False)
    End Function

    ''' <summary>
    ''' Releasing the image is delegated to oImgManager, which returns its status to the caller
    ''' unchanged.
    ''' </summary>
    Friend Function DisposeImage(ByVal ImageID As Integer) As GdPictureStatus
        Return oImgManager.DisposeImage(ImageID, False)
    End Function

    Friend Sub DisposeAllImages()
        oImgManager.DisposeAllImages()
    End Sub

    Friend Function SetTextRenderingHint(ByVal graphics As IntPtr, ByVal Mode As System.Drawing.Text.TextRenderingHint) As GdPictureStatus
        Return CType(GdiPlusImports.GdipSetTextRenderingHint(graphics, Mode), GdPictureStatus)
    End Function

    Friend Function TranslateWorldTransform(ByVal graphics As IntPtr, ByVal dx As Single, ByVal dy As Single, ByVal order As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipTranslateWorldTransform(graphics, dx, dy, order), GdPictureStatus)
    End Function

    ''' <summary>
    ''' The ImageID is resolved to its native image before the texture brush is created; WrapMd sets
    ''' how the texture tiles beyond the image bounds, and the caller owns the returned handle.
    ''' </summary>
    Friend Function CreateTexture(ByVal ImageID As Integer, ByVal WrapMd As Integer, ByRef texture As IntPtr) As GdPictureStatus
        Return CType(GdiPlusImports.GdipCreateTexture(oImgManager.GetGdipImageFromGdPictureImage(ImageID), WrapMd, texture), GdPictureStatus)
    End Function

    ''' <summary>
    ''' Draws the image at its own size, with its top-left corner placed at the given point.
    ''' </summary>
    Friend Function DrawImageI(ByVal graphics As IntPtr, ByVal ImageID As Integer, ByVal nDisplayDestLeft As Integer, ByVal nDisplayDestTop As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDrawImageI(graphics, oImgManager.GetGdipImageFromGdPictureImage(ImageID), nDisplayDestLeft, nDisplayDestTop), GdPictureStatus)
    End Function

    Friend Function DrawImagePoints(ByVal graphics As IntPtr, ByVal ImageID As Integer, ByRef dstpoints As System.Drawing.PointF, ByVal Count As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDrawImagePoints(graphics, oImgManager.GetGdipImageFromGdPictureImage(ImageID), dstpoints, Count), GdPictureStatus)
    End Function

	''' <summary>
	''' Draws part of one managed image onto another managed image (nImageDest) instead of onto a
	''' screen surface; a destination ID of 0 is rejected with GenericError before anything else is
	''' done.
	''' </summary>
	Friend Function DrawImageRect(ByVal nImageDest As Integer, ByVal ImageID As Integer, ByVal nDstLeft As Integer, ByVal nDstTop As Integer, ByVal nDstWidth As Integer, ByVal nDstHeight As Integer, ByVal nSrcLeft As Integer, ByVal nSrcTop As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, ByVal nInterpolationMode As Drawing2D.InterpolationMode) As GdPictureStatus
		Dim Graph As IntPtr
		Dim retourcode As GdPictureStatus
		Dim nImageAttr As IntPtr
		If (nImageDest <> 0) Then
			' NoCheckLicense is True, so the licence check inside GetImageGraphicsContext is
			' skipped; that call may also convert an indexed destination to 24bpp RGB and marks
			' the destination as edited.
			retourcode = GetImageGraphicsContext(nImageDest, Graph, Imaging.PixelFormat.Undefined, True)
			If (retourcode = GdPictureStatus.OK) Then
				' Only the interpolation mode comes from the caller; the other three settings are
				' fixed values.
				SetSmoothingMode(Graph, 3)
				SetCompositingQuality(Graph, 3)
				SetPixelOffsetMode(Graph, 4)
				SetInterpolationMode(Graph, nInterpolationMode)
				If (retourcode = GdPictureStatus.OK) Then
					retourcode = DrawImageRectRectI(Graph, ImageID, nDstLeft, nDstTop, nDstWidth, nDstHeight, nSrcLeft, nSrcTop, nSrcWidth, nSrcHeight, 2, nImageAttr)
					' On failure, one retry is made on the same Graphics with a different pixel
					' offset mode and interpolation mode 5, and the caller's interpolation choice
					' is dropped; the status of the retry is what gets returned.
					If (retourcode <> GdPictureStatus.OK) Then
						SetCompositingQuality(Graph, 3)
						SetPixelOffsetMode(Graph, 3)
						SetInterpolationMode(Graph, 5)
						retourcode = DrawImageRectRectI(Graph, ImageID, nDstLeft, nDstTop, nDstWidth, nDstHeight, nSrcLeft, nSrcTop, nSrcWidth, nSrcHeight, 2, nImageAttr)
					End If
				End If
				' The Graphics from GetImageGraphicsContext is deleted here after both attempts;
				' if getting the context failed, there is nothing to delete and its status is
				' returned.
				DeleteGraphics(Graph)
			End If
		Else
			retourcode = GdPictureStatus.GenericError
		End If
		Return retourcode
	End Function

    ''' <summary>
    ''' Float version of the source-to-destination draw; callback and callbackData are passed to
    ''' GDI+ as they are, and both default to 0.
    ''' </summary>
    Friend Function DrawImageRectRect(ByVal graphics As IntPtr, ByVal image As Integer, ByVal dstX As Single, ByVal dstY As Single, ByVal dstWidth As Single, ByVal dstHeight As Single, ByVal srcx As Single, ByVal srcy As Single, ByVal srcwidth As Single, ByVal srcheight As Single, ByVal srcUnit As Integer, ByVal imageAttributes As IntPtr, Optional ByVal callback As Integer = 0, Optional ByVal callbackData As Integer = 0) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDrawImageRectRect(graphics, oImgManager.GetGdipImageFromGdPictureImage(image), dstX, dstY, dstWidth, dstHeight, srcx, srcy, srcwidth, srcheight, srcUnit, imageAttributes, callback, callbackData), GdPictureStatus)
    End Function
	''' <summary>
	''' Despite its name, UnitPixel is an ordinary parameter that gives the unit of the source
	''' rectangle; the callers in this module pass 2. No abort callback is supplied.
	''' </summary>
	Friend Function DrawImageRectRectI(ByVal graphics As IntPtr, ByVal ImageID As Integer, ByVal nDisplayDestLeft As Integer, ByVal nDisplayDestTop As Integer, ByVal nDisplayDestWidth As Integer, ByVal nDisplayDestHeight As Integer, ByVal nImageSrcLeft As Integer, ByVal nImageSrcTop As Integer, ByVal nImageSrcWidth As Integer, ByVal nImageSrcHeight As Integer, ByVal UnitPixel As Integer, ByVal imageAttributes As IntPtr) As GdPictureStatus
		Return CType(GdiPlusImports.GdipDrawImageRectRectI(graphics, oImgManager.GetGdipImageFromGdPictureImage(ImageID), nDisplayDestLeft, nDisplayDestTop, nDisplayDestWidth, nDisplayDestHeight, nImageSrcLeft, nImageSrcTop, nImageSrcWidth, nImageSrcHeight, UnitPixel, imageAttributes, 0, 0), GdPictureStatus)
	End Function
	''' <summary>
	''' Draws the image scaled into an integer destination rectangle, with up to three attempts. The
	''' rendering settings changed by the retry stay on the caller's Graphics after the call
	''' returns.
	''' </summary>
	Friend Function DrawImageRectI(ByVal graphics As IntPtr, ByVal ImageID As Integer, ByVal nXDst As Integer, ByVal nYDst As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer) As GdPictureStatus
        Dim Gdipimage As IntPtr = oImgManager.GetGdipImageFromGdPictureImage(ImageID)
        Dim retour As Integer = CType(GdiPlusImports.GdipDrawImageRectI(graphics, Gdipimage, nXDst, nYDst, nWidth, nHeight), Integer)
        ' A raw status of 0 counts as success here; anything else starts the fallback chain.
        If retour <> 0 Then
            ' These four values are the same ones SetDrawingDefault applies.
            SetSmoothingMode(graphics, 3)
            SetInterpolationMode(graphics, 5)
            SetCompositingQuality(graphics, 1)
            SetPixelOffsetMode(graphics, 3)
            retour = CType(GdiPlusImports.GdipDrawImageRectI(graphics, Gdipimage, nXDst, nYDst, nWidth, nHeight), Integer)
            ' As a last resort, the image is drawn in three horizontal bands, each one a third of
            ' the source height mapped onto a third of the destination height; the image size is
            ' read through GetWidth and GetHeight.
            If retour <> 0 Then
                Dim moitie As Integer, largeur As Integer, dblmoitie As Single, oneThird As Single
                GetWidth(ImageID, largeur)
                GetHeight(ImageID, moitie)
                ' Example: a 400x900 source drawn at height 600 gives bands of 300 source rows at
                ' source y 0, 300 and 600, placed at nYDst, nYDst + 200 and nYDst + 400.
                dblmoitie = moitie / 3.0F
                oneThird = nHeight / 3.0F
                ' The source rectangle is given in unit 2, and no image attributes or callback are
                ' used.
                retour = CType(GdiPlusImports.GdipDrawImageRectRect(graphics, Gdipimage, nXDst, nYDst, nWidth, oneThird, 0, 0, largeur, dblmoitie, 2, System.IntPtr.Zero, 0, 0), Integer)
                ' Each later band is drawn only if the one before it succeeded, so a failure
                ' leaves the lower bands undrawn and returns that band's status.
                If retour = 0 Then
                    retour = CType(GdiPlusImports.GdipDrawImageRectRect(graphics, Gdipimage, nXDst, nYDst + oneThird, nWidth, oneThird, 0, dblmoitie, largeur, dblmoitie, 2, System.IntPtr.Zero, 0, 0), Integer)
                    If retour = 0 Then
                        retour = CType(GdiPlusImports.GdipDrawImageRectRect(graphics, Gdipimage, nXDst, nYDst + ((oneThird * 2)), nWidth, oneThird, 0, (dblmoitie * 2), largeur, dblmoitie, 2, System.IntPtr.Zero, 0, 0), Integer)
                    End If
                End If
            End If
        End If
        ' The raw native status, or the status of the last band drawn, is cast to GdPictureStatus
        ' only at the end.
        Return CType(retour, GdPictureStatus)
    End Function

    Friend Function SetPageUnit(ByVal graphics As IntPtr, ByVal unit As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipSetPageUnit(graphics, unit), GdPictureStatus)
    End Function

	''' <summary>
	''' Float counterpart of DrawImageRectI without the middle retry: if the single draw fails, it
	''' goes straight to the three-band fallback with the same arithmetic.
	''' </summary>
	Friend Function DrawImageRect(ByVal graphics As IntPtr, ByVal ImageID As Integer, ByVal nXDst As Single, ByVal nYDst As Single, ByVal nWidth As Single, ByVal nHeight As Single) As GdPictureStatus
		Dim Gdipimage As IntPtr = oImgManager.GetGdipImageFromGdPictureImage(ImageID)
		Dim retour As Integer = CType(GdiPlusImports.GdipDrawImageRect(graphics, Gdipimage, nXDst, nYDst, nWidth, nHeight), Integer)
		' Anything other than a raw status of 0 starts banded drawing, which leaves the Graphics
		' settings as they were.
		If retour <> 0 Then
			Dim moitie As Integer, largeur As Integer, dblmoitie As Single, oneThird As Single
			GetWidth(ImageID, largeur)
			GetHeight(ImageID, moitie)
			dblmoitie = moitie / 3.0F
			oneThird = nHeight / 3.0F
			retour = CType(GdiPlusImports.GdipDrawImageRectRect(graphics, Gdipimage, nXDst, nYDst, nWidth, oneThird, 0, 0, largeur, dblmoitie, 2, System.IntPtr.Zero, 0, 0), Integer)
			If retour = 0 Then
				retour = CType(GdiPlusImports.GdipDrawImageRectRect(graphics, Gdipimage, nXDst, nYDst + oneThird, nWidth, oneThird, 0, dblmoitie, largeur, dblmoitie, 2, System.IntPtr.Zero, 0, 0), Integer)
				If retour = 0 Then
					retour = CType(GdiPlusImports.GdipDrawImageRectRect(graphics, Gdipimage, nXDst, nYDst + ((oneThird * 2)), nWidth, oneThird, 0, (dblmoitie * 2), largeur, dblmoitie, 2, System.IntPtr.Zero, 0, 0), Integer)
				End If
			End If
		End If
		Return CType(retour, GdPictureStatus)
	End Function

    Friend Function DrawLineI(ByVal graphics As IntPtr, ByVal npen As IntPtr, ByVal nXsrc As Integer, ByVal nYsrc As Integer, ByVal nXDest As Integer, ByVal nYDest As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipDrawLineI(graphics, npen, nXsrc, nYsrc, nXDest, nYDest), GdPictureStatus)
    End Function

    Friend Function FillRectangles(ByVal graphics As IntPtr, ByVal nBrushBG As IntPtr, ByRef oRECT As modTypes.RECTF, ByVal nCount As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipFillRectangles(graphics, nBrushBG, oRECT, nCount), GdPictureStatus)
    End Function

    ''' <summary>
    ''' Creates a temporary font family from the name, using 0 as the font collection, asks GDI+
    ''' whether nFontStyle exists in that family, and then frees the family.
    ''' </summary>
    Friend Function FontIsStyleAvailable(ByVal sFontName As String, ByVal nFontStyle As Integer, ByRef bIsAvailable As Boolean) As GdPictureStatus
        Dim fontFamily As IntPtr
        Dim IsStyleAvailable As Integer
        ' If the family cannot be created, for example because no font has that name, its failure
        ' status is returned and the style query is skipped.
        Dim retourcode As GdPictureStatus = CType(GdiPlusImports.GdipCreateFontFamilyFromName(sFontName, 0, fontFamily), GdPictureStatus)
        If retourcode = GdPictureStatus.OK Then
            retourcode = CType(GdiPlusImports.GdipIsStyleAvailable(fontFamily, nFontStyle, IsStyleAvailable), GdPictureStatus)
            DeleteFontFamily(fontFamily)
        End If
        ' bIsAvailable is True only when GDI+ reported exactly 1; on any failure IsStyleAvailable
        ' keeps its default 0, so the result is False.
        bIsAvailable = IsStyleAvailable = 1
        Return retourcode
    End Function

    ''' <summary>
    ''' The height goes into nHeight in pixels; DrawImageRectI and DrawImageRect use it to size
    ''' their bands.
    ''' </summary>
    Friend Function GetHeight(ByVal ImageID As Integer, ByRef nHeight As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipGetImageHeight(oImgManager.GetGdipImageFromGdPictureImage(ImageID), nHeight), GdPictureStatus)
    End Function

    Friend Function GetWidth(ByVal ImageID As Integer, ByRef nWidth As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipGetImageWidth(oImgManager.GetGdipImageFromGdPictureImage(ImageID), nWidth), GdPictureStatus)
	End Function

	Friend Function GetHorizontalResolution(ByVal ImageID As Integer, ByRef nHorizontalresolution As Single) As GdPictureStatus
		Return CType(GdiPlusImports.GdipGetImageHorizontalResolution(oImgManager.GetGdipImageFromGdPictureImage(ImageID), nHorizontalresolution), GdPictureStatus)
	End Function

	''' <summary>
	''' Returns the format recorded on the image's descriptor, with DocumentFormatUNKNOWN both for
	''' ID 0, which is checked without a lookup, and for IDs that have no descriptor.
	''' </summary>
	Friend Function GetDescriptorImageFormat(ByVal ImageID As Integer) As DocumentFormat
		If ImageID = 0 Then
			Return DocumentFormat.DocumentFormatUNKNOWN
		End If
		Dim vCurrentDescriptor As GdPictureBitmapDescriptor
		vCurrentDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
		If (vCurrentDescriptor Is Nothing = False) Then
			Return vCurrentDescriptor.ImageFormat
		Else
			Return DocumentFormat.DocumentFormatUNKNOWN
		End If
	End Function

	''' <summary>
	''' Gives the caller a native Graphics that draws into the managed image; the caller must free
	''' it with DeleteGraphics. The image may be converted and is marked as edited along the way.
	''' </summary>
	Friend Function GetImageGraphicsContext(ByVal ImageID As Integer, ByRef graphics As IntPtr, Optional nPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Undefined, Optional ByVal NoCheckLicense As Boolean = False) As GdPictureStatus
		' The licence check runs only when NoCheckLicense is False; the internal callers in this
		' module pass True.
		If (NoCheckLicense = False) Then
			If (CheckLicenseImageProc(False) = False) Then Return GdPictureStatus.InvalidLicense
		End If
		' Metafile images are refused with NotImplemented before any pixel-format work is done.
		If (oImgManager.IsMetaFile(ImageID)) Then Return GdPictureStatus.NotImplemented
		Dim retourcode As GdPictureStatus = GdPictureStatus.OK
		' The caller can pass a pixel format it already knows to skip this lookup; the lookup's
		' status is ignored, so a failed lookup leaves the format Undefined.
		If nPixelFormat = Imaging.PixelFormat.Undefined Then
			GetGdPictureImagePixelFormat(ImageID, nPixelFormat)
		End If
		' GDI+ cannot create a Graphics on an indexed pixel format, so such an image is converted
		' to 24bpp RGB first; if the conversion fails, its status is returned and no Graphics is
		' created.
		If IsPixelFormatIndexed(nPixelFormat) Then
			retourcode = ConvertPixelFormat(ImageID, Imaging.PixelFormat.Format24bppRgb, False, 0, True, True)
		End If
		If retourcode = GdPictureStatus.OK Then
			retourcode = CType(GdiPlusImports.GdipGetImageGraphicsContext(oImgManager.GetGdipImageFromGdPictureImage(ImageID), graphics), GdPictureStatus)
			If retourcode = GdPictureStatus.OK Then
				' Only a successful context marks the image as edited, because drawing through
				' this Graphics can change its pixels.
				MarkAsEdited(ImageID)
			End If
		End If
		Return retourcode
	End Function

	''' <summary>
	''' Applies the fixed rendering settings also used by the second attempt in DrawImageRectI; the
	''' statuses of the individual setter calls are ignored.
	''' </summary>
	Friend Sub SetDrawingDefault(ByVal graphics As IntPtr)
		SetSmoothingMode(graphics, 3)
		SetInterpolationMode(graphics, 5)
		SetCompositingQuality(graphics, 1)
		SetPixelOffsetMode(graphics, 3)
	End Sub

	''' <summary>
	''' Hands out a GDI device context for the image and caches it, together with its Graphics, on
	''' the image's descriptor; every successful call must be balanced by ReleaseImageDC.
	''' </summary>
	Friend Function GetImageDC(ByVal ImageID As Integer, ByRef hdc As IntPtr) As GdPictureStatus
		Dim cCurrentDescriptor As GdPictureBitmapDescriptor
		cCurrentDescriptor = oImgManager.GetGdPictureImage(ImageID, True)
		If (cCurrentDescriptor Is Nothing) Then Return GdPictureStatus.InvalidParameter
		Dim retourcode As GdPictureStatus
		' When a DC is already cached, it is returned with OK and no new Graphics is created, so
		' two calls before a release get the same DC.
		If (cCurrentDescriptor.DC = IntPtr.Zero) Then
			Dim Graph As IntPtr
			retourcode = GetImageGraphicsContext(ImageID, Graph, Imaging.PixelFormat.Undefined, True)
			If retourcode = GdPictureStatus.OK Then
				' The Graphics stays alive while the DC is in use, because ReleaseImageDC needs it
				' to hand the DC back.
				retourcode = CType(GdiPlusImports.GdipGetDC(Graph, hdc), GdPictureStatus)
				If (hdc <> IntPtr.Zero) Then
					' The descriptor is fetched again before the new handles are stored; DC and
					' graphics are stored together so that ReleaseImageDC can find and free both.
					cCurrentDescriptor = oImgManager.GetGdPictureImage(ImageID, True)
					cCurrentDescriptor.DC = hdc
					cCurrentDescriptor.graphics = Graph
				Else
					' If no DC was obtained, the Graphics is freed at once so that nothing is left
					' cached, and the status from GdipGetDC is returned.
					DeleteGraphics(Graph)
				End If
			End If
		Else
			' The cached DC is returned with OK.
			retourcode = GdPictureStatus.OK
			hdc = cCurrentDescriptor.DC
		End If
		Return retourcode
	End Function

	''' <summary>
	''' Finds the image's descriptor by its DC, returns the DC through the cached Graphics, and then
	''' deletes that Graphics; an unknown DC gives InvalidParameter.
	''' </summary>
	Friend Function ReleaseImageDC(ByVal hdc As IntPtr) As GdPictureStatus
		Dim cCurrentDescriptor As GdPictureBitmapDescriptor
		cCurrentDescriptor = oImgManager.GetGdPictureImageFromDC(hdc)
		If (cCurrentDescriptor Is Nothing) Then Return GdPictureStatus.InvalidParameter
		Dim retourcode As GdPictureStatus
		' A descriptor whose DC is already zero counts as released and returns OK without any
		' native call.
		If (cCurrentDescriptor.DC <> IntPtr.Zero) Then
			retourcode = CType(GdiPlusImports.GdipReleaseDC(cCurrentDescriptor.graphics, cCurrentDescriptor.DC), GdPictureStatus)
			If retourcode = GdPictureStatus.OK Then
				GdiPlusImports.GdipDeleteGraphics(cCurrentDescriptor.graphics)
			End If
			' The cached handles are cleared only after a successful release, so a failed release
			' keeps them and can be retried; setting them to Nothing makes them IntPtr.Zero, so
			' the next GetImageDC creates new ones.
			If (retourcode = GdPictureStatus.OK) Then
				cCurrentDescriptor.DC = Nothing
				cCurrentDescriptor.graphics = Nothing
			End If
		Else
			retourcode = GdPictureStatus.OK
		End If
		Return retourcode
	End Function

	''' <summary>
	''' bitDepth starts at 0 and keeps that value whenever the pixel-format lookup fails; the
	''' lookup's status is what gets returned.
	''' </summary>
	Friend Function GetBitDepth(ByVal ImageID As Integer, ByRef bitDepth As Integer) As GdPictureStatus
		bitDepth = 0
		Dim nPixelFormat As Imaging.PixelFormat
		Dim GetGDIpf As GdPictureStatus = GetGdPictureImagePixelFormat(ImageID, nPixelFormat)
		If GetGDIpf = GdPictureStatus.OK Then
			bitDepth = GetPixelFormatBitDepth(nPixelFormat)
		End If
		Return GetGDIpf
	End Function
	''' <summary>
	''' Maps a pixel format to its bits per pixel; for example, Format16bppArgb1555 gives 16 and
	''' Format64bppPArgb gives 64.
	''' </summary>
	Friend Function BitDepthFromPixelFormat(ByVal nPixelFormat As Imaging.PixelFormat) As Integer
		Select Case nPixelFormat
			Case Imaging.PixelFormat.Format1bppIndexed
				Return 1
			Case Imaging.PixelFormat.Format4bppIndexed
				Return 4
			Case Imaging.PixelFormat.Format8bppIndexed
				Return 8
			Case Imaging.PixelFormat.Format16bppGrayScale
				Return 16
			Case Imaging.PixelFormat.Format16bppRgb555
				Return 16
			Case Imaging.PixelFormat.Format16bppRgb565
				Return 16
			Case Imaging.PixelFormat.Format16bppArgb1555
				Return 16
			Case Imaging.PixelFormat.Format24bppRgb
				Return 24
			Case Imaging.PixelFormat.Format32bppRgb
				Return 32
			Case Imaging.PixelFormat.Format32bppArgb
				Return 32
			Case Imaging.PixelFormat.Format32bppPArgb
				Return 32
			Case Imaging.PixelFormat.Format48bppRgb
				Return 48
			Case Imaging.PixelFormat.Format64bppArgb
				Return 64
			Case Imaging.PixelFormat.Format64bppPArgb
				Return 64
			' Any format not listed, including Undefined, gives 0, which callers can read as an
			' unknown depth.
			Case Else
				Return 0
		End Select
	End Function

	''' <summary>
	''' Unlike GetBitDepth, no status is reported: the lookup status is ignored, and if the lookup
	''' fails nPixelFormat keeps its default value, which matches no case, so 0 is returned.
	''' </summary>
	Friend Function BitDepthFromGdPictureImage(ByVal ImageID As Integer) As Integer
        Dim nPixelFormat As Imaging.PixelFormat
		GetGdPictureImagePixelFormat(ImageID, nPixelFormat)
        Return BitDepthFromPixelFormat(nPixelFormat)
    End Function
End Module
End Namespace
