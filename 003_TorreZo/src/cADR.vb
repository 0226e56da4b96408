' Matches images against learned templates by reducing each image to a 512-bin histogram of 3x3
' black/white pixel patterns, plus counts of black pixels overall and in the top rows.
' AddImageToTemplate folds each sample into a template as a running mean, and FindCloserTemplate
' scores every template against a new image and returns the best template's ID. Both first run one
' of the two private scan routines, which fill the shared NativeHistoForms, m_BlackPixelCount and
' m_BlackPixelTopCount fields that are read straight afterwards, so a scan must precede those
' reads. Templates are addressed by random IDs and can be saved to and loaded from a binary file.
Option Strict Off
Option Explicit On
Imports System.Drawing.Imaging

Friend Class cADR

    ''' <summary>
    ''' One learned template: averaged pattern histogram, pixel and black counts, the number of
    ''' images folded in, and a zero-terminated tag.
    ''' </summary>
    Private Structure Template
        Public ID As Integer
        ''' <summary>
        ''' One bin per 9-bit 3x3 pattern, indexes 0 to 511, holding the mean count over ImageCount
        ''' images.
        ''' </summary>
        <VBFixedArray(511)> Public HistoForms() As Integer
        Public PixelCount As Integer
        Public BlackPixel As Integer
        Public BlackPixelTop As Integer
        Public ImageCount As Integer
        <VBFixedArray(255)> Public Tag() As Byte 'tag de 255 car max

        ''' <summary>
        ''' Structures cannot allocate their arrays at declaration, so every new or reloaded
        ''' Template must call this before HistoForms or Tag is indexed.
        ''' </summary>
        Public Sub Initialize()
            ReDim HistoForms(511)
            ReDim Tag(255)
        End Sub
    End Structure

    ''' <summary>
    ''' Status of the most recent scan or lock call, shared across methods and also returned by
    ''' them.
    ''' </summary>
    Private m_Stat As GdPictureStatus
    ''' <summary>
    ''' Lock descriptor handed to BitmapLockBits and BitmapUnlockBits in the scan routines.
    ''' </summary>
    Private m_bd As modTypes.BitmapData
    Private m_arTemplates() As Template
    ''' <summary>
    ''' Scratch histogram of the last scanned image, rebuilt on each successful scan and read by
    ''' AddImageToTemplate and GetHistoConfidence.
    ''' </summary>
    Private NativeHistoForms(511) As Integer
    ''' <summary>
    ''' Per-template scores from the last FindCloserTemplate run, indexed by array position, not by
    ''' ID.
    ''' </summary>
    Private m_arConfidences() As Double
    Private m_PixelCount As Integer
    Private m_TemplateCount As Integer
    Private m_BestConfidence As Double
    ''' <summary>
    ''' Black pixels found in the sampled 3x3 blocks of the last scan, and the part of them lying in
    ''' the top rows set by TOP_RATIO.
    ''' </summary>
    Private m_BlackPixelCount As Integer
    Private m_BlackPixelTopCount As Integer
    ''' <summary>
    ''' When True, FindCloserTemplate scores by histogram only and GetHistoConfidence always drops
    ''' bin 0.
    ''' </summary>
    Private m_OnlyHistogram As Boolean = False
    ''' <summary>
    ''' Fraction of image height treated as the top band for m_BlackPixelTopCount.
    ''' </summary>
    Private Const TOP_RATIO As Double = 0.2

    Private Const OUTPUT_LOG As String = "c:\ardlog.txt"
    Private Const MAKE_LOG As Boolean = False

    ''' <summary>
    ''' In the colour scan, a pixel counts as black only when its red, green and blue channels are
    ''' all below this value.
    ''' </summary>
    Private Const BW_THRESHOLD As Byte = 160

    Public Function GetTemplateCount() As Integer
        Return m_TemplateCount
    End Function

    ''' <summary>
    ''' Linear search from ID to zero-based array position; returns -1 when no template has that ID.
    ''' </summary>
    Public Function GetTemplateIDX(ByVal nTemplateID As Integer) As Integer
        Dim retVal As Integer
        Dim i As Integer

        retVal = -1
        For i = 0 To m_TemplateCount - 1
            If m_arTemplates(i).ID = nTemplateID Then
                retVal = i
                Exit For
            End If
        Next i

        Return retVal
    End Function

    ''' <summary>
    ''' Takes a one-based position, so 1 to m_TemplateCount map to array entries 0 to count-1;
    ''' anything else returns -1.
    ''' </summary>
    Public Function GetTemplateID(ByVal nTemplateIDX As Integer) As Integer
        GetTemplateID = -1

        If nTemplateIDX <= m_TemplateCount And nTemplateIDX > 0 Then
            GetTemplateID = m_arTemplates(nTemplateIDX - 1).ID
        End If

    End Function

    ''' <summary>
    ''' Appends an empty template and returns its ID, which all other public methods use to address
    ''' it.
    ''' </summary>
    Public Function NewTemplate() As Integer

        m_TemplateCount = m_TemplateCount + 1

        ReDim Preserve m_arTemplates(m_TemplateCount - 1)

        Call Randomize()

        ' Rnd with a positive argument gives the next value in [0, 1), so the ID falls between 0
        ' and 99,999,999.
        m_arTemplates(m_TemplateCount - 1).ID = Int(Rnd(100000000) * 100000000)

        m_arTemplates(m_TemplateCount - 1).Initialize()

        Return m_arTemplates(m_TemplateCount - 1).ID

    End Function

    ''' <summary>
    ''' Removes a template while keeping the others in their order, by copying the survivors into a
    ''' temporary array and back into the shrunk array.
    ''' </summary>
    Public Function DeleteTemplate(ByVal nTemplateID As Integer) As Boolean
        Dim nTemplateIDX As Integer
        Dim arTmp() As Template
        Dim i As Integer, j As Integer, c As Integer

        nTemplateIDX = GetTemplateIDX(nTemplateID)

        If nTemplateIDX >= 0 Then
            m_TemplateCount = m_TemplateCount - 1

            If m_TemplateCount > 0 Then

                ReDim arTmp(m_TemplateCount - 1)
                For i = 0 To m_TemplateCount - 1
                    arTmp(i).Initialize()
                Next

                c = 0
                ' m_TemplateCount has already been decremented, so this upper bound covers every
                ' old entry, and c advances only past the one being kept.
                For i = 0 To m_TemplateCount
                    If i <> nTemplateIDX Then
                        arTmp(c).ImageCount = m_arTemplates(i).ImageCount
                        arTmp(c).PixelCount = m_arTemplates(i).PixelCount
                        arTmp(c).BlackPixel = m_arTemplates(i).BlackPixel
                        arTmp(c).BlackPixelTop = m_arTemplates(i).BlackPixelTop
                        arTmp(c).ID = m_arTemplates(i).ID
                        arTmp(c).Tag = m_arTemplates(i).Tag
                        For j = 0 To 511
                            arTmp(c).HistoForms(j) = m_arTemplates(i).HistoForms(j)
                        Next
                        c = c + 1
                    End If
                Next

                ' After shrinking, each field is copied back from arTmp, with HistoForms copied
                ' element by element.
                ReDim Preserve m_arTemplates(m_TemplateCount - 1)

                For i = 0 To m_TemplateCount - 1
                    m_arTemplates(i).ImageCount = arTmp(i).ImageCount
                    m_arTemplates(i).PixelCount = arTmp(i).PixelCount
                    m_arTemplates(i).ID = arTmp(i).ID
                    m_arTemplates(i).Tag = arTmp(i).Tag
                    m_arTemplates(i).BlackPixel = arTmp(i).BlackPixel
                    m_arTemplates(i).BlackPixelTop = arTmp(i).BlackPixelTop
                    For j = 0 To 511
                        m_arTemplates(i).HistoForms(j) = arTmp(i).HistoForms(j)
                    Next
                Next
            Else
                ' Removing the only template leaves no array at all, the same state NewConfig
                ' produces.
                Erase m_arTemplates
            End If
        End If

        Return nTemplateIDX >= 0

    End Function

    ''' <summary>
    ''' Scans the image and merges its features into the template; ImageCount rises only when the
    ''' scan succeeds, so a failed image leaves the averages unchanged.
    ''' </summary>
    Public Function AddImageToTemplate(ByVal nTemplateID As Integer, ByVal nImage As Integer) As GdPictureStatus
        Dim nTemplateIDX As Integer
        Dim nHeight As Integer
        Dim nWidth As Integer
        Dim i As Integer

        nTemplateIDX = GetTemplateIDX(nTemplateID)

        If nTemplateIDX >= 0 Then

            ' A zero image handle is rejected with InvalidParameter before any scan.
            If nImage Then

                Call GetWidth(nImage, nWidth)
                Call GetHeight(nImage, nHeight)

                ' Images reported as 1 bit per pixel are matched on exact opaque black; all others
                ' use the per-channel threshold.
                If GetIntPixelFormat3(nImage) = 1 Then
                    m_Stat = Get3x3xHistogrammFrom1BPP(nWidth, nHeight, nImage)
                Else
                    m_Stat = Get3x3xHistogrammFromXBPP(nWidth, nHeight, nImage)
                End If


                If m_Stat = GdPictureStatus.OK Then

                    m_arTemplates(nTemplateIDX).ImageCount = m_arTemplates(nTemplateIDX).ImageCount + 1

                    ' The first image sets the values directly, which keeps the running mean below
                    ' from weighting the zeros of a fresh template.
                    If m_arTemplates(nTemplateIDX).ImageCount = 1 Then

                        m_arTemplates(nTemplateIDX).PixelCount = nWidth * nHeight
                        m_arTemplates(nTemplateIDX).BlackPixel = m_BlackPixelCount
                        m_arTemplates(nTemplateIDX).BlackPixelTop = m_BlackPixelTopCount

                        For i = 0 To 511
                            m_arTemplates(nTemplateIDX).HistoForms(i) = NativeHistoForms(i)
                        Next
                    Else
                        ' Running mean over ImageCount images: new = (old * (n - 1) + value) / n.
                        ' With old 100, n = 2 and value 103, the result 101.5 is stored as 102 in
                        ' the Integer field. The product is formed in Long before dividing.
                        m_arTemplates(nTemplateIDX).PixelCount = (CLng(m_arTemplates(nTemplateIDX).PixelCount) * (m_arTemplates(nTemplateIDX).ImageCount - 1) + CLng(nWidth) * nHeight) / m_arTemplates(nTemplateIDX).ImageCount
                        m_arTemplates(nTemplateIDX).BlackPixel = (CLng(m_arTemplates(nTemplateIDX).BlackPixel) * (m_arTemplates(nTemplateIDX).ImageCount - 1) + m_BlackPixelCount) / m_arTemplates(nTemplateIDX).ImageCount
                        m_arTemplates(nTemplateIDX).BlackPixelTop = (CLng(m_arTemplates(nTemplateIDX).BlackPixelTop) * (m_arTemplates(nTemplateIDX).ImageCount - 1) + m_BlackPixelTopCount) / m_arTemplates(nTemplateIDX).ImageCount

                        For i = 0 To 511
                            m_arTemplates(nTemplateIDX).HistoForms(i) = (CLng(m_arTemplates(nTemplateIDX).HistoForms(i)) * (m_arTemplates(nTemplateIDX).ImageCount - 1) + NativeHistoForms(i)) / m_arTemplates(nTemplateIDX).ImageCount
                        Next
                    End If
                End If
            Else
                m_Stat = GdPictureStatus.InvalidParameter
            End If
        Else
            m_Stat = GdPictureStatus.TemplateNotFound
        End If


        Return m_Stat
    End Function

    ''' <summary>
    ''' Returns 0 both for an unknown ID and for a template with no images yet.
    ''' </summary>
    Public Function GetTemplateImageCount(ByVal nTemplateID As Integer) As Integer
        Dim nTemplateIDX As Integer
        Dim retVal As Integer

        nTemplateIDX = GetTemplateIDX(nTemplateID)

        If nTemplateIDX >= 0 Then
            retVal = m_arTemplates(nTemplateIDX).ImageCount
        Else
            retVal = 0
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Decodes the tag bytes up to the first zero byte with code page 1252; returns an empty string
    ''' for an unknown ID or an empty tag.
    ''' </summary>
    Public Function GetTemplateTag(ByVal nTemplateID As Integer) As String
        Dim nTemplateIDX As Integer
        Dim nLen As Integer, i As Integer

        GetTemplateTag = ""

        nLen = 0

        nTemplateIDX = GetTemplateIDX(nTemplateID)
        If nTemplateIDX >= 0 Then

            ' Counts bytes until the first zero terminator, or through all 256 if none is found.
            For i = LBound(m_arTemplates(nTemplateIDX).Tag) To UBound(m_arTemplates(nTemplateIDX).Tag) Step 1
                If m_arTemplates(nTemplateIDX).Tag(i) = 0 Then Exit For
                nLen = nLen + 1
            Next i

            If nLen > 0 Then
                GetTemplateTag = System.Text.Encoding.GetEncoding(1252).GetString(m_arTemplates(nTemplateIDX).Tag, 0, nLen)
            End If
        End If

    End Function

    ''' <summary>
    ''' Stores a tag of 1 to 255 characters; returns False for an empty or longer tag and for an
    ''' unknown ID, leaving the old tag in place.
    ''' </summary>
    Public Function SetTemplateTag(ByVal nTemplateID As Integer, ByVal Tag As String) As Boolean
        Dim nTemplateIDX As Integer = -1
        ' The 255-character limit leaves at least one zero byte at the end of the 256-byte buffer,
        ' which GetTemplateTag relies on as the terminator.
        If (Len(Tag) > 0) And (Len(Tag) < 256) Then
            nTemplateIDX = GetTemplateIDX(nTemplateID)
            If nTemplateIDX >= 0 Then
                ' A fresh zeroed buffer replaces the old tag, so a shorter new tag leaves no bytes
                ' of the previous one behind.
                Dim arTag(255) As Byte
                System.Text.Encoding.GetEncoding(1252).GetBytes(Tag, 0, Len(Tag), arTag, 0)
                m_arTemplates(nTemplateIDX).Tag = arTag
            End If

        End If

        Return nTemplateIDX >= 0

    End Function

    ''' <summary>
    ''' Returns the ID of the highest-scoring template, or 0 when licensing fails, the handle is
    ''' zero or the scan fails; per-template scores go to m_arConfidences and the best to
    ''' m_BestConfidence.
    ''' </summary>
    Public Function FindCloserTemplate(ByVal nImage As Integer) As Integer
        Dim nBestTemplate As Integer
        Dim nConfidence As Double
        Dim nBlackPixelsConfidence As Double
        Dim nBlackPixelsTopConfidence As Double
        Dim nPixCountConfidence As Double
        Dim nRealPixelCount As Integer
        Dim nHeight As Integer
        Dim i As Integer
        Dim nHistoBestConfidence As Double

        If Not CheckLicenseImageProc() Then Return 0

        If nImage Then

            ' nRealPixelCount receives the image width here; pixel totals below are formed as
            ' nRealPixelCount * nHeight.
            m_Stat = GetWidth(nImage, nRealPixelCount)

            If m_Stat = GdPictureStatus.OK Then
                m_Stat = GetHeight(nImage, nHeight)
                If m_Stat = GdPictureStatus.OK Then
                    If GetIntPixelFormat3(nImage) = 1 Then
                        m_Stat = Get3x3xHistogrammFrom1BPP(nRealPixelCount, nHeight, nImage)
                    Else
                        m_Stat = Get3x3xHistogrammFromXBPP(nRealPixelCount, nHeight, nImage)
                    End If
                End If
            End If

            If m_Stat = GdPictureStatus.OK Then

                ' Resized each run so scores line up with the template array positions at the time
                ' of this call.
                ReDim m_arConfidences(m_TemplateCount - 1)

                For i = 0 To m_TemplateCount - 1

                    ' This reads the NativeHistoForms just filled by the scan above.
                    nHistoBestConfidence = GetHistoConfidence(m_arTemplates(i).ID)

                    ' Smaller pixel total divided by the larger, giving 100 for equal sizes and
                    ' falling toward 0 as they differ.
                    If nRealPixelCount * nHeight > m_arTemplates(i).PixelCount Then
                        nPixCountConfidence = (m_arTemplates(i).PixelCount / (nRealPixelCount * nHeight)) * 100
                    Else
                        nPixCountConfidence = ((nRealPixelCount * nHeight) / m_arTemplates(i).PixelCount) * 100
                    End If

                    If m_BlackPixelCount > m_arTemplates(i).BlackPixel Then
                        nBlackPixelsConfidence = (m_arTemplates(i).BlackPixel / m_BlackPixelCount) * 100
                    ElseIf m_arTemplates(i).BlackPixel Then
                        nBlackPixelsConfidence = (m_BlackPixelCount / m_arTemplates(i).BlackPixel) * 100
                    Else
                        nBlackPixelsConfidence = 100
                    End If

                    ' Top-band black pixels use the same ratio, with 100 when both are zero.
                    If m_BlackPixelTopCount > m_arTemplates(i).BlackPixelTop Then
                        nBlackPixelsTopConfidence = (m_arTemplates(i).BlackPixelTop / m_BlackPixelTopCount) * 100
                    ElseIf m_arTemplates(i).BlackPixelTop Then
                        nBlackPixelsTopConfidence = (m_BlackPixelTopCount / m_arTemplates(i).BlackPixelTop) * 100
                    Else
                        nBlackPixelsTopConfidence = 100
                    End If

                    If m_OnlyHistogram Then
                        nConfidence = nHistoBestConfidence
                    Else
                        ' The weights sum to 1, keeping the score between 0 and 100; histogram 80,
                        ' size 90, black 70 and top 50 give 48 + 13.5 + 9.1 + 6 = 76.6.
                        nConfidence = 0.6 * nHistoBestConfidence + 0.15 * nPixCountConfidence + 0.13 * nBlackPixelsConfidence + 0.12 * nBlackPixelsTopConfidence
                    End If

                    ' The first template seeds the best score; later ones replace it only when
                    ' strictly higher, so on a tie the earlier template wins.
                    If nBestTemplate = 0 Then
                        nBestTemplate = m_arTemplates(i).ID
                        m_BestConfidence = nConfidence
                    ElseIf nConfidence > m_BestConfidence Then
                        nBestTemplate = m_arTemplates(i).ID
                        m_BestConfidence = nConfidence
                    End If

                    m_arConfidences(i) = nConfidence

                Next

            Else
                ' A failed scan resets the best score and returns 0; with a zero handle the
                ' previous m_BestConfidence is kept.
                m_BestConfidence = 0
                nBestTemplate = 0
            End If

        End If

        Return nBestTemplate

    End Function

    ''' <summary>
    ''' Reads a count followed by that many records, each holding ID, 512 histogram values,
    ''' PixelCount, BlackPixel, BlackPixelTop, ImageCount and 256 tag bytes in that order; returns
    ''' True only if at least one template was read.
    ''' </summary>
    Public Function LoadTemplateConfig(ByVal sConfigFilePath As String) As Boolean
        Dim nIsOpen As Boolean

        On Error GoTo funcerr

        Dim i As Integer, j As Integer
        Dim c As Integer = 0

        If IO.File.Exists(sConfigFilePath) Then

            FileOpen(1, sConfigFilePath, OpenMode.Binary, OpenAccess.Read)

            nIsOpen = True

            ' A position of -1 reads from the current file position, so values are consumed
            ' sequentially.
            FileGet(1, c, -1)

            If c > 0 Then
                ' Existing templates are discarded only once the file holds a positive count; a
                ' missing file or a zero count leaves them in place.
                Call NewConfig()
                ReDim m_arTemplates(c - 1)
                For i = 0 To c - 1
                    m_arTemplates(i).Initialize()
                Next

                For i = 0 To c - 1
                    FileGet(1, m_arTemplates(i).ID, -1)
                    For j = LBound(m_arTemplates(i).HistoForms) To UBound(m_arTemplates(i).HistoForms) Step 1
                        FileGet(1, m_arTemplates(i).HistoForms(j), -1)
                    Next
                    FileGet(1, m_arTemplates(i).PixelCount, -1)
                    FileGet(1, m_arTemplates(i).BlackPixel, -1)
                    FileGet(1, m_arTemplates(i).BlackPixelTop, -1)
                    FileGet(1, m_arTemplates(i).ImageCount, -1)
                    For j = LBound(m_arTemplates(i).Tag) To UBound(m_arTemplates(i).Tag) Step 1
                        FileGet(1, m_arTemplates(i).Tag(j), -1)
                    Next

                Next
                m_TemplateCount = c
            Else
                c = 0
            End If

            FileClose(1)
            nIsOpen = False
        End If


