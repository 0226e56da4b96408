Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Xml.Serialization
Imports TorsaLio.Barcode_Recognition
Imports TorsaLio.TorreZoDocument
Imports TorsaLio.PdfOptimizer
Imports System.Security.Permissions
Imports System.Diagnostics.CodeAnalysis
Imports TorsaLio.Common
Imports TorsaLio.barcode.writer_1d

Partial Public NotInheritable Class GdPictureImaging
    Implements IDisposable

#Region "Members"
#End Region

#Region "Barcode recognition"
#End Region

#Region "Public interface methods"

    ''' <summary>
    ''' Returns the number of barcode found.
    ''' </summary>
    Public Function BarcodePDF417ReaderGetBarcodeCount() As Integer
        resetStatus()
        ' Each reader holds its own results. This count covers only the last PDF417 scan and says
        ' nothing about 1D or DataMatrix scans.
        Return m_BarcodePDF417Reader.GetBarcodeCount()
    End Function

    ''' <summary>
    ''' Returns the confidence of the barcode.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the confidence on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function BarcodePDF417ReaderGetBarcodeConfidence(ByVal BarcodeNo As Integer) As Single
        resetStatus()
        Return m_BarcodePDF417Reader.GetBarcodeConfidence(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the string value of the barcode.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the string value on success. It returns an empty string if the barcode number is out of range.</returns>
    Public Function BarcodePDF417ReaderGetBarcodeValue(ByVal BarcodeNo As Integer) As String
        resetStatus()
        Return m_BarcodePDF417Reader.GetBarcodeValue(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the rows number of the barcode.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the rows number of the barcode on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function BarcodePDF417ReaderGetBarcodeRows(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodePDF417Reader.GetBarcodeRows(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the columns number of the barcode.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the columns number of the barcode on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function BarcodePDF417ReaderGetBarcodeColumns(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodePDF417Reader.GetBarcodeColumns(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the x-coordinate of the pattern point X1.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the x-coordinate of the pattern point X1 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function BarcodePDF417ReaderGetBarcodeX1(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodePDF417Reader.GetBarcodeX1(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the y-coordinate of the pattern point X1.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the y-coordinate of the pattern point X1 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function BarcodePDF417ReaderGetBarcodeY1(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodePDF417Reader.GetBarcodeY1(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the x-coordinate of the pattern point X2.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the x-coordinate of the pattern point X2 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function BarcodePDF417ReaderGetBarcodeX2(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodePDF417Reader.GetBarcodeX2(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the y-coordinate of the pattern point X2.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the y-coordinate of the pattern point X2 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function BarcodePDF417ReaderGetBarcodeY2(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodePDF417Reader.GetBarcodeY2(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the x-coordinate of the pattern point X3.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the x-coordinate of the pattern point X3 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function BarcodePDF417ReaderGetBarcodeX3(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodePDF417Reader.GetBarcodeX3(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the y-coordinate of the pattern point X3.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the y-coordinate of the pattern point X3 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function BarcodePDF417ReaderGetBarcodeY3(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodePDF417Reader.GetBarcodeY3(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the x-coordinate of the pattern point X4.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the x-coordinate of the pattern point X4 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function BarcodePDF417ReaderGetBarcodeX4(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodePDF417Reader.GetBarcodeX4(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the y-coordinate of the pattern point X4.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the y-coordinate of the pattern point X4 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function BarcodePDF417ReaderGetBarcodeY4(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodePDF417Reader.GetBarcodeY4(BarcodeNo)
    End Function

    ''' <summary>
    ''' Clears the scanner object.
    ''' </summary>
    Public Sub BarcodePDF417ReaderClear()
        ' The status is not reset here, so the last status survives a clear.
        m_BarcodePDF417Reader.ClearScanner()
    End Sub

    Public Function BarcodeDataMatrixReaderDoScan(ByVal ImageID As Integer) As TorreZoStatus
        resetStatus()
        ' The default is automatic scan mode with one expected barcode.
        Return BarcodeDataMatrixReaderDoScan(ImageID, BarcodeDataMatrixReaderScanMode.BarcodeDataMatrixReaderScanModeAuto)
    End Function

    Public Function BarcodeDataMatrixReaderDoScan(ByVal ImageID As Integer, ByVal ScanMode As BarcodeDataMatrixReaderScanMode) As TorreZoStatus
        resetStatus()
        Return BarcodeDataMatrixReaderDoScan(ImageID, ScanMode, 1)
    End Function

    Public Function BarcodeDataMatrixReaderDoScan(ByVal ImageID As Integer, ByVal ScanMode As BarcodeDataMatrixReaderScanMode, ExpectedCount As Integer) As TorreZoStatus
        resetStatus()
        ' The filter must be computed for this image before the read uses it. Otherwise the
        ' previous image's region would apply.
        SetRectFilter(ImageID)
        ' The reader keeps the results of this scan. The getters below read them until the next
        ' scan or until the reader is cleared.
        m_Stat = m_BarcodeDMReader.ReadBarcodes(ImageID, m_RectFilter, ScanMode, False, False, ExpectedCount)
        Return m_Stat
    End Function

    Public Function BarcodeDataMatrixReaderGetBarcodeCount() As Integer
        resetStatus()
        ' This count reflects only the last DataMatrix scan since the reader was last cleared.
        Return m_BarcodeDMReader.GetBarcodeCount()
    End Function

    Public Function BarcodeDataMatrixReaderGetBarcodeValue(ByVal BarcodeNo As Integer) As String
        resetStatus()
        Return m_BarcodeDMReader.GetBarcodeValue(BarcodeNo)
    End Function

    Public Function BarcodeDataMatrixReaderGetBarcodeRows(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodeDMReader.GetBarcodeRows(BarcodeNo)
    End Function

    Public Function BarcodeDataMatrixReaderGetBarcodeColumns(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodeDMReader.GetBarcodeColumns(BarcodeNo)
    End Function

    Public Function BarcodeDataMatrixReaderGetBarcodeX1(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodeDMReader.GetBarcodeX1(BarcodeNo)
    End Function

    Public Function BarcodeDataMatrixReaderGetBarcodeY1(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodeDMReader.GetBarcodeY1(BarcodeNo)
    End Function

    Public Function BarcodeDataMatrixReaderGetBarcodeX2(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodeDMReader.GetBarcodeX2(BarcodeNo)
    End Function

    Public Function BarcodeDataMatrixReaderGetBarcodeY2(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodeDMReader.GetBarcodeY2(BarcodeNo)
    End Function

    Public Function BarcodeDataMatrixReaderGetBarcodeX3(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodeDMReader.GetBarcodeX3(BarcodeNo)
    End Function

    Public Function BarcodeDataMatrixReaderGetBarcodeY3(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodeDMReader.GetBarcodeY3(BarcodeNo)
    End Function

    Public Function BarcodeDataMatrixReaderGetBarcodeX4(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodeDMReader.GetBarcodeX4(BarcodeNo)
    End Function

    Public Function BarcodeDataMatrixReaderGetBarcodeY4(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_BarcodeDMReader.GetBarcodeY4(BarcodeNo)
    End Function

    Public Sub BarcodeDataMatrixReaderClear()
        ' The status is not reset here, so the last status survives a clear.
        m_BarcodeDMReader.ClearScanner()
    End Sub

    ''' <summary>
    ''' Performs barcode auto-scanning.
    ''' </summary>
    ''' <param name="ImageID">Identifies an image loaded in the TorreZoManager.</param>
    Public Function Barcode1DReaderDoScan(ByVal ImageID As Integer) As TorreZoStatus
        resetStatus()
        Return Barcode1DReaderDoScan(ImageID, Barcode1DReaderScanMode.Barcode1DReaderScanModeAutoDetect)
    End Function

    ''' <summary>
    ''' Performs barcode auto-scanning.
    ''' </summary>
    ''' <param name="ImageID">Identifies an image loaded in the TorreZoManager.</param>
    ''' <param name="ScanMode">Specifies the scan mode.</param>
    Public Function Barcode1DReaderDoScan(ByVal ImageID As Integer, ByVal ScanMode As Barcode1DReaderScanMode) As TorreZoStatus
        resetStatus()
        ' The default is barcode type None, corrupted results not returned, and one expected
        ' barcode.
        Return Barcode1DReaderDoScan(ImageID, ScanMode, Barcode1DReaderType.Barcode1DReaderNone, False, 1)
    End Function

    Public Function Barcode1DReaderDoScan(ByVal ImageID As Integer, ByVal ScanMode As Barcode1DReaderScanMode, ByVal BarcodeType As Barcode1DReaderType, ByVal ReturnCorrupted As Boolean, ExpectedCount As Integer) As TorreZoStatus
        resetStatus()
        ' The filter is set for this image before the read, as with the DataMatrix reader.
        SetRectFilter(ImageID)
        ' The result becomes both the returned status and the stored last status.
        m_Stat = m_Barcode1DReader.ReadBarcodes(ImageID, m_RectFilter, ScanMode, False, BarcodeType, ReturnCorrupted, False, 0, ExpectedCount)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Returns the number of barcode found.
    ''' </summary>
    Public Function Barcode1DReaderGetBarcodeCount() As Integer
        resetStatus()
        ' This count reflects only the last 1D scan since the reader was last cleared.
        Return m_Barcode1DReader.GetBarcodeCount()
    End Function

    ''' <summary>
    ''' Returns the barcode type.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    Public Function Barcode1DReaderGetBarcodeType(ByVal BarcodeNo As Integer) As Barcode1DReaderType
        resetStatus()
        Return m_Barcode1DReader.GetBarcodeType(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the string value of the barcode.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the string value on success. It returns an empty string if the barcode number is out of range</returns>
    Public Function Barcode1DReaderGetBarcodeValue(ByVal BarcodeNo As Integer) As String
        resetStatus()
        Return m_Barcode1DReader.GetBarcodeValue(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the skew angle of the detected barcode.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    Public Function Barcode1DReaderGetBarcodeSkewAngle(ByVal BarcodeNo As Integer) As Double
        resetStatus()
        Return m_Barcode1DReader.GetBarcodeSkewAngle(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns if a checksum character has been read in the detected barcode.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    Public Function Barcode1DReaderBarcodeHasChecksum(ByVal BarcodeNo As Integer) As Boolean
        resetStatus()
        Return m_Barcode1DReader.HasCheckSum(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the x-coordinate of the pattern point X1.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the x-coordinate of the pattern point X1 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function Barcode1DReaderGetBarcodeX1(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_Barcode1DReader.GetBarcodeX1(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the y-coordinate of the pattern point X1.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the y-coordinate of the pattern point X1 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function Barcode1DReaderGetBarcodeY1(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_Barcode1DReader.GetBarcodeY1(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the x-coordinate of the pattern point X2.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the x-coordinate of the pattern point X2 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function Barcode1DReaderGetBarcodeX2(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_Barcode1DReader.GetBarcodeX2(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the y-coordinate of the pattern point X2.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the y-coordinate of the pattern point X2 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function Barcode1DReaderGetBarcodeY2(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_Barcode1DReader.GetBarcodeY2(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the x-coordinate of the pattern point X3.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the x-coordinate of the pattern point X3 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function Barcode1DReaderGetBarcodeX3(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_Barcode1DReader.GetBarcodeX3(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the y-coordinate of the pattern point X3.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the y-coordinate of the pattern point X3 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function Barcode1DReaderGetBarcodeY3(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_Barcode1DReader.GetBarcodeY3(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the x-coordinate of the pattern point X4.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the x-coordinate of the pattern point X4 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function Barcode1DReaderGetBarcodeX4(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_Barcode1DReader.GetBarcodeX4(BarcodeNo)
    End Function

    ''' <summary>
    ''' Returns the y-coordinate of the pattern point X4.
    ''' </summary>
    ''' <param name="BarcodeNo">The number of the barcode detected.</param>
    ''' <returns>Returns the y-coordinate of the pattern point X4 on success. It returns 0 if the barcode number is out of range.</returns>
    Public Function Barcode1DReaderGetBarcodeY4(ByVal BarcodeNo As Integer) As Integer
        resetStatus()
        Return m_Barcode1DReader.GetBarcodeY4(BarcodeNo)
    End Function

    ''' <summary>
    ''' Clears the scanner object.
    ''' </summary>
    Public Sub Barcode1DReaderClear()
        ' The status is not reset here, so the last status survives a clear.
        m_Barcode1DReader.ClearScanner()
    End Sub

    Public Function DrawGdPictureImageTransparency(ByVal SrcImage As Integer, ByVal DstImage As Integer, ByVal Transparency As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal DstWidth As Integer, ByVal DstHeight As Integer, ByVal InterpolationMode As Drawing2D.InterpolationMode) As TorreZoStatus
        resetStatus()

        Dim cloneImage As Integer
        Dim iHeight As Integer
        Dim iWidth As Integer

        ' And does not short-circuit, so both images are always checked. Either being invalid
        ' returns InvalidParameter.
        If TorreZoBitmapManager.IsValidGdPictureImage(SrcImage) And TorreZoBitmapManager.IsValidGdPictureImage(DstImage) Then
            m_Stat = TorreZoBitmapManager.GetHeight(SrcImage, iHeight)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = TorreZoBitmapManager.GetWidth(SrcImage, iWidth)
                If m_Stat = TorreZoStatus.OK Then
                    ' Transparency is applied to a 32-bit premultiplied clone, so the caller's
                    ' source image is never altered.
                    cloneImage = CreateClonedGdPictureImage32BppPARGB(SrcImage)
                    If m_Stat = TorreZoStatus.OK Then
                        ' The value is passed negated.
                        m_Stat = SetTransparency(cloneImage, -Transparency)
                        If m_Stat = TorreZoStatus.OK Then
                            ' The whole source, at the size read above, is scaled into the
                            ' destination rectangle.
                            m_Stat = TorreZoBitmapManager.DrawImageRect(DstImage, cloneImage, DstLeft, DstTop, DstWidth, DstHeight, 0, 0, iWidth, iHeight, InterpolationMode)
                        End If
                        ' The clone is released on this path whether or not the transparency step
                        ' or the draw succeeded.
                        ReleaseGdPictureImage(cloneImage)
                    End If
                End If
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    Public Function DrawGdPictureImageTransparencyColor(ByVal SrcImage As Integer, ByVal DstImage As Integer, ByVal TransparentColor As Color, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal DstWidth As Integer, ByVal DstHeight As Integer, ByVal InterpolationMode As Drawing2D.InterpolationMode) As TorreZoStatus
        resetStatus()

        ' This overload passes a threshold of 100 to the full overload.
        Return DrawGdPictureImageTransparencyColor(SrcImage, DstImage, TransparentColor, 100.0F, DstLeft, DstTop, DstWidth, DstHeight, InterpolationMode)
    End Function

    Public Function DrawGdPictureImageTransparencyColor(ByVal SrcImage As Integer, ByVal DstImage As Integer, ByVal TransparentColor As Color, ByVal Threshold As Single, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal DstWidth As Integer, ByVal DstHeight As Integer, ByVal InterpolationMode As Drawing2D.InterpolationMode) As TorreZoStatus
        resetStatus()

        Dim cloneImage As Integer
        Dim iHeight As Integer
        Dim iWidth As Integer

        If TorreZoBitmapManager.IsValidGdPictureImage(SrcImage) And TorreZoBitmapManager.IsValidGdPictureImage(DstImage) Then
            m_Stat = TorreZoBitmapManager.GetHeight(SrcImage, iHeight)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = TorreZoBitmapManager.GetWidth(SrcImage, iWidth)
                If m_Stat = TorreZoStatus.OK Then
                    cloneImage = CreateClonedGdPictureImage32BppPARGB(SrcImage)
                    If m_Stat = TorreZoStatus.OK Then
                        ' The colour key is applied to the clone, so the caller's source image is
                        ' never altered.
                        m_Stat = SetTransparencyColor(cloneImage, TransparentColor, Threshold)
                        If m_Stat = TorreZoStatus.OK Then
                            m_Stat = TorreZoBitmapManager.DrawImageRect(DstImage, cloneImage, DstLeft, DstTop, DstWidth, DstHeight, 0, 0, iWidth, iHeight, InterpolationMode)
                        End If
                        ' The clone is released whether or not the colour key or the draw
                        ' succeeded.
                        ReleaseGdPictureImage(cloneImage)
                    End If
                End If
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    Public Function DrawGdPictureImageClipped(ByVal SrcImage As Integer, ByVal DstImage As Integer, ByVal arPoints() As Point) As TorreZoStatus
        resetStatus()

        Dim count As Integer
        Dim i As Integer, k As Integer
        Dim iWidth As Integer, iHeight As Integer
        Dim graphicsDst As IntPtr, pathDst As IntPtr
        Dim regionDst As IntPtr
        Dim arPts() As Point

        If TorreZoBitmapManager.IsValidGdPictureImage(SrcImage) And TorreZoBitmapManager.IsValidGdPictureImage(DstImage) Then

            ' k is the number of points, whatever the array's bounds. Three points are the minimum
            ' for a polygon, so fewer returns InvalidParameter.
            k = UBound(arPoints) - LBound(arPoints) + 1
            If k > 2 Then
                ' The points are copied into a zero-based array so that arPts(0) and k describe
                ' one contiguous run of points for the path call.
                ReDim arPts(k - 1)
                count = 0
                For i = LBound(arPoints) To UBound(arPoints)
                    arPts(count).X = arPoints(i).X
                    arPts(count).Y = arPoints(i).Y
                    count = count + 1
                Next

                m_Stat = TorreZoBitmapManager.GetImageGraphicsContext(DstImage, graphicsDst, PixelFormat.Undefined, False)
                If m_Stat = TorreZoStatus.OK Then

                    ' No interpolation parameter exists here, so InterpolationMode names the enum
                    ' type and the default mode is always used.
                    m_Stat = TorreZoBitmapManager.SetInterpolationMode(graphicsDst, InterpolationMode.Default)
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = TorreZoBitmapManager.CreatePath(0, pathDst)
                        If m_Stat = TorreZoStatus.OK Then
                            m_Stat = TorreZoBitmapManager.AddPathPolygonI(pathDst, arPts(0), k)
                            If m_Stat = TorreZoStatus.OK Then
                                m_Stat = TorreZoBitmapManager.CreateRegionPath(pathDst, regionDst)
                                If m_Stat = TorreZoStatus.OK Then
                                    ' The polygon is intersected with any existing clip on the
                                    ' destination context. Drawing outside that intersection is
                                    ' suppressed.
                                    m_Stat = TorreZoBitmapManager.SetClipRegion(graphicsDst, regionDst, CombineMode.Intersect)
                                    If m_Stat = TorreZoStatus.OK Then
                                        ' These two statuses are not checked. m_Stat takes the
                                        ' draw result, which is the status returned.
                                        TorreZoBitmapManager.GetWidth(SrcImage, iWidth)
                                        TorreZoBitmapManager.GetHeight(SrcImage, iHeight)
                                        ' The source is drawn at its own size with its top-left
                                        ' corner at the destination origin. The polygon points are
                                        ' therefore destination pixel coordinates.
                                        m_Stat = TorreZoBitmapManager.DrawImageRectI(graphicsDst, SrcImage, 0, 0, iWidth, iHeight)
                                    End If
                                    ' Each object is deleted only if it was created. The region
                                    ' goes first, then the path, then the graphics context, so
                                    ' every failure path still releases what exists.
                                    TorreZoBitmapManager.DeleteRegion(regionDst)
                                End If
                            End If
                            TorreZoBitmapManager.DeletePath(pathDst)
                        End If
                    End If
                    TorreZoBitmapManager.DeleteGraphics(graphicsDst)
                End If
            Else
                m_Stat = TorreZoStatus.InvalidParameter
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    Public Function DrawGdPictureImage(ByVal SrcImage As Integer, ByVal DstImage As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal DstWidth As Integer, ByVal DstHeight As Integer, ByVal InterpolationMode As Drawing2D.InterpolationMode) As TorreZoStatus
        resetStatus()

        Dim iHeight As Integer
        Dim iWidth As Integer

        If TorreZoBitmapManager.IsValidGdPictureImage(SrcImage) And TorreZoBitmapManager.IsValidGdPictureImage(DstImage) Then
            m_Stat = TorreZoBitmapManager.GetHeight(SrcImage, iHeight)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = TorreZoBitmapManager.GetWidth(SrcImage, iWidth)
                If m_Stat = TorreZoStatus.OK Then
                    ' The whole source rectangle, from 0,0 at its full size, is scaled into the
                    ' destination rectangle.
                    m_Stat = DrawGdPictureImageRect(SrcImage, DstImage, DstLeft, DstTop, DstWidth, DstHeight, 0, 0, iWidth, iHeight, InterpolationMode)
                End If
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' The images are not validated here. Arguments pass straight through, destination image first.
    ''' </summary>
    Public Function DrawGdPictureImageRect(ByVal SrcImage As Integer, ByVal DstImage As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal DstWidth As Integer, ByVal DstHeight As Integer, ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal SrcWidth As Integer, ByVal SrcHeight As Integer, ByVal InterpolationMode As InterpolationMode) As TorreZoStatus
        resetStatus()

        m_Stat = TorreZoBitmapManager.DrawImageRect(DstImage, SrcImage, DstLeft, DstTop, DstWidth, DstHeight, SrcLeft, SrcTop, SrcWidth, SrcHeight, InterpolationMode)

        Return m_Stat
    End Function

    Public Function DrawGdPictureImageOP(ByVal SrcImage As Integer, ByVal DstImage As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal DstWidth As Integer, ByVal DstHeight As Integer, ByVal Op As Operators, ByVal InterpolationMode As Drawing2D.InterpolationMode) As TorreZoStatus
        resetStatus()

        Dim iHeight As Integer
        Dim iWidth As Integer

        If TorreZoBitmapManager.IsValidGdPictureImage(SrcImage) And TorreZoBitmapManager.IsValidGdPictureImage(DstImage) Then
            m_Stat = TorreZoBitmapManager.GetHeight(SrcImage, iHeight)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = TorreZoBitmapManager.GetWidth(SrcImage, iWidth)
                If m_Stat = TorreZoStatus.OK Then
                    ' The whole source rectangle is combined, as DrawTorreZoImageOPRect does for
                    ' a source rectangle.
                    m_Stat = DrawGdPictureImageOPRect(SrcImage, DstImage, DstLeft, DstTop, DstWidth, DstHeight, 0, 0, iWidth, iHeight, Op, InterpolationMode)
                End If
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    Public Function DrawGdPictureImageOPRect(ByVal SrcImage As Integer, ByVal DstImage As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal DstWidth As Integer, ByVal DstHeight As Integer, ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal SrcWidth As Integer, ByVal SrcHeight As Integer, ByVal Op As Operators, ByVal InterpolationMode As Drawing2D.InterpolationMode) As TorreZoStatus
        resetStatus()

        Dim Index As Integer
        Dim iTmpImage As Integer
        Dim iDstHeight As Integer, iDstWidth As Integer
        Dim iSrcHeight As Integer, iSrcWidth As Integer
        Dim rc As RECT
        Dim SrcBuf(0) As Byte, DstBuf(0) As Byte
        Dim ResAdd As Integer, ResSub As Integer
        Dim Empty As IntPtr

        If TorreZoBitmapManager.IsValidGdPictureImage(SrcImage) And TorreZoBitmapManager.IsValidGdPictureImage(DstImage) Then
            TorreZoBitmapManager.GetHeight(SrcImage, iSrcHeight)
            TorreZoBitmapManager.GetWidth(SrcImage, iSrcWidth)
            TorreZoBitmapManager.GetHeight(DstImage, iDstHeight)
            TorreZoBitmapManager.GetWidth(DstImage, iDstWidth)

            ' A rectangle that runs past the right edge of the destination gets width -1, so the
            ' check below rejects it. With an image 120 wide, DstLeft 50 and DstWidth 100 give 150
            ' > 120, and the call returns InvalidParameter.
            If (DstWidth + DstLeft) > iDstWidth Then DstWidth = -1
            If (DstHeight + DstTop) > iDstHeight Then DstHeight = -1
            ' The source rectangle is bounded the same way. Zero or negative sizes also fail the
            ' positive-size check below, so nothing is allocated or drawn for them.
            If (SrcWidth + SrcLeft) > iSrcWidth Then SrcWidth = -1
            If (SrcHeight + SrcTop) > iSrcHeight Then SrcHeight = -1

            ' All four sizes must be positive. Otherwise the function returns InvalidParameter and
            ' leaves the destination untouched.
            If DstWidth > 0 And DstHeight > 0 And SrcHeight > 0 And SrcWidth > 0 Then
                ' The temporary image is exactly DstWidth by DstHeight at 32 bits per pixel.
                ' Scaling the source into it makes both byte buffers the same size and layout, so
                ' the loops below can pair bytes by index.
                m_Stat = TorreZoBitmapManager.CreateBitmapFromScan0(DstWidth, DstHeight, 0, PixelFormat.Format32bppPArgb, Empty, iTmpImage, False)
                If m_Stat = TorreZoStatus.OK Then

                    ' This scales the source rectangle to the destination size before any operator
                    ' runs. The operators therefore combine pixels at destination resolution, not
                    ' source resolution.
                    m_Stat = TorreZoBitmapManager.DrawImageRect(iTmpImage, SrcImage, 0, 0, DstWidth, DstHeight, SrcLeft, SrcTop, SrcWidth, SrcHeight, InterpolationMode)
                    If m_Stat = TorreZoStatus.OK Then

                        rc.Top = 0
                        rc.LeftRect = 0
                        rc.Bottom = DstHeight
                        rc.RightRect = DstWidth
                        ' The rectangle covers the whole temporary image. The source bytes come
                        ' from a premultiplied-alpha bitmap.
                        m_Stat = m_Filters.PixelArrayARGB32B(iTmpImage, SrcBuf, rc, True)

                        If m_Stat = TorreZoStatus.OK Then
                            ' The same rectangle is reused with only its origin moved. The
                            ' destination read and the write-back below cover the same area as the
                            ' source buffer.
                            rc.Top = DstTop
                            rc.LeftRect = DstLeft
                            m_Stat = m_Filters.PixelArrayARGB32B(DstImage, DstBuf, rc, True)
                            If m_Stat = TorreZoStatus.OK Then
                                ' An Op value not listed here leaves DstBuf as read, so the
                                ' write-back stores the destination area unchanged.
                                Select Case Op
                                    Case Operators.OperatorAnd
                                        ' Each pass handles one pixel of four bytes, and the alpha
                                        ' byte is combined like the colour bytes. A 10 by 5 area
                                        ' gives 200 bytes and Index values 0, 4, ..., 196.
                                        For Index = 0 To DstHeight * DstWidth * 4 - 1 Step 4
                                            DstBuf(Index) = DstBuf(Index) And SrcBuf(Index)
                                            DstBuf(Index + 1) = DstBuf(Index + 1) And SrcBuf(Index + 1)
                                            DstBuf(Index + 2) = DstBuf(Index + 2) And SrcBuf(Index + 2)
                                            DstBuf(Index + 3) = DstBuf(Index + 3) And SrcBuf(Index + 3)
                                        Next
                                    Case Operators.OperatorOr
                                        For Index = 0 To DstHeight * DstWidth * 4 - 1 Step 4
                                            DstBuf(Index) = DstBuf(Index) Or SrcBuf(Index)
                                            DstBuf(Index + 1) = DstBuf(Index + 1) Or SrcBuf(Index + 1)
                                            DstBuf(Index + 2) = DstBuf(Index + 2) Or SrcBuf(Index + 2)
                                            DstBuf(Index + 3) = DstBuf(Index + 3) Or SrcBuf(Index + 3)
                                        Next
                                    Case Operators.OperatorXor
                                        For Index = 0 To DstHeight * DstWidth * 4 - 1 Step 4
                                            DstBuf(Index) = DstBuf(Index) Xor SrcBuf(Index)
                                            DstBuf(Index + 1) = DstBuf(Index + 1) Xor SrcBuf(Index + 1)
                                            DstBuf(Index + 2) = DstBuf(Index + 2) Xor SrcBuf(Index + 2)
                                            DstBuf(Index + 3) = DstBuf(Index + 3) Xor SrcBuf(Index + 3)
                                        Next
                                    Case Operators.OperatorMin
                                        For Index = 0 To DstHeight * DstWidth * 4 - 1 Step 4
                                            DstBuf(Index) = Math.Min(DstBuf(Index), SrcBuf(Index))
                                            DstBuf(Index + 1) = Math.Min(DstBuf(Index + 1), SrcBuf(Index + 1))
                                            DstBuf(Index + 2) = Math.Min(DstBuf(Index + 2), SrcBuf(Index + 2))
                                            DstBuf(Index + 3) = Math.Min(DstBuf(Index + 3), SrcBuf(Index + 3))
                                        Next
                                    Case Operators.OperatorMax
                                        For Index = 0 To DstHeight * DstWidth * 4 - 1 Step 4
                                            DstBuf(Index) = Math.Max(DstBuf(Index), SrcBuf(Index))
                                            DstBuf(Index + 1) = Math.Max(DstBuf(Index + 1), SrcBuf(Index + 1))
                                            DstBuf(Index + 2) = Math.Max(DstBuf(Index + 2), SrcBuf(Index + 2))
                                            DstBuf(Index + 3) = Math.Max(DstBuf(Index + 3), SrcBuf(Index + 3))
                                        Next
                                    Case Operators.OperatorAbs
                                        For Index = 0 To DstHeight * DstWidth * 4 - 1 Step 4
                                            ' The byte is widened to Integer so the difference can
                                            ' go negative before Abs. For example, 10 and 200 give
                                            ' 190.
                                            DstBuf(Index) = CByte(Math.Abs(CInt(DstBuf(Index)) - SrcBuf(Index)))
                                            DstBuf(Index + 1) = CByte(Math.Abs(CInt(DstBuf(Index + 1)) - SrcBuf(Index + 1)))
                                            DstBuf(Index + 2) = CByte(Math.Abs(CInt(DstBuf(Index + 2)) - SrcBuf(Index + 2)))
                                            DstBuf(Index + 3) = CByte(Math.Abs(CInt(DstBuf(Index + 3)) - SrcBuf(Index + 3)))
                                        Next
                                    Case Operators.OperatorMultiply
                                        For Index = 0 To DstHeight * DstWidth * 4 - 1 Step 4
                                            ' The / operator divides in floating point and CByte
                                            ' rounds the result, so the value stays within 0 to
                                            ' 255. For example, 128 * 128 / 255 = 64.25 stores 64,
                                            ' and 255 * 255 / 255 stores 255.
                                            DstBuf(Index) = CByte(CInt(DstBuf(Index)) * SrcBuf(Index) / 255)
                                            DstBuf(Index + 1) = CByte(CInt(DstBuf(Index + 1)) * SrcBuf(Index + 1) / 255)
                                            DstBuf(Index + 2) = CByte(CInt(DstBuf(Index + 2)) * SrcBuf(Index + 2) / 255)
                                            DstBuf(Index + 3) = CByte(CInt(DstBuf(Index + 3)) * SrcBuf(Index + 3) / 255)
                                        Next
                                    Case Operators.OperatorDivide
                                        For Index = 0 To DstHeight * DstWidth * 4 - 1 Step 4
                                            ' A zero divisor stores 255 instead of dividing.
                                            ' Otherwise the quotient is rounded: 200 / 3 = 66.67
                                            ' stores 67. It never exceeds 255 because the divisor
                                            ' is at least 1.
                                            If SrcBuf(Index) > 0 Then DstBuf(Index) = CByte(DstBuf(Index) / SrcBuf(Index)) Else DstBuf(Index) = 255
                                            If SrcBuf(Index + 1) > 0 Then DstBuf(Index + 1) = CByte(DstBuf(Index + 1) / SrcBuf(Index + 1)) Else DstBuf(Index + 1) = 255
                                            If SrcBuf(Index + 2) > 0 Then DstBuf(Index + 2) = CByte(DstBuf(Index + 2) / SrcBuf(Index + 2)) Else DstBuf(Index + 2) = 255
                                            If SrcBuf(Index + 3) > 0 Then DstBuf(Index + 3) = CByte(DstBuf(Index + 3) / SrcBuf(Index + 3)) Else DstBuf(Index + 3) = 255
                                        Next
                                    Case Operators.OperatorPlus
                                        For Index = 0 To DstHeight * DstWidth * 4 - 1 Step 4
                                            ' The sum is formed in Integer and clamped at 255: 200
                                            ' + 100 = 300 stores 255.
                                            ResAdd = CInt(DstBuf(Index)) + SrcBuf(Index)
                                            If ResAdd > 255 Then ResAdd = 255
                                            DstBuf(Index) = CByte(ResAdd)
                                            ResAdd = CInt(DstBuf(Index + 1)) + SrcBuf(Index + 1)
                                            If ResAdd > 255 Then ResAdd = 255
                                            DstBuf(Index + 1) = CByte(ResAdd)
                                            ResAdd = CInt(DstBuf(Index + 2)) + SrcBuf(Index + 2)
                                            If ResAdd > 255 Then ResAdd = 255
                                            DstBuf(Index + 2) = CByte(ResAdd)
                                            ResAdd = CInt(DstBuf(Index + 3)) + SrcBuf(Index + 3)
                                            If ResAdd > 255 Then ResAdd = 255
                                            DstBuf(Index + 3) = CByte(ResAdd)
                                        Next
                                    Case Operators.OperatorLess
                                        For Index = 0 To DstHeight * DstWidth * 4 - 1 Step 4
                                            ResSub = CInt(DstBuf(Index)) - SrcBuf(Index)
                                            If ResSub < 0 Then ResSub = 0
                                            DstBuf(Index) = CByte(ResSub)
                                            ResSub = CInt(DstBuf(Index + 1)) - SrcBuf(Index + 1)
                                            If ResSub < 0 Then ResSub = 0
                                            DstBuf(Index + 1) = CByte(ResSub)
                                            ResSub = CInt(DstBuf(Index + 2)) - SrcBuf(Index + 2)
                                            If ResSub < 0 Then ResSub = 0
                                            DstBuf(Index + 2) = CByte(ResSub)
                                            ResSub = CInt(DstBuf(Index + 3)) - SrcBuf(Index + 3)
                                            If ResSub < 0 Then ResSub = 0
                                            DstBuf(Index + 3) = CByte(ResSub)
                                        Next
                                End Select
                                ' The write-back happens only after both reads succeeded, so a
                                ' failed read never writes a partial buffer into the destination.
                                m_Stat = m_Filters.PixelArrayARGB32B(DstImage, DstBuf, rc, False)
                            End If
                        End If
                    End If

                    ' The temporary image is disposed on every path once it was created, including
                    ' when drawing or reading it failed.
                    TorreZoBitmapManager.DisposeImage(iTmpImage)
                End If
            Else
                m_Stat = TorreZoStatus.InvalidParameter
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    Public Function DrawGdPictureImageSkewing(ByVal SrcImage As Integer, ByVal DstImage As Integer, ByVal DstLeft1 As Integer, ByVal DstTop1 As Integer, ByVal DstLeft2 As Integer, ByVal DstTop2 As Integer, ByVal DstLeft3 As Integer, ByVal DstTop3 As Integer, ByVal InterpolationMode As Drawing2D.InterpolationMode, ByVal AntiAlias As Boolean) As TorreZoStatus
        resetStatus()

        Dim arPoints(3) As PointF
        Dim graphicsDst As IntPtr

        If TorreZoBitmapManager.IsValidGdPictureImage(SrcImage) And TorreZoBitmapManager.IsValidGdPictureImage(DstImage) Then
            ' GDI+ maps the source's upper-left, upper-right and lower-left corners to these three
            ' points. The fourth corner is implied, so the image lands as a parallelogram.
            arPoints(0).X = DstLeft1 : arPoints(0).Y = DstTop1
            arPoints(1).X = DstLeft2 : arPoints(1).Y = DstTop2
            arPoints(2).X = DstLeft3 : arPoints(2).Y = DstTop3
            m_Stat = TorreZoBitmapManager.GetImageGraphicsContext(DstImage, graphicsDst, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = TorreZoBitmapManager.SetInterpolationMode(graphicsDst, CInt(InterpolationMode))
                ' The smoothing status is not checked, so a failure here does not stop the draw.
                TorreZoBitmapManager.SetSmoothingMode(graphicsDst, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                If m_Stat = TorreZoStatus.OK Then
                    ' Only three points are passed, matching the three-point form of the draw.
                    m_Stat = TorreZoBitmapManager.DrawImagePoints(graphicsDst, SrcImage, arPoints(0), 3)
                End If
                ' The graphics context is deleted whether or not the mode setting or the draw
                ' succeeded.
                TorreZoBitmapManager.DeleteGraphics(graphicsDst)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

#End Region

End Class
