' Classifies images by matching them against a set of learned templates, each holding a 512-bin
' histogram of black/white 3x3 pixel patterns plus averaged pixel, black-pixel and top-band
' black-pixel counts. Both the teaching path (NewTemplate, then AddImageToTemplate) and the
' matching path (FindCloserTemplate) first run one of the two histogram builders. The builders
' leave their results in the shared fields NativeHistoForms, m_BlackPixelCount and
' m_BlackPixelTopCount, which the caller reads straight afterwards, so a histogram must be built
' immediately before it is used. FindCloserTemplate scores every template, keeps the per-template
' scores and the best score for the GetLast accessors, and returns the winning ID. Templates are
' addressed by a random ID, mapped to array positions by GetTemplateIDX, and can be stored in and
' read back from a binary config file.
Option Explicit On
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
''' <summary>
''' Each histogram build overwrites the shared scratch fields, so build-and-use sequences on one
''' instance must not interleave.
''' </summary>
Friend NotInheritable Class cADR

#Region "private"
    ''' <summary>
    ''' One learned class: HistoForms counts 3x3 patterns by bin index; PixelCount, BlackPixel and
    ''' BlackPixelTop are running means over the ImageCount images added; Tag is a zero-terminated
    ''' code page 1252 label.
    ''' </summary>
    Private Structure Template
        Public ID As Integer
        ''' <summary>
        ''' VBFixedArray gives the sizes that VB file I/O uses for these members, but the arrays
        ''' themselves stay Nothing until Initialize runs.
        ''' </summary>
        <VBFixedArray(511)> Public HistoForms() As Integer
        Public PixelCount As Integer
        Public BlackPixel As Integer
        Public BlackPixelTop As Integer
        Public ImageCount As Integer
        <VBFixedArray(255)> Public Tag() As Byte
        ''' <summary>
        ''' Must be called on every new element before HistoForms or Tag is indexed, because a
        ''' structure's array members start as Nothing; upper bounds 511 and 255 give 512 and 256
        ''' elements.
        ''' </summary>
        Friend Sub Initialize()
            ReDim HistoForms(511)
            ReDim Tag(255)
        End Sub
    End Structure

    ''' <summary>
    ''' Status of the most recent operation, written by the histogram builders and by the public
    ''' methods that return it.
    ''' </summary>
    Private m_Stat As GdPictureStatus
    ''' <summary>
    ''' Lock descriptor reused by both histogram builders; its scan0 is pointed at a freshly pinned
    ''' buffer on every build.
    ''' </summary>
    Private m_bd As modTypes.BitmapData
    ''' <summary>
    ''' Only the first m_TemplateCount elements are in use, and the array is Nothing when there are
    ''' no templates.
    ''' </summary>
    Private m_arTemplates() As Template
    Friend Function GetTemplateCount() As Integer
        Return (m_TemplateCount)
    End Function
    ''' <summary>
    ''' Linear search by ID that returns the zero-based array position, or -1 when the ID is absent;
    ''' with duplicate IDs the first match wins.
    ''' </summary>
    Friend Function GetTemplateIDX(ByVal nTemplateID As Integer) As Integer
        Dim iRet As Integer = -1
        For i As Integer = 0 To m_TemplateCount - 1
            If m_arTemplates(i).ID = nTemplateID Then
                iRet = i
                Exit For
            End If
        Next
        Return iRet
    End Function
    ''' <summary>
    ''' Takes a one-based position: 1 returns the first template's ID, while 0 or anything above the
    ''' count returns -1.
    ''' </summary>
    Friend Function GetTemplateID(ByVal nTemplateIDX As Integer) As Integer
        If (nTemplateIDX <= m_TemplateCount And nTemplateIDX > 0) Then
            Return (m_arTemplates(nTemplateIDX - 1).ID)
        End If
        Return (-1)
    End Function
    ''' <summary>
    ''' Appends a template with a random ID and returns that ID; the new template has ImageCount 0,
    ''' so the first AddImageToTemplate copies values in rather than averaging them.
    ''' </summary>
    Friend Function NewTemplate() As Integer
        m_TemplateCount += 1
        ReDim Preserve m_arTemplates(m_TemplateCount - 1)
        ' Reseeds the generator from the system timer on every call; Rnd's value in [0,1) is then
        ' scaled by 100,000,000 and truncated to form the ID.
        Randomize()
        m_arTemplates(m_TemplateCount - 1).ID = CInt(Int(Rnd(100000000) * 100000000))
        m_arTemplates(m_TemplateCount - 1).Initialize()
        Return (m_arTemplates(m_TemplateCount - 1).ID)
    End Function
    ''' <summary>
    ''' Removes a template by ID while keeping the others in their order, by copying the survivors
    ''' into a temporary array and back into the shrunk m_arTemplates; returns whether the ID was
    ''' found.
    ''' </summary>
    Friend Function DeleteTemplate(ByVal nTemplateID As Integer) As Boolean
        Dim iIDX As Integer = GetTemplateIDX(nTemplateID)
        Dim iNewIDX As Integer
        Dim i As Integer, j As Integer
        If iIDX >= 0 Then
            m_TemplateCount -= 1
            ' When the last template is removed the array is erased instead, leaving m_arTemplates
            ' Nothing, as after NewConfig.
            If m_TemplateCount > 0 Then
                Dim arTempTemplates(m_TemplateCount - 1) As Template
                For i = 0 To m_TemplateCount - 1
                    arTempTemplates(i).Initialize()
                Next i
                iNewIDX = 0
                ' m_TemplateCount is already decremented here, so this loop covers every old
                ' position and skips only the deleted one; deleting position 1 of 3, for example,
                ' copies positions 0 and 2 into 0 and 1.
                For i = 0 To m_TemplateCount
                    If i <> iIDX Then
                        arTempTemplates(iNewIDX).ImageCount = m_arTemplates(i).ImageCount
                        arTempTemplates(iNewIDX).PixelCount = m_arTemplates(i).PixelCount
                        arTempTemplates(iNewIDX).BlackPixel = m_arTemplates(i).BlackPixel
                        arTempTemplates(iNewIDX).BlackPixelTop = m_arTemplates(i).BlackPixelTop
                        arTempTemplates(iNewIDX).ID = m_arTemplates(i).ID
                        arTempTemplates(iNewIDX).Tag = m_arTemplates(i).Tag
                        For j = 0 To 511
                            arTempTemplates(iNewIDX).HistoForms(j) = m_arTemplates(i).HistoForms(j)
                        Next j
                        iNewIDX += 1
                    End If
                Next i
                ' Preserve keeps the remaining elements allocated, so their HistoForms arrays
                ' exist for the element-by-element copy back below.
                ReDim Preserve m_arTemplates(m_TemplateCount - 1)
                For i = 0 To m_TemplateCount - 1
                    m_arTemplates(i).ImageCount = arTempTemplates(i).ImageCount
                    m_arTemplates(i).PixelCount = arTempTemplates(i).PixelCount
                    m_arTemplates(i).ID = arTempTemplates(i).ID
                    m_arTemplates(i).Tag = arTempTemplates(i).Tag
                    m_arTemplates(i).BlackPixel = arTempTemplates(i).BlackPixel
                    m_arTemplates(i).BlackPixelTop = arTempTemplates(i).BlackPixelTop
                    For j = 0 To 511
                        m_arTemplates(i).HistoForms(j) = arTempTemplates(i).HistoForms(j)
                    Next j
                Next i
            Else
                Erase m_arTemplates
            End If
        End If
        Return (iIDX >= 0)
    End Function
    ''' <summary>
    ''' Builds the histogram of nImage and folds it into the template as a running mean. It returns
    ''' TemplateNotFound for an unknown ID, InvalidParameter for a zero handle, or the builder's
    ''' failing status; in each of these cases the template is left unchanged.
    ''' </summary>
    Friend Function AddImageToTemplate(ByVal nTemplateID As Integer, ByVal nImage As Integer) As GdPictureStatus
        Dim iIDX As Integer = GetTemplateIDX(nTemplateID)
        Dim i As Integer, iHeight As Integer, iWidth As Integer
        If iIDX >= 0 Then
            If nImage <> 0 Then
                GdPictureBitmapManager.GetWidth(nImage, iWidth)
                GdPictureBitmapManager.GetHeight(nImage, iHeight)
                ' One-bit images are tested for exact opaque black and all other depths against a
                ' per-channel threshold; both builders fill the same shared fields read below.
                If GdPictureBitmapManager.BitDepthFromGdPictureImage(nImage) = 1 Then
                    m_Stat = Get3x3xHistogrammFrom1BPP(iWidth, iHeight, nImage)
                Else
                    m_Stat = Get3x3xHistogrammFromXBPP(iWidth, iHeight, nImage)
                End If
                If m_Stat = GdPictureStatus.OK Then
                    m_arTemplates(iIDX).ImageCount += 1
                    ' The first image is copied in as it is, which also replaces whatever the
                    ' template held while ImageCount was 0.
                    If m_arTemplates(iIDX).ImageCount = 1 Then
                        m_arTemplates(iIDX).PixelCount = iWidth * iHeight
                        m_arTemplates(iIDX).BlackPixel = m_BlackPixelCount
                        m_arTemplates(iIDX).BlackPixelTop = m_BlackPixelTopCount
                        For i = 0 To 511
                            m_arTemplates(iIDX).HistoForms(i) = NativeHistoForms(i)
                        Next i
                    Else
                        ' Running mean new = (old*(n-1)+x)/n, computed in Long so the product
                        ' cannot overflow and then rounded by CInt; for example, old 1100 with n=3
                        ' and x=1300 gives 3500/3 = 1166.67, stored as 1167.
                        m_arTemplates(iIDX).PixelCount = CInt(((CLng(m_arTemplates(iIDX).PixelCount) * (m_arTemplates(iIDX).ImageCount - 1)) + (CLng(iWidth) * iHeight)) / m_arTemplates(iIDX).ImageCount)
                        m_arTemplates(iIDX).BlackPixel = CInt(((CLng(m_arTemplates(iIDX).BlackPixel) * (m_arTemplates(iIDX).ImageCount - 1)) + m_BlackPixelCount) / m_arTemplates(iIDX).ImageCount)
                        m_arTemplates(iIDX).BlackPixelTop = CInt(((CLng(m_arTemplates(iIDX).BlackPixelTop) * (m_arTemplates(iIDX).ImageCount - 1)) + m_BlackPixelTopCount) / m_arTemplates(iIDX).ImageCount)
                        For i = 0 To 511
                            ' Histogram bins are averaged the same way, so a template's bins hold
                            ' the mean block count per image, rounded at each image added.
                            m_arTemplates(iIDX).HistoForms(i) = CInt(((CLng(m_arTemplates(iIDX).HistoForms(i)) * (m_arTemplates(iIDX).ImageCount - 1)) + NativeHistoForms(i)) / m_arTemplates(iIDX).ImageCount)
                        Next i
                    End If
                End If
            Else
                m_Stat = GdPictureStatus.InvalidParameter
            End If
        Else
            m_Stat = GdPictureStatus.TemplateNotFound
        End If
        Return (m_Stat)
    End Function
    ''' <summary>
    ''' Returns 0 for an unknown ID, the same value as for a template that has no images yet.
    ''' </summary>
    Friend Function GetTemplateImageCount(ByVal nTemplateID As Integer) As Integer
        Dim iIDX As Integer = GetTemplateIDX(nTemplateID)
        If iIDX >= 0 Then
            Return (m_arTemplates(iIDX).ImageCount)
        Else
            Return (0)
        End If
    End Function
    ''' <summary>
    ''' Decodes the tag bytes up to the first zero byte using code page 1252; an unknown ID or an
    ''' empty tag gives an empty string.
    ''' </summary>
    Friend Function GetTemplateTag(ByVal nTemplateID As Integer) As String
        Dim sTag As String = ""
        Dim iSize As Integer = 0
        Dim iIDX As Integer = GetTemplateIDX(nTemplateID)
        If iIDX >= 0 Then
            For i As Integer = LBound(m_arTemplates(iIDX).Tag) To UBound(m_arTemplates(iIDX).Tag)
                If m_arTemplates(iIDX).Tag(i) = 0 Then Exit For
                iSize += 1
            Next
            If iSize > 0 Then
                sTag = System.Text.Encoding.GetEncoding(1252).GetString(m_arTemplates(iIDX).Tag, 0, iSize)
            End If
        End If
        Return (sTag)
    End Function
    Friend Function SetTemplateTag(ByVal nTemplateID As Integer, ByVal Tag As String) As Boolean
        Dim iIDX As Integer = -1
        ' Only tags of 1 to 255 characters are stored, which leaves at least one trailing zero in
        ' the 256-byte array; an empty or longer tag returns False and keeps the old tag.
        If Len(Tag) > 0 And Len(Tag) < 256 Then
            iIDX = GetTemplateIDX(nTemplateID)
            If iIDX >= 0 Then
                ' The tag array is replaced by a 256-byte array holding Len(Tag) bytes in code page
                ' 1252, padded with zeros. GetTemplateTag then stops at the first zero.
                Dim arTag(255) As Byte
                System.Text.Encoding.GetEncoding(1252).GetBytes(Tag, 0, Len(Tag), arTag, 0)
                m_arTemplates(iIDX).Tag = arTag
            End If
        End If
        Return (iIDX >= 0)
    End Function
    ''' <summary>
    ''' Builds the histogram of nImage, scores every template and returns the ID with the highest
    ''' score. It returns 0 when the license check fails, nImage is 0, the histogram fails or there
    ''' are no templates.
    ''' </summary>
    Friend Function FindCloserTemplate(ByVal nImage As Integer) As Integer
        If Not CheckLicenseImageProc(True) Then Return 0
        Dim fAreaRatio As Double
        Dim fTopRatio As Double
        Dim i As Integer, iWidth As Integer
        Dim fConfidence As Double
        Dim iRetVal As Integer, iHeight As Integer
        Dim fConf1 As Double, fConf2 As Double, fConfAll As Double
        ' With a zero handle the method returns 0 without touching m_BestConfidence or
        ' m_arConfidences.
        If nImage <> 0 Then
            m_Stat = GdPictureBitmapManager.GetWidth(nImage, iWidth)
            If m_Stat = GdPictureStatus.OK Then
                m_Stat = GdPictureBitmapManager.GetHeight(nImage, iHeight)
                If m_Stat = GdPictureStatus.OK Then
                    If GdPictureBitmapManager.BitDepthFromGdPictureImage(nImage) = 1 Then
                        m_Stat = Get3x3xHistogrammFrom1BPP(iWidth, iHeight, nImage)
                    Else
                        m_Stat = Get3x3xHistogrammFromXBPP(iWidth, iHeight, nImage)
                    End If
                End If
            End If
            If m_Stat = GdPictureStatus.OK Then
                ' Scores are stored by template position for GetlastTemplateConfidence; with no
                ' templates this gives an empty array and the loop below is skipped.
                ReDim m_arConfidences(m_TemplateCount - 1)
                For i = 0 To m_TemplateCount - 1
                    fConf1 = GetHistoConfidence(m_arTemplates(i).ID)
                    ' fConf2 is the smaller pixel count over the larger, as a percentage, so equal
                    ' sizes score 100 and a 500x400 image against a 1000x400 template scores 50.
                    If (iWidth * iHeight) > m_arTemplates(i).PixelCount Then
                        fConf2 = (CDbl(m_arTemplates(i).PixelCount) / CDbl(iWidth * iHeight)) * 100
                    Else
                        fConf2 = (CDbl(iWidth * iHeight) / CDbl(m_arTemplates(i).PixelCount)) * 100
                    End If
                    ' fTopRatio compares total black pixel counts by the same smaller-over-larger
                    ' rule; when both counts are 0 it is taken as 100.
                    If m_BlackPixelCount > m_arTemplates(i).BlackPixel Then
                        fTopRatio = (CDbl(m_arTemplates(i).BlackPixel) / CDbl(m_BlackPixelCount)) * 100
                    ElseIf m_arTemplates(i).BlackPixel Then
                        fTopRatio = (CDbl(m_BlackPixelCount) / CDbl(m_arTemplates(i).BlackPixel)) * 100
                    Else
                        fTopRatio = 100
                    End If
                    ' fAreaRatio applies the same rule to the black counts of the top band.
                    If m_BlackPixelTopCount > m_arTemplates(i).BlackPixelTop Then
                        fAreaRatio = (CDbl(m_arTemplates(i).BlackPixelTop) / CDbl(m_BlackPixelTopCount)) * 100
                    ElseIf m_arTemplates(i).BlackPixelTop Then
                        fAreaRatio = (CDbl(m_BlackPixelTopCount) / CDbl(m_arTemplates(i).BlackPixelTop)) * 100
                    Else
                        fAreaRatio = 100
                    End If
                    If m_OnlyHistogram Then
                        fConfAll = fConf1
                    Else
                        ' The weights sum to 1, so with every part in 0..100 the score also stays
                        ' in 0..100; for example, parts of 80, 90, 70 and 50 give 48 + 13.5 + 9.1
                        ' + 6 = 76.6.
                        fConfAll = 0.6 * fConf1 + 0.15 * fConf2 + 0.13 * fTopRatio + 0.12 * fAreaRatio
                    End If
                    ' The first template is taken without comparison, and later ones replace it
                    ' only with a strictly higher score, so a tie keeps the earlier template.
                    If iRetVal = 0 Then
                        iRetVal = m_arTemplates(i).ID
                        m_BestConfidence = fConfAll
                    Else
                        If fConfAll > m_BestConfidence Then
                            iRetVal = m_arTemplates(i).ID
                            m_BestConfidence = fConfAll
                        End If
                    End If
                    m_arConfidences(i) = fConfAll
                Next i
            Else
                m_BestConfidence = 0
                iRetVal = 0
            End If
        End If
        Return (iRetVal)
    End Function
    ''' <summary>
    ''' Replaces all templates with records read from a binary file. The file starts with an Integer
    ''' count, followed for each template by the ID, 512 histogram Integers, PixelCount, BlackPixel,
    ''' BlackPixelTop, ImageCount and 256 tag bytes, read field by field in that order.
    ''' </summary>
    Friend Function LoadTemplateConfig(ByVal sConfigFilePath As String) As Boolean
        Dim iTemplateCount As Integer = 0, b As Boolean
        ' A missing file, or a count of 0 or less, returns False and leaves the current templates
        ' as they were.
        If File.Exists(sConfigFilePath) Then
            ' File number 1 is fixed, so this must not run while another file is open on that
            ' number, including during SaveTemplateConfig.
            FileOpen(1, sConfigFilePath, OpenMode.Binary, OpenAccess.Read)
            b = True
            Try
            FileGet(1, iTemplateCount)
            If iTemplateCount > 0 Then
                Dim i As Integer, j As Integer, k As Integer
                ' From here the old templates are gone; m_TemplateCount stays 0 until every record
                ' has been read, so a read that throws leaves a count of 0, and the Finally block
                ' still closes the file.
                NewConfig()
                ReDim m_arTemplates(iTemplateCount - 1)
                For j = 0 To iTemplateCount - 1
                    m_arTemplates(j).Initialize()
                Next j
                For j = 0 To iTemplateCount - 1
                    FileGet(1, m_arTemplates(j).ID)
                    For i = LBound(m_arTemplates(j).HistoForms) To UBound(m_arTemplates(j).HistoForms)
                        FileGet(1, m_arTemplates(j).HistoForms(i))
                    Next i
                    FileGet(1, m_arTemplates(j).PixelCount)
                    FileGet(1, m_arTemplates(j).BlackPixel)
                    FileGet(1, m_arTemplates(j).BlackPixelTop)
                    FileGet(1, m_arTemplates(j).ImageCount)
                    For k = LBound(m_arTemplates(j).Tag) To UBound(m_arTemplates(j).Tag)
                        FileGet(1, m_arTemplates(j).Tag(k))
                    Next k
                Next j
                m_TemplateCount = iTemplateCount
            Else
                iTemplateCount = 0
            End If
            Finally
                FileClose(1)
                b = False
            End Try
        End If
        Return (iTemplateCount > 0)
    End Function
    ''' <summary>
    ''' Writes the template count and then the template array to file number 1; with no templates
    ''' nothing is written and False is returned.
    ''' </summary>
    Friend Function SaveTemplateConfig(ByVal sFilePath As String) As Boolean
        Dim b As Boolean, bRet As Boolean = False
        If m_TemplateCount > 0 Then
            FileOpen(1, sFilePath, OpenMode.Binary, OpenAccess.Write)
            b = True
            FilePut(1, m_TemplateCount)
            FilePut(1, m_arTemplates)
            FileClose(1)
            b = False
            bRet = True
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Clears all templates and stored scores; the constructor calls it so that a new instance
    ''' starts empty.
    ''' </summary>
    Friend Sub NewConfig()
        m_TemplateCount = 0
        FreeMemory()
    End Sub
    Friend Sub FreeMemory()
        Erase m_arTemplates
        Erase m_arConfidences
    End Sub
    ''' <summary>
    ''' Scratch histogram of the most recently analysed image: the index is the 9-bit 3x3 pattern
    ''' and the value is how many blocks had that pattern.
    ''' </summary>
    Private NativeHistoForms(511) As Integer
    ''' <summary>
    ''' Score for each template position from the last FindCloserTemplate run.
    ''' </summary>
    Private m_arConfidences() As Double
    Private m_PixelCount As Integer, m_TemplateCount As Integer
    ''' <summary>
    ''' Best score from the last FindCloserTemplate run, or 0 after a failed histogram.
    ''' </summary>
    Private m_BestConfidence As Double
    ''' <summary>
    ''' Black pixel totals of the last analysed image, over all sampled blocks and over the blocks
    ''' whose center row lies in the top band.
    ''' </summary>
    Private m_BlackPixelCount As Integer, m_BlackPixelTopCount As Integer
    ''' <summary>
    ''' When True, FindCloserTemplate scores on the histogram alone and GetHistoConfidence always
    ''' drops the all-white bin.
    ''' </summary>
    Private m_OnlyHistogram As Boolean = False
    ''' <summary>
    ''' Fraction of the image height that forms the top band counted into m_BlackPixelTopCount.
    ''' </summary>
    Private Const TOP_RATIO As Double = 0.2
    Friend Function GetLastConfidence() As Double
        Return (m_BestConfidence)
    End Function
    ''' <summary>
    ''' Returns 0 for an unknown ID or before any scoring; the values are positional, so they match
    ''' templates only in the order those templates had at the last FindCloserTemplate call.
    ''' </summary>
    Friend Function GetlastTemplateConfidence(ByVal nTemplateID As Integer) As Double
        Dim fRet As Double = 0
        Dim iIDX As Integer

        iIDX = GetTemplateIDX(nTemplateID)
        If iIDX >= 0 Then
            If m_arConfidences IsNot Nothing AndAlso m_arConfidences.Length > iIDX Then fRet = m_arConfidences(iIDX)
        End If
        Return (fRet)
    End Function
