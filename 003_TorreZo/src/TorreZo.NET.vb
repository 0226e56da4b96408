Imports System.Drawing
Imports System.Drawing.Imaging

Partial Public Class GdPictureImaging
    ''' <summary>
    ''' Holds the status of the latest step. Each method returns its final value, and it stays set
    ''' after the call returns.
    ''' </summary>
    Private m_Stat As TorreZoStatus
    ''' <summary>
    ''' DrawTorreZoImageOPRect reads and writes pixel bytes through this object.
    ''' </summary>

    ''' <summary>
    ''' Draw the specified TorreZo image with a transparency.
    ''' </summary>
    ''' <param name="SrcImage">Specifies the TorreZo image to be drawn.</param>
    ''' <param name="DstImage">Specifies the destination TorreZo image.</param>
    ''' <param name="Transparency">Specifies the transparency to be applied on the source image.
    ''' This number is a percentage from 0 (no transparency) to -100 (full transparency)</param>
    ''' <param name="DstLeft">Specifies the left position of the source image.</param>
    ''' <param name="DstTop">Specifies the top position of the source image.</param>
    ''' <param name="DstWidth">Specifies the width of the destination rectangle.</param>
    ''' <param name="DstHeight">Specifies the height of the destination rectangle.</param>
    ''' <param name="InterpolationMode">Specifies the interpolation algorithm to be used.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawTorreZoImageTransparency(ByVal SrcImage As Int32, ByVal DstImage As Int32, ByVal Transparency As Int32, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal InterpolationMode As Drawing2D.InterpolationMode) As TorreZoStatus

        ' Both handles must be nonzero; otherwise GenericError is returned and nothing is drawn.
        If SrcImage <> 0 And DstImage <> 0 Then
            Dim tmpSrcImage As Int32, SrcW As Int32, SrcH As Int32 'img tmp
            m_Stat = modMain.GetHeight(SrcImage, SrcH)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = modMain.GetWidth(SrcImage, SrcW)
                If m_Stat = TorreZoStatus.OK Then
                    ' The operation works on a 32bpp PARGB clone, so SetTransparency changes the
                    ' copy and SrcImage keeps its own pixels.
                    tmpSrcImage = CreateClonedGdPictureImage32BppPARGB(SrcImage)
                    If m_Stat = TorreZoStatus.OK Then
                        ' Transparency is documented as 0 to -100, so it is negated before the
                        ' call. Example: -40 becomes 40.
                        m_Stat = SetTransparency(tmpSrcImage, -Transparency)
                        ' The whole source, from 0, 0 to SrcW x SrcH, is scaled into the
                        ' destination rectangle.
                        If m_Stat = TorreZoStatus.OK Then m_Stat = modMain.DrawImageRect(DstImage, tmpSrcImage, DstLeft, DstTop, DstWidth, DstHeight, 0, 0, SrcW, SrcH, InterpolationMode)
                        ' The clone is released whether or not the transparency step or the draw
                        ' succeeded.
                        ReleaseGdPictureImage(tmpSrcImage)
                    End If
                End If
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draw the specified TorreZo image with a transparency.
    ''' </summary>
    ''' <param name="SrcImage">Specifies the TorreZo image to be drawn.</param>
    ''' <param name="DstImage">Specifies the destination TorreZo image.</param>
    ''' <param name="TransparentColor">Specifies the color to consider as transparent.</param>
    ''' <param name="DstLeft">Specifies the left position of the source image.</param>
    ''' <param name="DstTop">Specifies the top position of the source image.</param>
    ''' <param name="DstWidth">Specifies the width of the destination rectangle.</param>
    ''' <param name="DstHeight">Specifies the height of the destination rectangle.</param>
    ''' <param name="InterpolationMode">Specifies the interpolation algorithm to be used.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawTorreZoImageTransparencyColor(ByVal SrcImage As Int32, ByVal DstImage As Int32, ByVal TransparentColor As Color, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal InterpolationMode As Drawing2D.InterpolationMode) As TorreZoStatus
        ' This overload draws with a fixed Threshold of 100.
        Return DrawTorreZoImageTransparencyColor(SrcImage, DstImage, TransparentColor, 100.0F, DstLeft, DstTop, DstWidth, DstHeight, InterpolationMode)
    End Function

    ''' <summary>
    ''' Draw the specified TorreZo image with a transparency.
    ''' </summary>
    ''' <param name="SrcImage">Specifies the TorreZo image to be drawn.</param>
    ''' <param name="DstImage">Specifies the destination TorreZo image.</param>
    ''' <param name="TransparentColor">Specifies the color to consider as transparent.</param>
    ''' <param name="DstLeft">Specifies the left position of the source image.</param>
    ''' <param name="DstTop">Specifies the top position of the source image.</param>
    ''' <param name="DstWidth">Specifies the width of the destination rectangle.</param>
    ''' <param name="DstHeight">Specifies the height of the destination rectangle.</param>
    ''' <param name="InterpolationMode">Specifies the interpolation algorithm to be used.</param>
    ''' <param name="Threshold">Value from 0 (no tolerance) to 255 (full tolerance) specifying the threshold when comparing colors.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawTorreZoImageTransparencyColor(ByVal SrcImage As Int32, ByVal DstImage As Int32, ByVal TransparentColor As Color, ByVal Threshold As Single, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal InterpolationMode As Drawing2D.InterpolationMode) As TorreZoStatus

        If SrcImage <> 0 And DstImage <> 0 Then
            Dim tmpSrcImage As Int32, SrcW As Int32, SrcH As Int32 'img tmp
            m_Stat = modMain.GetHeight(SrcImage, SrcH)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = modMain.GetWidth(SrcImage, SrcW)
                If m_Stat = TorreZoStatus.OK Then
                    ' The colour key is applied to a 32bpp PARGB clone, so SrcImage keeps its
                    ' pixels.
                    tmpSrcImage = CreateClonedGdPictureImage32BppPARGB(SrcImage)
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = SetTransparencyColor(tmpSrcImage, TransparentColor, Threshold)
                        If m_Stat = TorreZoStatus.OK Then m_Stat = modMain.DrawImageRect(DstImage, tmpSrcImage, DstLeft, DstTop, DstWidth, DstHeight, 0, 0, SrcW, SrcH, InterpolationMode)
                        ' The clone is released whether or not keying or drawing succeeded.
                        ReleaseGdPictureImage(tmpSrcImage)
                    End If
                End If
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draw the specified TorreZo image clipped in a polygon.
    ''' </summary>
    ''' <param name="SrcImage">Specifies the TorreZo image to be drawn.</param>
    ''' <param name="DstImage">Specifies the destination TorreZo image.</param>
    ''' <param name="arPoints">Specifies the points that define the clipping region.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawTorreZoImageClipped(ByVal SrcImage As Int32, ByVal DstImage As Int32, ByVal arPoints() As Point) As TorreZoStatus
        Dim pathPoints() As Point
        Dim i As Int32, c As Int32, SrcH As Int32, SrcW As Int32, tmpGraph As IntPtr, gPath As IntPtr, tmpReg As IntPtr, ubPoly As Int32
        If SrcImage <> 0 And DstImage <> 0 Then
            ' Number of points, counted from the bounds. An empty array gives 0.
            ubPoly = UBound(arPoints) - LBound(arPoints) + 1
            ' A clipping region needs at least three points. With fewer, InvalidParameter is
            ' returned and the destination is not touched.
            If ubPoly > 2 Then
                ' pathPoints is a zero-based copy holding exactly ubPoly points, which is the
                ' count passed with its first element to AddPathPolygonI.
                ReDim pathPoints(ubPoly - 1)
                c = 0
                For i = LBound(arPoints) To (UBound(arPoints))
                    pathPoints(c).X = arPoints(i).X
                    pathPoints(c).Y = arPoints(i).Y
                    c += 1
                Next i
                m_Stat = modMain.GetImageGraphicsContext(DstImage, tmpGraph, PixelFormat.Undefined, False)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = modMain.SetInterpolationMode(tmpGraph, 0)
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = modMain.CreatePath(0, gPath)
                        If m_Stat = TorreZoStatus.OK Then
                            m_Stat = modMain.AddPathPolygonI(gPath, pathPoints(0), ubPoly)
                            If m_Stat = TorreZoStatus.OK Then
                                m_Stat = modMain.CreateRegionPath(gPath, tmpReg)
                                If m_Stat = TorreZoStatus.OK Then
                                    m_Stat = modMain.SetClipRegion(tmpGraph, tmpReg, 1)
                                    If m_Stat = TorreZoStatus.OK Then
                                        modMain.GetWidth(SrcImage, SrcW)
                                        modMain.GetHeight(SrcImage, SrcH)
                                        ' The source is drawn at its own size at the destination's
                                        ' origin, not scaled. Only the part that falls inside the
                                        ' polygon appears.
                                        m_Stat = modMain.DrawImageRectI(tmpGraph, SrcImage, 0, 0, SrcW, SrcH)
                                    End If
                                    ' Release runs in reverse order of creation: region, then
                                    ' path, then graphics. Each is freed only if it was created.
                                    modMain.DeleteRegion(tmpReg)
                                End If
                            End If
                            modMain.DeletePath(gPath)
                        End If
                    End If
                    modMain.DeleteGraphics(tmpGraph)
                End If
            Else
                m_Stat = TorreZoStatus.InvalidParameter
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        ' When too few points were given, pathPoints was never filled, and this line simply leaves
        ' it Nothing.
        pathPoints = Nothing
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draw the specified TorreZo image.
    ''' </summary>
    ''' <param name="SrcImage">Specifies the TorreZo image to be drawn.</param>
    ''' <param name="DstImage">Specifies the destination TorreZo image.</param>
    ''' <param name="DstLeft">Specifies the left position of the source image.</param>
    ''' <param name="DstTop">Specifies the top position of the source image.</param>
    ''' <param name="DstWidth">Specifies the width of the destination rectangle.</param>
    ''' <param name="DstHeight">Specifies the height of the destination rectangle.</param>
    ''' <param name="InterpolationMode">Specifies the interpolation algorithm to be used.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawTorreZoImage(ByVal SrcImage As Int32, ByVal DstImage As Int32, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal InterpolationMode As Drawing2D.InterpolationMode) As TorreZoStatus
        If SrcImage <> 0 And DstImage <> 0 Then
            Dim SrcW As Int32, SrcH As Int32 ' tmp
            m_Stat = modMain.GetHeight(SrcImage, SrcH)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = modMain.GetWidth(SrcImage, SrcW)
                If m_Stat = TorreZoStatus.OK Then
                    ' Draws the whole source image, scaled into the destination rectangle.
                    m_Stat = DrawTorreZoImageRect(SrcImage, DstImage, DstLeft, DstTop, DstWidth, DstHeight, 0, 0, SrcW, SrcH, InterpolationMode)
                End If
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draw the specified TorreZo image.
    ''' </summary>
    ''' <param name="SrcImage">Specifies the TorreZo image to be drawn.</param>
    ''' <param name="DstImage">Specifies the destination TorreZo image.</param>
    ''' <param name="DstLeft">Specifies the left position of the source image.</param>
    ''' <param name="DstTop">Specifies the top position of the source image.</param>
    ''' <param name="DstWidth">Specifies the width of the destination rectangle.</param>
    ''' <param name="DstHeight">Specifies the height of the destination rectangle.</param>
    ''' <param name="SrcLeft">Specifies the left location in source coordinates.</param>
    ''' <param name="SrcTop">Specifies the top location in source coordinates.</param>
    ''' <param name="SrcWidth">Specifies the width in source coordinates.</param>
    ''' <param name="SrcHeight">Specifies the height in source coordinates.</param>
    ''' <param name="InterpolationMode">Specifies the interpolation algorithm to be used.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawTorreZoImageRect(ByVal SrcImage As Int32, ByVal DstImage As Int32, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal SrcLeft As Int32, ByVal SrcTop As Int32, ByVal SrcWidth As Int32, ByVal SrcHeight As Int32, ByVal InterpolationMode As Drawing2D.InterpolationMode) As TorreZoStatus
        ' No handle check is made here; the status from DrawImageRect is returned as is.
        m_Stat = modMain.DrawImageRect(DstImage, SrcImage, DstLeft, DstTop, DstWidth, DstHeight, SrcLeft, SrcTop, SrcWidth, SrcHeight, InterpolationMode)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draw the specified TorreZo image.
    ''' </summary>
    ''' <param name="SrcImage">Specifies the TorreZo image to be drawn.</param>
    ''' <param name="DstImage">Specifies the destination TorreZo image.</param>
    ''' <param name="DstLeft">Specifies the left position of the source image.</param>
    ''' <param name="DstTop">Specifies the top position of the source image.</param>
    ''' <param name="DstWidth">Specifies the width of the destination rectangle.</param>
    ''' <param name="DstHeight">Specifies the height of the destination rectangle.</param>
    ''' <param name="Op">Specifies the operator type.</param>
    ''' <param name="InterpolationMode">Specifies the interpolation algorithm to be used.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawTorreZoImageOP(ByVal SrcImage As Int32, ByVal DstImage As Int32, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal Op As Operators, ByVal InterpolationMode As Drawing2D.InterpolationMode) As TorreZoStatus
        If SrcImage <> 0 And DstImage <> 0 Then
            Dim SrcW As Int32, SrcH As Int32 ' tmp
            m_Stat = modMain.GetHeight(SrcImage, SrcH)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = modMain.GetWidth(SrcImage, SrcW)
                If m_Stat = TorreZoStatus.OK Then
                    ' Uses the whole source image as the source rectangle.
                    m_Stat = DrawTorreZoImageOPRect(SrcImage, DstImage, DstLeft, DstTop, DstWidth, DstHeight, 0, 0, SrcW, SrcH, Op, InterpolationMode)
                End If
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draw the specified TorreZo image.
    ''' </summary>
    ''' <param name="SrcImage">Specifies the TorreZo image to be drawn.</param>
    ''' <param name="DstImage">Specifies the destination TorreZo image.</param>
    ''' <param name="DstLeft">Specifies the left position of the source image.</param>
    ''' <param name="DstTop">Specifies the top position of the source image.</param>
    ''' <param name="DstWidth">Specifies the width of the destination rectangle.</param>
    ''' <param name="DstHeight">Specifies the height of the destination rectangle.</param>
    ''' <param name="SrcLeft">Specifies the left location in source coordinates.</param>
    ''' <param name="SrcTop">Specifies the top location in source coordinates.</param>
    ''' <param name="SrcWidth">Specifies the width in source coordinates.</param>
    ''' <param name="SrcHeight">Specifies the height in source coordinates.</param>
    ''' <param name="Op">Specifies the operator type.</param>
    ''' <param name="InterpolationMode">Specifies the interpolation algorithm to be used.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawTorreZoImageOPRect(ByVal SrcImage As Int32, ByVal DstImage As Int32, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal SrcLeft As Int32, ByVal SrcTop As Int32, ByVal SrcWidth As Int32, ByVal SrcHeight As Int32, ByVal Op As Operators, ByVal InterpolationMode As Drawing2D.InterpolationMode) As TorreZoStatus
        ' Combines a scaled copy of the source region with a destination region byte by byte, then
        ' stores the result in DstImage. A zero handle returns GenericError, and a rectangle that
        ' does not fit returns InvalidParameter.
        If SrcImage <> 0 And DstImage <> 0 Then

            Dim i As Int32, imgA As Int32, imgB As Int32, iSrcH As Int32, iSrcW As Int32, iDstH As Int32, iDstW As Int32, ndRC As RECT
            Dim imgA_IMG() As Byte, imgB_IMG() As Byte
            ReDim imgA_IMG(0)
            ReDim imgB_IMG(0)

            modMain.GetHeight(SrcImage, iSrcH)
            modMain.GetWidth(SrcImage, iSrcW)
            modMain.GetHeight(DstImage, iDstH)
            modMain.GetWidth(DstImage, iDstW)

            ' The destination rectangle must fit inside DstImage; nothing is clipped. A rectangle
            ' that runs past the right or bottom edge gets width or height -1, so the check below
            ' fails and the call returns InvalidParameter. Example: DstLeft 90 and DstWidth 20 on
            ' a 100-pixel-wide image give 110 > 100, so the call is rejected.
            If DstWidth + DstLeft > iDstW Then DstWidth = -1
            If DstHeight + DstTop > iDstH Then DstHeight = -1

            ' The source rectangle is held to the same rule against the source image's size. Zero
            ' or negative sizes also fail the check below.
            If SrcWidth + SrcLeft > iSrcW Then SrcWidth = -1
            If SrcHeight + SrcTop > iSrcH Then SrcHeight = -1
            If DstWidth > 0 And DstHeight > 0 And SrcHeight > 0 And SrcWidth > 0 Then
                ' The scratch image has exactly the size of the destination rectangle, and the
                ' source is scaled into it. This gives imgA_IMG the same pixel count and layout as
                ' the destination area read into imgB_IMG.
                m_Stat = modMain.CreateBitmapFromScan0(DstWidth, DstHeight, 0, PixelFormat.Format32bppPArgb, Nothing, imgA, False, False)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = modMain.DrawImageRect(imgA, SrcImage, 0, 0, DstWidth, DstHeight, SrcLeft, SrcTop, SrcWidth, SrcHeight, InterpolationMode)
                    If m_Stat = TorreZoStatus.OK Then

                        ndRC.Top = 0
                        ndRC.LeftRect = 0
                        ndRC.Bottom = DstHeight
                        ndRC.RightRect = DstWidth

                        m_Stat = m_Filters.PixelArrayARGB32B(imgA, imgA_IMG, ndRC, True)
                        If m_Stat = TorreZoStatus.OK Then
                            ' Only Top and LeftRect move to the destination position; Bottom and
                            ' RightRect keep DstHeight and DstWidth. The same ndRC is passed again
                            ' when the result is written back, so the read and the write cover the
                            ' same area.
                            ndRC.Top = DstTop
                            ndRC.LeftRect = DstLeft
                            m_Stat = m_Filters.PixelArrayARGB32B(DstImage, imgB_IMG, ndRC, True)
                            If m_Stat = TorreZoStatus.OK Then

                                Dim Tmp As Int32
                                ' An Op with no matching Case leaves imgB_IMG as read, so the
                                ' destination is written back unchanged.
                                Select Case Op
                                    Case Operators.OperatorAnd
                                        ' Four bytes per pixel, and every byte is combined the
                                        ' same way, alpha included. Both arrays must hold at least
                                        ' DstHeight * DstWidth * 4 bytes after the reads. Example:
                                        ' a 10 x 5 rectangle gives 200 bytes, with i running 0, 4,
                                        ' ..., 196.
                                        For i = 0 To (DstHeight * DstWidth * 4) - 1 Step 4
                                            imgB_IMG(i) = imgB_IMG(i) And imgA_IMG(i)
                                            imgB_IMG(i + 1) = imgB_IMG(i + 1) And imgA_IMG(i + 1)
                                            imgB_IMG(i + 2) = imgB_IMG(i + 2) And imgA_IMG(i + 2)
                                            imgB_IMG(i + 3) = imgB_IMG(i + 3) And imgA_IMG(i + 3)
                                        Next i
                                    Case Operators.OperatorOr
                                        For i = 0 To (DstHeight * DstWidth * 4) - 1 Step 4
                                            imgB_IMG(i) = imgB_IMG(i) Or imgA_IMG(i)
                                            imgB_IMG(i + 1) = imgB_IMG(i + 1) Or imgA_IMG(i + 1)
                                            imgB_IMG(i + 2) = imgB_IMG(i + 2) Or imgA_IMG(i + 2)
                                            imgB_IMG(i + 3) = imgB_IMG(i + 3) Or imgA_IMG(i + 3)
                                        Next i
                                    Case Operators.OperatorXor
                                        For i = 0 To (DstHeight * DstWidth * 4) - 1 Step 4
                                            imgB_IMG(i) = imgB_IMG(i) Xor imgA_IMG(i)
                                            imgB_IMG(i + 1) = imgB_IMG(i + 1) Xor imgA_IMG(i + 1)
                                            imgB_IMG(i + 2) = imgB_IMG(i + 2) Xor imgA_IMG(i + 2)
                                            imgB_IMG(i + 3) = imgB_IMG(i + 3) Xor imgA_IMG(i + 3)
                                        Next i
                                    Case Operators.OperatorMin
                                        For i = 0 To (DstHeight * DstWidth * 4) - 1 Step 4
                                            imgB_IMG(i) = MinD(imgB_IMG(i), imgA_IMG(i))
                                            imgB_IMG(i + 1) = MinD(imgB_IMG(i + 1), imgA_IMG(i + 1))
                                            imgB_IMG(i + 2) = MinD(imgB_IMG(i + 2), imgA_IMG(i + 2))
                                            imgB_IMG(i + 3) = MinD(imgB_IMG(i + 3), imgA_IMG(i + 3))
                                        Next i
                                    Case Operators.OperatorMax
                                        For i = 0 To (DstHeight * DstWidth * 4) - 1 Step 4
                                            imgB_IMG(i) = MaxD(imgB_IMG(i), imgA_IMG(i))
                                            imgB_IMG(i + 1) = MaxD(imgB_IMG(i + 1), imgA_IMG(i + 1))
                                            imgB_IMG(i + 2) = MaxD(imgB_IMG(i + 2), imgA_IMG(i + 2))
                                            imgB_IMG(i + 3) = MaxD(imgB_IMG(i + 3), imgA_IMG(i + 3))
                                        Next i
                                    Case Operators.OperatorAbs
                                        For i = 0 To (DstHeight * DstWidth * 4) - 1 Step 4
                                            ' CInt keeps the subtraction in Int32, so a smaller
                                            ' byte minus a larger one gives a negative value
                                            ' rather than failing as Byte arithmetic. Example: 10
                                            ' - 200 = -190, stored as 190.
                                            imgB_IMG(i) = Math.Abs(CInt(imgB_IMG(i)) - imgA_IMG(i))
                                            imgB_IMG(i + 1) = Math.Abs(CInt(imgB_IMG(i + 1)) - imgA_IMG(i + 1))
                                            imgB_IMG(i + 2) = Math.Abs(CInt(imgB_IMG(i + 2)) - imgA_IMG(i + 2))
                                            imgB_IMG(i + 3) = Math.Abs(CInt(imgB_IMG(i + 3)) - imgA_IMG(i + 3))
                                        Next i
                                    Case Operators.OperatorMultiply
                                        For i = 0 To (DstHeight * DstWidth * 4) - 1 Step 4
                                            ' CInt widens to Int32 so the product does not
                                            ' overflow a Byte. Dividing by 255 keeps the result in
                                            ' 0..255. Example: 200 * 128 = 25600, and 25600 / 255
                                            ' = 100.39, stored as 100.
                                            imgB_IMG(i) = CInt(imgB_IMG(i)) * imgA_IMG(i) / 255.0#
                                            imgB_IMG(i + 1) = CInt(imgB_IMG(i + 1)) * imgA_IMG(i + 1) / 255.0#
                                            imgB_IMG(i + 2) = CInt(imgB_IMG(i + 2)) * imgA_IMG(i + 2) / 255.0#
                                            imgB_IMG(i + 3) = CInt(imgB_IMG(i + 3)) * imgA_IMG(i + 3) / 255.0#
                                        Next i
                                    Case Operators.OperatorDivide
                                        For i = 0 To (DstHeight * DstWidth * 4) - 1 Step 4
                                            ' A zero divisor byte stores 255 instead of dividing.
                                            ' Otherwise the quotient is at most the dividend and
                                            ' is rounded on the Byte store. Example: 200 / 3 =
                                            ' 66.67, stored as 67.
                                            If imgA_IMG(i) > 0 Then imgB_IMG(i) = imgB_IMG(i) / imgA_IMG(i) Else imgB_IMG(i) = 255
                                            If imgA_IMG(i + 1) > 0 Then imgB_IMG(i + 1) = imgB_IMG(i + 1) / imgA_IMG(i + 1) Else imgB_IMG(i + 1) = 255
                                            If imgA_IMG(i + 2) > 0 Then imgB_IMG(i + 2) = imgB_IMG(i + 2) / imgA_IMG(i + 2) Else imgB_IMG(i + 2) = 255
                                            If imgA_IMG(i + 3) > 0 Then imgB_IMG(i + 3) = imgB_IMG(i + 3) / imgA_IMG(i + 3) Else imgB_IMG(i + 3) = 255
                                        Next i
                                    Case Operators.OperatorPlus
                                        For i = 0 To (DstHeight * DstWidth * 4) - 1 Step 4
                                            ' The sum is taken in Int32 and capped at 255.
                                            ' Example: 200 + 100 = 300, stored as 255.
                                            Tmp = CInt(imgB_IMG(i)) + imgA_IMG(i)
                                            If Tmp > 255 Then Tmp = 255
                                            imgB_IMG(i) = Tmp
                                            Tmp = CInt(imgB_IMG(i + 1)) + imgA_IMG(i + 1)
                                            If Tmp > 255 Then Tmp = 255
                                            imgB_IMG(i + 1) = Tmp
                                            Tmp = CInt(imgB_IMG(i + 2)) + imgA_IMG(i + 2)
                                            If Tmp > 255 Then Tmp = 255
                                            imgB_IMG(i + 2) = Tmp
                                            Tmp = CInt(imgB_IMG(i + 3)) + imgA_IMG(i + 3)
                                            If Tmp > 255 Then Tmp = 255
                                            imgB_IMG(i + 3) = Tmp
                                        Next
                                    Case Operators.OperatorLess
                                        For i = 0 To (DstHeight * DstWidth * 4) - 1 Step 4
                                            ' CInt keeps the subtraction in Int32 rather than Byte
                                            ' arithmetic.
                                            Tmp = CInt(imgB_IMG(i)) - imgA_IMG(i)
                                            If Tmp < 0 Then Tmp = 0
                                            imgB_IMG(i) = Tmp
                                            Tmp = CInt(imgB_IMG(i + 1)) - imgA_IMG(i + 1)
                                            If Tmp < 0 Then Tmp = 0
                                            imgB_IMG(i + 1) = Tmp
                                            Tmp = CInt(imgB_IMG(i + 2)) - imgA_IMG(i + 2)
                                            If Tmp < 0 Then Tmp = 0
                                            imgB_IMG(i + 2) = Tmp
                                            Tmp = CInt(imgB_IMG(i + 3)) - imgA_IMG(i + 3)
                                            If Tmp < 0 Then Tmp = 0
                                            imgB_IMG(i + 3) = Tmp
                                        Next
                                End Select

                                ' The combined bytes in imgB_IMG reach DstImage only through this
                                ' call. It runs only when both pixel reads succeeded.
                                m_Stat = m_Filters.PixelArrayARGB32B(DstImage, imgB_IMG, ndRC, False)
                            End If

                        End If
                    End If
                    ' The scratch image is disposed whenever it was created, even if the scaling
                    ' draw or a pixel read failed.
                    modMain.DisposeImage(imgA)
                End If

            Else
                m_Stat = TorreZoStatus.InvalidParameter
            End If
            imgA_IMG = Nothing
            imgB_IMG = Nothing
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draw the specified TorreZo image with a skewing effect.
    ''' </summary>
    ''' <param name="SrcImage">Specifies the TorreZo image to be drawn.</param>
    ''' <param name="DstImage">Specifies the destination TorreZo image.</param>
    ''' <param name="DstLeft1">Specifies the left position of the first point.</param>
    ''' <param name="DstTop1">Specifies the top position of the first point.</param>
    ''' <param name="DstLeft2">Specifies the left position of the second point.</param>
    ''' <param name="DstTop2">Specifies the top position of the second point.</param>
    ''' <param name="DstLeft3">Specifies the left position of the third point.</param>
    ''' <param name="DstTop3">Specifies the top position of the third point.</param>
    ''' <param name="InterpolationMode">Specifies the interpolation algorithm to be used.</param>
    ''' <param name="AntiAlias">Set to true to smooth the edge of drawn image.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawTorreZoImageSkewing(ByVal SrcImage As Int32, ByVal DstImage As Int32, ByVal DstLeft1 As Int32, ByVal DstTop1 As Int32, ByVal DstLeft2 As Int32, ByVal DstTop2 As Int32, ByVal DstLeft3 As Int32, ByVal DstTop3 As Int32, ByVal InterpolationMode As Drawing2D.InterpolationMode, ByVal AntiAlias As Boolean) As TorreZoStatus
        If SrcImage <> 0 And DstImage <> 0 Then
            ' Only the first three points are passed. GDI+ maps them to the source's upper-left,
            ' upper-right and lower-left corners and derives the fourth, so the image becomes a
            ' parallelogram.
            Dim Pts(3) As PointF, gGraph As IntPtr 'tmp
            Pts(0).X = DstLeft1
            Pts(0).Y = DstTop1
            Pts(1).X = DstLeft2
            Pts(1).Y = DstTop2
            Pts(2).X = DstLeft3
            Pts(2).Y = DstTop3
            m_Stat = modMain.GetImageGraphicsContext(DstImage, gGraph, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = modMain.SetInterpolationMode(gGraph, InterpolationMode)
                ' The smoothing mode's status is not checked; only the interpolation status
                ' decides whether the draw runs.
                modMain.SetSmoothingMode(gGraph, IIf(AntiAlias, Drawing2D.SmoothingMode.AntiAlias, Drawing2D.SmoothingMode.None))
                If m_Stat = TorreZoStatus.OK Then m_Stat = modMain.DrawImagePoints(gGraph, SrcImage, Pts(0), 3)
                ' The graphics context is deleted whether or not the draw succeeded.
                modMain.DeleteGraphics(gGraph)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Draws the outline of an ellipse segment on a TorreZo image.</summary>
    ''' <param name="ImageID">Specifies the TorreZo image to draw to.</param>
    ''' <param name="DstLeft">The x-coordinate of the upper-left corner of the bounding rectangle.</param>
    ''' <param name="DstTop">The y-coordinate of the upper-left corner of the bounding rectangle.</param>
    ''' <param name="Width">Specifies the width of the ellipse.</param>
    ''' <param name="Height">Specifies the height of the ellipse.</param>
    ''' <param name="StartAngle">The starting angle of the arc measured clockwise from the x-axis.</param>
    ''' <param name="SweepAngle">The angle between arcStartAngle and the end of the arc also measured clockwise. Both values can be negative: the first measures clockwise, and the second measures counterclockwise.</param>
    ''' <param name="PenWidth">Specifies the width of the pen.</param>
    ''' <param name="PenColor">Specifies the color of the pen.</param>
    ''' <param name="AntiAlias">Specifies if anti-aliasing is applied.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawArc(ByVal ImageID As Int32, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal Width As Int32, ByVal Height As Int32, ByVal StartAngle As Single, ByVal SweepAngle As Single, ByVal PenWidth As Int32, ByVal PenColor As Drawing.Color, ByVal AntiAlias As Boolean) As TorreZoStatus

        ' A nonzero ImageID counts as True; zero returns GenericError without drawing.
        If ImageID Then
            Dim tmpGraph As IntPtr, tmpPen As IntPtr
            m_Stat = modMain.GetImageGraphicsContext(ImageID, tmpGraph, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                modMain.SetSmoothingMode(tmpGraph, IIf(AntiAlias, Drawing2D.SmoothingMode.AntiAlias, Drawing2D.SmoothingMode.None))
                m_Stat = modMain.CreatePen1(PenColor, PenWidth, 2, tmpPen)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = modMain.DrawArcI(tmpGraph, tmpPen, DstLeft, DstTop, Width, Height, StartAngle, SweepAngle)
                    ' The pen is deleted only when it was created, and the graphics context
                    ' afterwards in every case.
                    modMain.DeletePen(tmpPen)
                End If
                modMain.DeleteGraphics(tmpGraph)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Draws a Bézier spline defined by four ordered pairs of coordinates.</summary>
    ''' <param name="ImageID">Specifies the TorreZo image to draw to.</param>
    ''' <param name="Left1">Specifies the left of the first ordered pair of coordinates.</param>
    ''' <param name="Top1">Specifies the top of the first ordered pair of coordinates.</param>
    ''' <param name="Left2">Specifies the left of the second ordered pair of coordinates.</param>
    ''' <param name="Top2">Specifies the top of the second ordered pair of coordinates.</param>
    ''' <param name="Left3">Specifies the left of the third ordered pair of coordinates.</param>
    ''' <param name="Top3">Specifies the top of the third ordered pair of coordinates.</param>
    ''' <param name="Left4">Specifies the left of the fourth ordered pair of coordinates.</param>
    ''' <param name="Top4">Specifies the top of the fourth ordered pair of coordinates.</param>
    ''' <param name="PenWidth">Specifies the width of the pen.</param>
    ''' <param name="PenColor">Specifies the color of the pen.</param>
    ''' <param name="AntiAlias">Specifies if anti-aliasing is applied.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawBezier(ByVal ImageID As Int32, ByVal Left1 As Int32, ByVal Top1 As Int32, ByVal Left2 As Int32, ByVal Top2 As Int32, ByVal Left3 As Int32, ByVal Top3 As Int32, ByVal Left4 As Int32, ByVal Top4 As Int32, ByVal PenWidth As Int32, ByVal PenColor As Drawing.Color, ByVal AntiAlias As Boolean) As TorreZoStatus

        ' A zero ImageID returns GenericError. The four pairs are the start point, two control
        ' points and the end point.
        If ImageID Then
            Dim tmpGraph As IntPtr, tmpPen As IntPtr
            m_Stat = modMain.GetImageGraphicsContext(ImageID, tmpGraph, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                modMain.SetSmoothingMode(tmpGraph, IIf(AntiAlias, Drawing2D.SmoothingMode.AntiAlias, Drawing2D.SmoothingMode.None))
                m_Stat = modMain.CreatePen1(PenColor, PenWidth, 2, tmpPen)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = modMain.DrawBezierI(tmpGraph, tmpPen, Left1, Top1, Left2, Top2, Left3, Top3, Left4, Top4)
                    modMain.DeletePen(tmpPen)
                End If
                modMain.DeleteGraphics(tmpGraph)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draws the outline of a circle shape to a TorreZo image.
    ''' </summary>
    ''' <param name="ImageID">Specifies the TorreZo image to draw to.</param>
    ''' <param name="DstLeft">Specifies the left of the center.</param>
    ''' <param name="DstTop">Specifies the top of the center.</param>
    ''' <param name="Diameter">Specifies the diameter of the circle.</param>
    ''' <param name="PenColor">Specifies the color of the Pen that draws the circle shape.</param>
    ''' <param name="PenWidth">Specifies the width of the Pen that draws the circle shape.</param>
    ''' <param name="AntiAlias">Specifies if anti-aliasing is applied.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawCircle(ByVal ImageID As Int32, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal Diameter As Int32, ByVal PenColor As Drawing.Color, ByVal PenWidth As Int32, ByVal AntiAlias As Boolean) As TorreZoStatus

        If ImageID Then
            Dim tmpGraph As IntPtr, tmpPen As IntPtr
            m_Stat = modMain.GetImageGraphicsContext(ImageID, tmpGraph, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                modMain.SetSmoothingMode(tmpGraph, IIf(AntiAlias, Drawing2D.SmoothingMode.AntiAlias, Drawing2D.SmoothingMode.None))
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = modMain.CreatePen1(PenColor, PenWidth, 2, tmpPen)
                    If m_Stat = TorreZoStatus.OK Then
                        ' DstLeft and DstTop are the centre, converted to the top-left of the
                        ' bounding square. Int rounds the half diameter down. Example: centre 50
                        ' with Diameter 21 gives 21 / 2 = 10.5, Int 10, so the square runs from 40
                        ' to 61.
                        m_Stat = modMain.DrawEllipseI(tmpGraph, tmpPen, DstLeft - Int(Diameter / 2), DstTop - Int(Diameter / 2), Diameter, Diameter)
                        modMain.DeletePen(tmpPen)
                    End If
                End If
                modMain.DeleteGraphics(tmpGraph)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draws a curve to a TorreZo image. A curve passes through a given set of points.
    ''' </summary>
    ''' <param name="ImageID">Specifies the TorreZo image to draw to.</param>
    ''' <param name="arPoints">Specifies the points of curve.</param>
    ''' <param name="PenColor">Specifies the color of the Pen that draws the curve.</param>
    ''' <param name="PenWidth">Specifies the width of the Pen that draws the curve.</param>
    ''' <param name="AntiAlias">Specifies if anti-aliasing is applied.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawCurve(ByVal ImageID As Int32, ByVal arPoints() As Point, ByVal PenWidth As Int32, ByVal PenColor As Drawing.Color, ByVal AntiAlias As Boolean) As TorreZoStatus

        If ImageID Then
            Dim i As Int32, c As Int32, tmpGraph As IntPtr, tmpPen As IntPtr
            Dim ubPoly As Int32
            ' arPoints must not be Nothing and must hold at least one point, because its first
            ' element is passed along with the count.
            ubPoly = arPoints.Length
            Dim pathPoints() As Point
            ReDim pathPoints(ubPoly - 1)
            c = 0
            ' Copies the points into a zero-based array of exactly ubPoly elements; arPoints
            ' itself is not changed.
            For i = LBound(arPoints) To (UBound(arPoints))
                pathPoints(c).X = arPoints(i).X
                pathPoints(c).Y = arPoints(i).Y
                c += 1
            Next i
            m_Stat = modMain.GetImageGraphicsContext(ImageID, tmpGraph, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                modMain.SetSmoothingMode(tmpGraph, IIf(AntiAlias, Drawing2D.SmoothingMode.AntiAlias, Drawing2D.SmoothingMode.None))
                m_Stat = modMain.CreatePen1(PenColor, PenWidth, 2, tmpPen)
                If m_Stat = TorreZoStatus.OK Then
                    ' The first element and the count together describe the whole point list.
                    m_Stat = modMain.DrawCurveI(tmpGraph, tmpPen, pathPoints(0), ubPoly)
                    modMain.DeletePen(tmpPen)
                End If
                modMain.DeleteGraphics(tmpGraph)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Fills the interior of a closed curve to a TorreZo image, defined by an array of points and using the specified tension.
    ''' </summary>
    ''' <param name="ImageID">Specifies the TorreZo image to draw to.</param>
    ''' <param name="arPoints">Specifies the points of curve.</param>
    ''' <param name="FillColor">Specifies the color to be used for filling.</param>
    ''' <param name="Tension">Specifies the tension of the curve.</param>
    ''' <param name="FillMD">Specifies how the interior of the curve is determined.</param>
    ''' <param name="AntiAlias">Specifies if anti-aliasing is applied.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawFilledClosedCurve(ByVal ImageID As Int32, ByVal arPoints() As Point, ByVal FillColor As Drawing.Color, ByVal Tension As Single, ByVal FillMD As Drawing2D.FillMode, ByVal AntiAlias As Boolean) As TorreZoStatus

        If ImageID Then
            Dim i As Int32, c As Int32, tmpGraph As IntPtr, tmpBrush As IntPtr
            ' arPoints must hold at least one point, because pathPoints(0) is passed below.
            Dim ubPoly As Int32 = arPoints.Length
            Dim pathPoints() As Point
            ReDim pathPoints(ubPoly - 1)
            c = 0
            For i = LBound(arPoints) To (UBound(arPoints))
                pathPoints(c).X = arPoints(i).X
                pathPoints(c).Y = arPoints(i).Y
                c += 1
            Next i
            m_Stat = modMain.GetImageGraphicsContext(ImageID, tmpGraph, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                modMain.SetSmoothingMode(tmpGraph, IIf(AntiAlias, Drawing2D.SmoothingMode.AntiAlias, Drawing2D.SmoothingMode.None))
                m_Stat = modMain.CreateSolidFill(FillColor, tmpBrush)
                If m_Stat = TorreZoStatus.OK Then
                    ' Tension and FillMD are passed through unchanged to the fill.
                    m_Stat = modMain.FillClosedCurve2I(tmpGraph, tmpBrush, pathPoints(0), ubPoly, Tension, FillMD)
                    ' The brush is deleted only if it was created; the graphics context is always
                    ' deleted afterwards.
                    modMain.DeleteBrush(tmpBrush)
                End If
                modMain.DeleteGraphics(tmpGraph)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draws a closed curve to a TorreZo image, defined by an array of points.
    ''' </summary>
    ''' <param name="ImageID">Specifies the TorreZo image to draw to.</param>
    ''' <param name="arPoints">Specifies the points of curve.</param>
    ''' <param name="PenColor">Specifies the color of the Pen that draws the curve.</param>
    ''' <param name="PenWidth">Specifies the width of the Pen that draws the curve.</param>
    ''' <param name="AntiAlias">Specifies if anti-aliasing is applied.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawClosedCurve(ByVal ImageID As Int32, ByVal arPoints() As Point, ByVal PenWidth As Int32, ByVal PenColor As Drawing.Color, ByVal AntiAlias As Boolean) As TorreZoStatus

        If ImageID Then
            Dim i As Int32, c As Int32, tmpGraph As IntPtr, tmpPen As IntPtr
            Dim ubPoly As Int32
            ' arPoints must hold at least one point, because pathPoints(0) is passed below.
            ubPoly = arPoints.Length
            Dim pathPoints() As Point
            ReDim pathPoints(ubPoly - 1)
            c = 0
            For i = LBound(arPoints) To (UBound(arPoints))
                pathPoints(c).X = arPoints(i).X
                pathPoints(c).Y = arPoints(i).Y
                c += 1
            Next i
            m_Stat = modMain.GetImageGraphicsContext(ImageID, tmpGraph, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                modMain.SetSmoothingMode(tmpGraph, IIf(AntiAlias, Drawing2D.SmoothingMode.AntiAlias, Drawing2D.SmoothingMode.None))
                m_Stat = modMain.CreatePen1(PenColor, PenWidth, 2, tmpPen)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = modMain.DrawClosedCurveI(tmpGraph, tmpPen, pathPoints(0), ubPoly)
                    modMain.DeletePen(tmpPen)
                End If
                modMain.DeleteGraphics(tmpGraph)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Draws an outline of a polygon defined by an array of points.</summary>
    ''' <param name="ImageID">Specifies the TorreZo image to draw to.</param>
    ''' <param name="arPoints">Specifies the points of curve.</param>
    ''' <param name="PenColor">Specifies the color of the Pen that draws the curve.</param>
    ''' <param name="PenWidth">Specifies the width of the Pen that draws the curve.</param>
    ''' <param name="AntiAlias">Specifies if anti-aliasing is applied.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawPolygon(ByVal ImageID As Int32, ByVal arPoints() As Point, ByVal PenWidth As Int32, ByVal PenColor As Drawing.Color, ByVal AntiAlias As Boolean) As TorreZoStatus

        If ImageID Then
            Dim i As Int32, c As Int32, tmpGraph As IntPtr, tmpPen As IntPtr
            Dim ubPoly As Int32
            ' arPoints must hold at least one point, because pathPoints(0) is passed below.
            ubPoly = arPoints.Length
            Dim pathPoints() As Point
            ReDim pathPoints(ubPoly - 1)
            c = 0
            For i = LBound(arPoints) To (UBound(arPoints))
                pathPoints(c).X = arPoints(i).X
                pathPoints(c).Y = arPoints(i).Y
                c += 1
            Next i
            m_Stat = modMain.GetImageGraphicsContext(ImageID, tmpGraph, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                modMain.SetSmoothingMode(tmpGraph, IIf(AntiAlias, Drawing2D.SmoothingMode.AntiAlias, Drawing2D.SmoothingMode.None))
                m_Stat = modMain.CreatePen1(PenColor, PenWidth, 2, tmpPen)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = modMain.DrawPolygonI(tmpGraph, tmpPen, pathPoints(0), ubPoly)
                    modMain.DeletePen(tmpPen)
                End If
                modMain.DeleteGraphics(tmpGraph)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draws the outline of an ellipse to a TorreZo image.
    ''' </summary>
    ''' <param name="ImageID">Specifies the TorreZo image to draw to.</param>
    ''' <param name="DstLeft">Specifies the left position of the ellipse.</param>
    ''' <param name="DstTop">Specifies the top position of the ellipse.</param>
    ''' <param name="Width">Specifies the width of the ellipse.</param>
    ''' <param name="Height">Specifies the height of the ellipse.</param>
    ''' <param name="PenColor">Specifies the color of the Pen that draws the ellipse.</param>
    ''' <param name="PenWidth">Specifies the width of the Pen that draws the ellipse.</param>
    ''' <param name="AntiAlias">Specifies if anti-aliasing is applied.</param>
    ''' <returns>Returns a <c>TorreZoStatus</c> indicating if the method succeeded.</returns>
    Public Function DrawEllipse(ByVal ImageID As Int32, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal Width As Int32, ByVal Height As Int32, ByVal PenColor As Drawing.Color, ByVal PenWidth As Int32, ByVal AntiAlias As Boolean) As TorreZoStatus

        If ImageID Then
            Dim tmpGraph As IntPtr, tmpPen As IntPtr
            m_Stat = modMain.GetImageGraphicsContext(ImageID, tmpGraph, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                modMain.SetSmoothingMode(tmpGraph, IIf(AntiAlias, Drawing2D.SmoothingMode.AntiAlias, Drawing2D.SmoothingMode.None))
                m_Stat = modMain.CreatePen1(PenColor, PenWidth, 2, tmpPen)
                If m_Stat = TorreZoStatus.OK Then
                    ' Unlike DrawCircle, DstLeft and DstTop here are the top-left of the bounding
                    ' rectangle, not the centre.
                    m_Stat = modMain.DrawEllipseI(tmpGraph, tmpPen, DstLeft, DstTop, Width, Height)
                End If
                modMain.DeletePen(tmpPen)
                modMain.DeleteGraphics(tmpGraph)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

End Class