' The success path also falls through to this label, where Err.Number is 0 and nothing is undone.
funcerr:

        If Err.Number <> 0 Then

            c = 0
            Erase m_arTemplates

            If nIsOpen Then FileClose(1)
        End If

        LoadTemplateConfig = c > 0

    End Function

    ''' <summary>
    ''' Writes the template count and then the template array; returns False when there are no
    ''' templates or the write fails.
    ''' </summary>
    Public Function SaveTemplateConfig(ByVal sFilePath As String) As Boolean
        Dim nIsOpen As Boolean
        Dim retVal As Boolean = False

        On Error GoTo funcerr

        If m_TemplateCount > 0 Then
            FileOpen(1, sFilePath, OpenMode.Binary, OpenAccess.Write)

            nIsOpen = True

            FilePut(1, m_TemplateCount, -1)
            FilePut(1, m_arTemplates, -1, False, False)

            FileClose(1)

            nIsOpen = False

            retVal = True

        End If

' Reached on success as well; only a raised error resets the result and closes the file.
funcerr:
        If Err.Number <> 0 Then
            retVal = False
            If nIsOpen Then FileClose(1)
        End If

        SaveTemplateConfig = retVal

    End Function

    ''' <summary>
    ''' Empties the set, giving the state that the constructor and LoadTemplateConfig start from.
    ''' </summary>
    Public Sub NewConfig()
        m_TemplateCount = 0
        FreeMemory()
    End Sub

    Public Sub FreeMemory()
        Erase m_arTemplates
        Erase m_arConfidences
    End Sub

    Public Function GetLastConfidence() As Double
        Return m_BestConfidence
    End Function

    ''' <summary>
    ''' Looks up a template's score from the last FindCloserTemplate run by ID, returning 0 for an
    ''' unknown ID or when the score array fails the size check.
    ''' </summary>
    Public Function GetlastTemplateConfidence(ByVal nTemplateID As Integer) As Double
        Dim nRetVal As Double = 0
        Dim nTemplateIDX As Integer

        nTemplateIDX = GetTemplateIDX(nTemplateID)

        If nTemplateIDX >= 0 Then
            If ArraySize1DDouble(m_arConfidences) >= nTemplateIDX Then
                nRetVal = m_arConfidences(nTemplateIDX)
            End If
        End If

        GetlastTemplateConfidence = nRetVal

    End Function

    ''' <summary>
    ''' Bitmap lock and histogram scan for 1-bit images: the pixels are read as 32-bit ARGB, and
    ''' only exact opaque black counts as a set bit.
    ''' </summary>
    Private Function Get3x3xHistogrammFrom1BPP(ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal nImage As Integer) As GdPictureStatus
        Dim ScanLine() As Integer
        Dim rcImage As RECT
        Dim i As Integer, j As Integer
        Dim Verify As Integer
        Dim x As Integer, y As Integer
        Dim nTopLine As Integer
        Dim nColorBlack As Integer

        ' Opaque black as a signed ARGB Integer, compared directly against each 32-bit pixel
        ' value.
        nColorBlack = Drawing.Color.FromArgb(255, 0, 0, 0).ToArgb()

        rcImage.Top = 0
        rcImage.Bottom = nHeight
        rcImage.LeftRect = 0
        rcImage.RightRect = nWidth

        m_BlackPixelCount = 0
        m_BlackPixelTopCount = 0
        m_Stat = GdPictureStatus.InvalidParameter

        If nHeight > 0 And nWidth > 0 Then

            m_PixelCount = nWidth * nHeight

            m_bd.Height = nHeight
            m_bd.Width = nWidth
            m_bd.PixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppPArgb
            ' Stride 4 * width means rows are unpadded, so pixel (row, col) sits at ScanLine(row *
            ' nWidth + col).
            m_bd.stride = 4 * nWidth
            ReDim ScanLine(m_PixelCount - 1)
            m_bd.scan0 = Vb6VarPtr(ScanLine)

            ' UserInputBuffer makes the lock write the converted pixels into ScanLine, whose
            ' address was placed in m_bd.scan0.
            m_Stat = BitmapLockBits(nImage, rcImage, ImageLockMode.ReadOnly Or ImageLockMode.UserInputBuffer, PixelFormat.Format32bppPArgb, m_bd, True)

            If m_Stat = GdPictureStatus.OK Then

                For i = 0 To 511
                    NativeHistoForms(i) = 0
                Next
                j = 2
                ' For height 100, nTopLine is 20, so blocks with j up to 20, covering rows 0 to
                ' 20, feed the top count.
                nTopLine = Int(nHeight * TOP_RATIO)

                ' j and i are the centre row and column plus one and step by 3, so the image is
                ' tiled by non-overlapping 3x3 blocks; with width 10, i takes 2, 5 and 8 and
                ' column 9 is never read.
                Do Until j > nHeight - 1

                    i = 2
                    Do Until i > nWidth - 1
                        ' x is the zero-based index of the block's centre pixel at row j-1, column
                        ' i-1; the loop bounds keep its neighbours inside the buffer.
                        x = (j - 1) * nWidth
                        x = x + i - 1
                        Verify = 0
                        y = x - 1 - nWidth

                        ' Bits are assigned row by row: top-left 256 through bottom-right 1, so a
                        ' block with only its centre black yields 16 and an all-black block yields
                        ' 511.
                        If ScanLine(y) = nColorBlack Then
                            Verify = Verify + 256
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If
                        y = y + 1
                        If ScanLine(y) = nColorBlack Then
                            Verify = Verify + 128
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If
                        y = y + 1
                        If ScanLine(y) = nColorBlack Then
                            Verify = Verify + 64
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If

                        y = x - 1
                        If ScanLine(y) = nColorBlack Then
                            Verify = Verify + 32
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If
                        y = x
                        If ScanLine(y) = nColorBlack Then
                            Verify = Verify + 16
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If
                        y = x + 1
                        If ScanLine(y) = nColorBlack Then
                            Verify = Verify + 8
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If

                        y = x - 1 + nWidth
                        If ScanLine(y) = nColorBlack Then
                            Verify = Verify + 4
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If
                        y = y + 1
                        If ScanLine(y) = nColorBlack Then
                            Verify = Verify + 2
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If
                        y = y + 1
                        If ScanLine(y) = nColorBlack Then
                            Verify = Verify + 1
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If

                        ' Each sampled block adds one to the bin of its 9-bit pattern, and each
                        ' pixel belongs to at most one block, so no black pixel is counted twice.
                        NativeHistoForms(Verify) = NativeHistoForms(Verify) + 1

                        i = i + 3
                    Loop
                    j = j + 3
                Loop

                ' The result of the unlock becomes the status returned to the caller.
                m_Stat = BitmapUnlockBits(nImage, m_bd)

            End If

        End If

        Erase ScanLine

        Get3x3xHistogrammFrom1BPP = m_Stat

    End Function

    ''' <summary>
    ''' Same 3x3 block scan as the 1-bit routine, but a pixel counts as black when all three colour
    ''' channels are below BW_THRESHOLD.
    ''' </summary>
    Private Function Get3x3xHistogrammFromXBPP(ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal nImage As Integer) As GdPictureStatus
        Dim ScanLine() As ColorARGB

        Dim rcImage As RECT
        Dim i As Integer, j As Integer
        Dim Verify As Integer
        Dim x As Integer, y As Integer
        Dim nTopLine As Integer

        rcImage.Top = 0
        rcImage.Bottom = nHeight
        rcImage.LeftRect = 0
        rcImage.RightRect = nWidth

        m_BlackPixelCount = 0
        m_BlackPixelTopCount = 0
        m_Stat = GdPictureStatus.InvalidParameter


        If nHeight > 0 And nWidth > 0 Then

            m_PixelCount = nWidth * nHeight

            m_bd.Height = nHeight
            m_bd.Width = nWidth
            m_bd.PixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppPArgb
            m_bd.stride = 4 * nWidth
            ReDim ScanLine(m_PixelCount - 1)
            m_bd.scan0 = Vb6VarPtr(ScanLine)

            m_Stat = BitmapLockBits(nImage, rcImage, ImageLockMode.ReadOnly Or ImageLockMode.UserInputBuffer, PixelFormat.Format32bppPArgb, m_bd, True)

            If m_Stat = GdPictureStatus.OK Then

                For i = 0 To 511
                    NativeHistoForms(i) = 0
                Next

                nTopLine = Int(nHeight * TOP_RATIO)

                ' For loops with Step 3 visit the same block centres as the Do loops of the 1-bit
                ' routine.
                For j = 2 To nHeight - 1 Step 3

                    For i = 2 To nWidth - 1 Step 3
                        x = (j - 1) * nWidth
                        x = x + i - 1
                        Verify = 0
                        y = x - 1 - nWidth

                        ' Alpha is ignored; a dark grey of 150 in every channel counts as black,
                        ' while 160 does not.
                        If ScanLine(y).Blue < BW_THRESHOLD And ScanLine(y).Green < BW_THRESHOLD And ScanLine(y).Red < BW_THRESHOLD Then
                            Verify = Verify + 256
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If
                        y = y + 1
                        If ScanLine(y).Blue < BW_THRESHOLD And ScanLine(y).Green < BW_THRESHOLD And ScanLine(y).Red < BW_THRESHOLD Then
                            Verify = Verify + 128
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If
                        y = y + 1
                        If ScanLine(y).Blue < BW_THRESHOLD And ScanLine(y).Green < BW_THRESHOLD And ScanLine(y).Red < BW_THRESHOLD Then
                            Verify = Verify + 64
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If

                        y = x - 1
                        If ScanLine(y).Blue < BW_THRESHOLD And ScanLine(y).Green < BW_THRESHOLD And ScanLine(y).Red < BW_THRESHOLD Then
                            Verify = Verify + 32
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If
                        y = x
                        If ScanLine(y).Blue < BW_THRESHOLD And ScanLine(y).Green < BW_THRESHOLD And ScanLine(y).Red < BW_THRESHOLD Then
                            Verify = Verify + 16
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If
                        y = x + 1
                        If ScanLine(y).Blue < BW_THRESHOLD And ScanLine(y).Green < BW_THRESHOLD And ScanLine(y).Red < BW_THRESHOLD Then
                            Verify = Verify + 8
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If

                        y = x - 1 + nWidth
                        If ScanLine(y).Blue < BW_THRESHOLD And ScanLine(y).Green < BW_THRESHOLD And ScanLine(y).Red < BW_THRESHOLD Then
                            Verify = Verify + 4
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If
                        y = y + 1
                        If ScanLine(y).Blue < BW_THRESHOLD And ScanLine(y).Green < BW_THRESHOLD And ScanLine(y).Red < BW_THRESHOLD Then
                            Verify = Verify + 2
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If
                        y = y + 1
                        If ScanLine(y).Blue < BW_THRESHOLD And ScanLine(y).Green < BW_THRESHOLD And ScanLine(y).Red < BW_THRESHOLD Then
                            Verify = Verify + 1
                            m_BlackPixelCount = m_BlackPixelCount + 1
                            If j <= nTopLine Then m_BlackPixelTopCount = m_BlackPixelTopCount + 1
                        End If

                        NativeHistoForms(Verify) = NativeHistoForms(Verify) + 1
                    Next
                Next
                m_Stat = BitmapUnlockBits(nImage, m_bd)
            End If
        End If

        Erase ScanLine
        Get3x3xHistogrammFromXBPP = m_Stat

    End Function

    ''' <summary>
    ''' Scores 0 to 100 as a weighted average of per-bin min/max ratios between the template
    ''' histogram and the last scanned image, weighted by the image's share of blocks in each bin;
    ''' an unknown ID gives 0.
    ''' </summary>
    Private Function GetHistoConfidence(ByVal nTemplateID As Integer) As Double
        Dim nTemplateIDX As Integer
        Dim nConfidence As Double
        Dim nTotImagePointCount As Integer
        Dim iStartIndex As Integer
        Dim i As Integer
        Dim nMaxVal As Double, nMinVal As Double
        Dim nLocalConf As Double
        Dim nTot As Double

        nTemplateIDX = GetTemplateIDX(nTemplateID)
        nConfidence = 0
        nTot = 0

        For i = 0 To 511 Step 1
            nTotImagePointCount = nTotImagePointCount + NativeHistoForms(i)
        Next

        ' Bin 0 is the all-white block; it is dropped unless it holds more than 95 percent of the
        ' blocks, so a mostly blank image is still compared on its blank area.
        If nTotImagePointCount > 0 Then

            If Not m_OnlyHistogram Then
                If NativeHistoForms(0) / nTotImagePointCount > 0.95 Then
                    iStartIndex = 0
                Else
                    nTotImagePointCount = nTotImagePointCount - NativeHistoForms(0)
                    iStartIndex = 1
                End If
            Else
                nTotImagePointCount = nTotImagePointCount - NativeHistoForms(0)
                iStartIndex = 1
            End If

        Else
            iStartIndex = 0
        End If

        If nTemplateIDX >= 0 Then
            With m_arTemplates(nTemplateIDX)

                ' Bins where the image has no blocks add nothing, even if the template has counts
                ' there.
                For i = iStartIndex To 511 Step 1

                    If .HistoForms(i) > NativeHistoForms(i) Then
                        nMaxVal = .HistoForms(i)
                        nMinVal = NativeHistoForms(i)
                    Else
                        nMaxVal = NativeHistoForms(i)
                        nMinVal = .HistoForms(i)
                    End If

                    ' A bin empty in both histograms counts as a full match; otherwise the ratio
                    ' is min / max * 100.
                    If nMinVal = 0 And nMaxVal = 0 Then
                        nLocalConf = 100
                    ElseIf nMaxVal Then
                        nLocalConf = (1 / nMaxVal) * nMinVal * 100
                    Else
                        nLocalConf = 0
                    End If

                    If nTotImagePointCount Then
                        ' With 200 counted blocks, a bin of 100 image blocks against 50 in the
                        ' template adds 50 * 50 = 2500, and a bin of 100 against 100 adds 100 * 50
                        ' = 5000; dividing the 7500 total by 100 gives 75.
                        nConfidence = nConfidence + (nLocalConf * (100 / nTotImagePointCount) * NativeHistoForms(i))
                        nTot = nTot + ((100 / nTotImagePointCount) * NativeHistoForms(i))
                    End If

                Next

            End With
        End If

        ' Dividing by 100 undoes the percentage weighting above, bringing the sum back to the 0 to
        ' 100 range.
        nConfidence = nConfidence / 100

        GetHistoConfidence = nConfidence

    End Function

    ''' <summary>
    ''' Starts with no templates and no scores.
    ''' </summary>
    Public Sub New()
        NewConfig()
    End Sub


End Class