#End Region

#Region "privateFunctions"
    Const OUTPUT_LOG As String = "c:\ardlog.txt"
    Const MAKE_LOG As Boolean = False
    ''' <summary>
    ''' Channel cutoff of 160: in images deeper than 1 bit, a pixel counts as black only when its
    ''' blue, green and red values are all below it.
    ''' </summary>
    Const BW_THRESHOLD As Byte = &HA0

    ''' <summary>
    ''' Counts 3x3 patterns over non-overlapping blocks of a 1-bit image, where a pixel is black
    ''' only if its 32-bit value equals opaque black; results go to the shared fields and the status
    ''' is returned.
    ''' </summary>
    Private Function Get3x3xHistogrammFrom1BPP(ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal nImage As Integer) As GdPictureStatus
        Dim iPixel As Integer, iPixelIDX As Integer, iPos As Integer, iFormat As Integer = System.Drawing.Color.Black.ToArgb()
        Dim arrImg() As Integer = Nothing
        Dim rectImg As modTypes.RECT
        rectImg.Top = 0 : rectImg.Bottom = nHeight : rectImg.LeftRect = 0 : rectImg.RightRect = nWidth
        ' The counters are reset before the size check, so a zero-sized image leaves them at 0 and
        ' returns InvalidParameter.
        m_BlackPixelCount = 0 : m_BlackPixelTopCount = 0
        m_Stat = GdPictureStatus.InvalidParameter
        If nHeight > 0 And nWidth > 0 Then
            m_Stat = GdPictureStatus.OK
            m_PixelCount = nWidth * nHeight
            m_bd.Height = nHeight
            m_bd.Width = nWidth
            m_bd.PixelFormat = PixelFormat.Format32bppPArgb
            ' Rows are packed at 4 bytes per pixel with no padding, so the pixel at row r, column
            ' c sits at arrImg(r*nWidth + c).
            m_bd.stride = 4 * nWidth
            Try
                ' A failed allocation for a very large image is reported as OutOfMemory instead of
                ' propagating.
                ReDim arrImg(m_PixelCount - 1)
            Catch ex As Exception
                m_Stat = GdPictureStatus.OutOfMemory
            End Try
            If m_Stat = GdPictureStatus.OK Then
                ' Pinned so the buffer cannot move while its address is held in scan0 for the
                ' lock; the handle is released only after the unlock.
                Dim m_Handle As GCHandle = GCHandle.Alloc(arrImg, GCHandleType.Pinned)
                m_bd.scan0 = m_Handle.AddrOfPinnedObject
                m_Stat = GdPictureBitmapManager.BitmapLockBits(nImage, rectImg, modTypes.GdPixelMap.GdPixelMapRead, PixelFormat.Format32bppPArgb, m_bd, True)
                If m_Stat = GdPictureStatus.OK Then
                    Dim i As Integer, j As Integer, k As Integer
                    ' The histogram is cleared only after the lock succeeds, so a failed lock
                    ' leaves the previous image's histogram in place while the black counts are
                    ' already 0.
                    For i = 0 To 511
                        NativeHistoForms(i) = 0
                    Next i
                    ' k is the last one-based row of the top band; for a height of 100, k is 20,
                    ' and blocks centered on rows 2, 5, ..., 20 (seven block rows) feed the top
                    ' count.
                    k = CInt(Int(nHeight * TOP_RATIO))
                    ' i and j are one-based center coordinates stepping by 3, so blocks tile the
                    ' image from the top-left and leftover rows or columns are ignored; a height
                    ' of 10 uses centers 2, 5 and 8 and skips the last row. An image narrower or
                    ' shorter than 3 pixels yields an empty histogram with status OK.
                    For i = 2 To nHeight - 1 Step 3
                        For j = 2 To nWidth - 1 Step 3

                            ' iPixel is the zero-based index of the block center; with a width of
                            ' 9 and i = j = 2 it is 10, which is row 1, column 1.
                            iPixel = ((i - 1) * nWidth)
                            iPixel = iPixel + j - 1
                            iPixelIDX = 0
                            ' Neighbours are read row by row from the top-left, each setting one
                            ' bit from &H100 down to &H1, so the nine bits form a bin index from 0
                            ' to 511; an all-white block gives 0 and a block with only the center
                            ' black gives &H10 = 16.
                            iPos = iPixel - 1 - nWidth
                            If arrImg(iPos) = iFormat Then
                                iPixelIDX = iPixelIDX + &H100
                                m_BlackPixelCount += 1
                                ' All nine pixels of a block count toward the top band when its
                                ' center row i is at most k.
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If
                            iPos = iPos + 1
                            If arrImg(iPos) = iFormat Then
                                iPixelIDX = iPixelIDX + &H80
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If
                            iPos = iPos + 1
                            If arrImg(iPos) = iFormat Then
                                iPixelIDX = iPixelIDX + &H40
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If
                            iPos = iPixel - 1
                            If arrImg(iPos) = iFormat Then
                                iPixelIDX = iPixelIDX + &H20
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If
                            iPos = iPixel
                            If arrImg(iPos) = iFormat Then
                                iPixelIDX = iPixelIDX + &H10
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If
                            iPos = iPixel + 1
                            If arrImg(iPos) = iFormat Then
                                iPixelIDX = iPixelIDX + &H8
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If
                            iPos = iPixel - 1 + nWidth
                            If arrImg(iPos) = iFormat Then
                                iPixelIDX = iPixelIDX + &H4
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If

                            iPos = iPos + 1
                            If arrImg(iPos) = iFormat Then
                                iPixelIDX = iPixelIDX + &H2
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If


                            iPos = iPos + 1
                            If arrImg(iPos) = iFormat Then
                                iPixelIDX = iPixelIDX + &H1
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If

                            ' Each block adds exactly one count, so the bins sum to the number of
                            ' blocks sampled.
                            NativeHistoForms(iPixelIDX) = NativeHistoForms(iPixelIDX) + 1
                        Next j
                    Next i
                    ' The unlock status becomes the result, so an unlock failure is reported even
                    ' though the histogram was filled.
                    m_Stat = GdPictureBitmapManager.BitmapUnlockBits(nImage, m_bd)
                End If
                m_Handle.Free()
            End If
        End If
        Return (m_Stat)
    End Function
    ''' <summary>
    ''' Uses the same block sampling and bit layout as the 1-bit builder, but a pixel counts as
    ''' black when all three color channels are below BW_THRESHOLD, whatever its alpha.
    ''' </summary>
    Private Function Get3x3xHistogrammFromXBPP(ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal nImage As Integer) As GdPictureStatus
        Dim iPixel As Integer, iPixelIDX As Integer, iPos As Integer
        Dim arrImg() As modTypes.ColorARGB = Nothing
        Dim rectImg As modTypes.RECT
        rectImg.Top = 0 : rectImg.Bottom = nHeight : rectImg.LeftRect = 0 : rectImg.RightRect = nWidth
        m_BlackPixelCount = 0 : m_BlackPixelTopCount = 0
        m_Stat = GdPictureStatus.InvalidParameter
        If nHeight > 0 And nWidth > 0 Then
            m_Stat = GdPictureStatus.OK
            m_PixelCount = nWidth * nHeight
            m_bd.Height = nHeight
            m_bd.Width = nWidth
            m_bd.PixelFormat = PixelFormat.Format32bppPArgb
            m_bd.stride = 4 * nWidth
            Try
                ReDim arrImg(m_PixelCount - 1)
            Catch ex As Exception
                m_Stat = GdPictureStatus.OutOfMemory
            End Try
            If m_Stat = GdPictureStatus.OK Then
                Dim m_Handle As GCHandle = GCHandle.Alloc(arrImg, GCHandleType.Pinned)
                m_bd.scan0 = m_Handle.AddrOfPinnedObject
                m_Stat = GdPictureBitmapManager.BitmapLockBits(nImage, rectImg, modTypes.GdPixelMap.GdPixelMapRead, PixelFormat.Format32bppPArgb, m_bd, True)
                If m_Stat = GdPictureStatus.OK Then
                    Dim i As Integer, j As Integer, k As Integer
                    For i = 0 To 511
                        NativeHistoForms(i) = 0
                    Next i
                    k = CInt(Int(nHeight * TOP_RATIO))
                    For i = 2 To nHeight - 1 Step 3
                        For j = 2 To nWidth - 1 Step 3
                            iPixel = ((i - 1) * nWidth)
                            iPixel = iPixel + j - 1
                            iPixelIDX = 0
                            iPos = iPixel - 1 - nWidth

                            ' For example, (R,G,B) = (150,100,20) counts as black, while
                            ' (170,10,10) does not because its red value reaches 160.
                            If arrImg(iPos).Blue < BW_THRESHOLD And arrImg(iPos).Green < BW_THRESHOLD And arrImg(iPos).Red < BW_THRESHOLD Then
                                iPixelIDX = iPixelIDX + &H100
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If
                            iPos = iPos + 1
                            If arrImg(iPos).Blue < BW_THRESHOLD And arrImg(iPos).Green < BW_THRESHOLD And arrImg(iPos).Red < BW_THRESHOLD Then
                                iPixelIDX = iPixelIDX + &H80
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If
                            iPos = iPos + 1
                            If arrImg(iPos).Blue < BW_THRESHOLD And arrImg(iPos).Green < BW_THRESHOLD And arrImg(iPos).Red < BW_THRESHOLD Then
                                iPixelIDX = iPixelIDX + &H40
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If
                            iPos = iPixel - 1
                            If arrImg(iPos).Blue < BW_THRESHOLD And arrImg(iPos).Green < BW_THRESHOLD And arrImg(iPos).Red < BW_THRESHOLD Then
                                iPixelIDX = iPixelIDX + &H20
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If
                            iPos = iPixel
                            If arrImg(iPos).Blue < BW_THRESHOLD And arrImg(iPos).Green < BW_THRESHOLD And arrImg(iPos).Red < BW_THRESHOLD Then
                                iPixelIDX = iPixelIDX + &H10
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If
                            iPos = iPixel + 1
                            If arrImg(iPos).Blue < BW_THRESHOLD And arrImg(iPos).Green < BW_THRESHOLD And arrImg(iPos).Red < BW_THRESHOLD Then
                                iPixelIDX = iPixelIDX + &H8
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If
                            iPos = iPixel - 1 + nWidth
                            If arrImg(iPos).Blue < BW_THRESHOLD And arrImg(iPos).Green < BW_THRESHOLD And arrImg(iPos).Red < BW_THRESHOLD Then
                                iPixelIDX = iPixelIDX + &H4
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If
                            iPos = iPos + 1
                            If arrImg(iPos).Blue < BW_THRESHOLD And arrImg(iPos).Green < BW_THRESHOLD And arrImg(iPos).Red < BW_THRESHOLD Then
                                iPixelIDX = iPixelIDX + &H2
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If
                            iPos = iPos + 1
                            If arrImg(iPos).Blue < BW_THRESHOLD And arrImg(iPos).Green < BW_THRESHOLD And arrImg(iPos).Red < BW_THRESHOLD Then
                                iPixelIDX = iPixelIDX + &H1
                                m_BlackPixelCount += 1
                                If i <= k Then
                                    m_BlackPixelTopCount += 1
                                End If
                            End If

                            NativeHistoForms(iPixelIDX) = NativeHistoForms(iPixelIDX) + 1
                        Next j
                    Next i
                    m_Stat = GdPictureBitmapManager.BitmapUnlockBits(nImage, m_bd)
                End If
                m_Handle.Free()
            End If
        End If
        Return (m_Stat)
    End Function

    ''' <summary>
    ''' Scores the last analysed image against one template as a weighted mean of per-bin
    ''' similarity; each bin's similarity is the smaller count over the larger in percent, weighted
    ''' by that bin's share of the image's blocks. An unknown ID gives 0.
    ''' </summary>
    Private Function GetHistoConfidence(ByVal nTemplateID As Integer) As Double
        Dim fHistoConfident As Double, fHisto As Double, iSum As Integer, i As Integer, iSumTotal As Double
        Dim lC As Integer, lV As Double, lT As Double
        Dim iIDX As Integer = GetTemplateIDX(nTemplateID)
        fHistoConfident = 0 : iSumTotal = 0
        For i = 0 To 511
            iSum += NativeHistoForms(i)
        Next i
        ' The white feature is excluded if this feature has more than 95% occurence in a given image (usually more than 50% of the image are white pixels)
        If iSum > 0 Then
            If Not m_OnlyHistogram Then
                ' Bin 0 (all-white blocks) is kept, with lC = 0, only when it holds more than 95%
                ' of the blocks; otherwise its count is subtracted from iSum and the loop starts
                ' at bin 1.
                If CDbl(NativeHistoForms(0)) / CDbl(iSum) > 0.95 Then
                    lC = 0
                Else
                    iSum -= NativeHistoForms(0)
                    lC = 1
                End If
            Else
                ' In histogram-only mode, bin 0 is always dropped.
                iSum -= NativeHistoForms(0)
                lC = 1
            End If
        Else
            lC = 0
        End If
        If iIDX >= 0 Then
            With m_arTemplates(iIDX)
                For i = lC To 511
                    ' lV becomes the larger and lT the smaller of the template and image counts.
                    If .HistoForms(i) > NativeHistoForms(i) Then
                        lV = .HistoForms(i)
                        lT = NativeHistoForms(i)
                    Else
                        lV = NativeHistoForms(i)
                        lT = .HistoForms(i)
                    End If
                    ' Bins empty on both sides score 100, but the weight comes from the image's
                    ' count, so any bin where the image has no blocks adds nothing.
                    If lT <> 0# Or lV <> 0# Then
                        If lV <> 0# Then
                            fHisto = 1# / lV * lT * 100
                        Else
                            fHisto = 0
                        End If
                    Else
                        fHisto = 100
                    End If
                    If iSum <> 0 Then
                        ' The weight 100/iSum times the image count is the bin's percent share;
                        ' for example, 10 counted blocks split 6 in bin 16 and 4 in bin 24,
                        ' against template counts 3 and 4, give 50*60 + 100*40 = 7000.
                        fHistoConfident += fHisto * (100 / iSum) * NativeHistoForms(i)
                        iSumTotal += (100 / iSum) * NativeHistoForms(i)
                    End If
                Next i
            End With
        End If
        ' Dividing by 100 turns the sum of percent times percent share back into a 0..100 score,
        ' so the 7000 above becomes 70.
        fHistoConfident /= 100
        Return (fHistoConfident)
    End Function
#End Region
    Friend Sub New()
        MyBase.New()
        NewConfig()
    End Sub
End Class
