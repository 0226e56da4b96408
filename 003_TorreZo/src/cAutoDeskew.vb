' Estimates how far an image's page is rotated by running a Hough transform over small angles
' around horizontal. GetSkewAngle builds sine and cosine tables for every tested angle and copies
' the pixels into a 32-bit ARGB buffer. HougCalc then finds dark-to-light transitions in the
' middle rows, and Calc casts one vote per tested angle into the flat accumulator cHMatrix for
' each of them. GetTop picks the most-voted cells, and GetSkewAngle averages their angles into
' SkewAngle when they agree. The tables, image size and pixel format are shared fields, and they
' must be set in this order before HougCalc runs.
Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging


Friend Class cAutoDeskew

    Private Const ANGLE_STEP As Single = 0.2
    Private Const MAX_BEST_LINES As Integer = 10
    Private Const MAX_DEVIATION As Single = 4
    Private Const MaxAngleOfResearchDefault As Single = 15

    ''' <summary>
    ''' Half-width in degrees of the searched range; each GetSkewAngle call reads it to size the
    ''' tables.
    ''' </summary>
    Public MaxAngleOfResearch As Single 'default = 15

    ''' <summary>
    ''' Result of the last call in degrees; it is reset to 0 at the start and stays 0 when no
    ''' consistent angle is found.
    ''' </summary>
    Public SkewAngle As Single

    ''' <summary>
    ''' Count is the cell's votes, Index its flat position in cHMatrix, and Alpha the angle in
    ''' degrees decoded from that position.
    ''' </summary>
    Private Structure HougLine
        Dim Count As Integer
        Dim Index As Integer 'position
        Dim Alpha As Double
    End Structure

    ''' <summary>
    ''' A cell's index is its distance bin times m_AngleCount plus its angle index.
    ''' </summary>
    Private m_AngleCount As Integer
    Private m_DCount As Integer 'size of hougmatrix

    Private arSinBuff() As Double
    Private arCosBuff() As Double
    Private cHMatrix() As Integer

    Private m_ImageHeight, m_ImageWidth As Integer
    Private m_PixelFormat As System.Drawing.Imaging.PixelFormat
    Private m_GrayScaleImage As Boolean

    ''' <summary>
    ''' Returns a status and leaves the angle in SkewAngle; an image of 50 pixels or less in either
    ''' side returns Aborted without analysis.
    ''' </summary>
    Public Function GetSkewAngle(ByVal nImageID As Integer) As TorreZoStatus

        Dim lAlpha As Double
        Dim BmpDataProc As BitmapData
        Dim LockRect As RECT
        Dim m_Width As Integer
        Dim BestLines() As HougLine
        Dim iterator As Integer
        Dim m_IData(0) As ColorARGB

        If CheckLicenseImageProc() = False Then
            GetSkewAngle = TorreZoStatus.InvalidLicense
            Exit Function
        End If

        GetHeight(nImageID, m_ImageHeight)
        GetWidth(nImageID, m_ImageWidth)

        SkewAngle = 0

        If m_ImageWidth > 50 And m_ImageHeight > 50 Then

            '//check tables
            m_AngleCount = MaxAngleOfResearch * 2 / ANGLE_STEP

            ' With the default 15 and a 0.2 step, m_AngleCount is 30 / 0.2 = 150, so index 0 is
            ' -15 degrees and index 149 is 14.8 degrees.
            ReDim arSinBuff(0 To m_AngleCount - 1)
            ReDim arCosBuff(0 To m_AngleCount - 1)

            For m_Width = 0 To m_AngleCount - 1
                lAlpha = GetAlpha(m_Width) * 3.141592653589793 / 180
                arSinBuff(m_Width) = Math.Sin(lAlpha)
                arCosBuff(m_Width) = Math.Cos(lAlpha)
            Next

            m_PixelFormat = GetImagePixelFormat2(nImageID)
            m_GrayScaleImage = HasGrayPalette(nImageID)

            GetSkewAngle = AllocateArrayOfColorARGB(m_IData, m_ImageWidth * m_ImageHeight)

            If GetSkewAngle = TorreZoStatus.OK Then

                With LockRect
                    .Top = 0
                    .Bottom = m_ImageHeight
                    .LeftRect = 0
                    .RightRect = m_ImageWidth
                End With
                BmpDataProc.Stride = GetStrideNext32(m_ImageWidth, 32)
                BmpDataProc.Scan0 = Vb6VarPtr(m_IData)

                ' With the user-buffer flag, GDI+ writes the pixels as 32-bit premultiplied ARGB
                ' into m_IData during the lock, so unlocking at once keeps the copy; HougCalc
                ' steps rows width elements apart, one element per pixel.
                GetSkewAngle = BitmapLockBits(nImageID, LockRect, ImageLockMode.ImageLockModeRead Or ImageLockMode.ImageLockModeUserInputBuf, PixelFormat.Format32bppPArgb, BmpDataProc, True)
                If GetSkewAngle = TorreZoStatus.OK Then
                    BitmapUnlockBits(nImageID, BmpDataProc)

                    '//start autodeskew
                    m_DCount = 2 * (m_ImageWidth + m_ImageHeight)
                    'simpliest find strait line

                    ReDim cHMatrix(0 To m_DCount * m_AngleCount)

                    ' There are 2 * (width + height) distance bins; for example, a 1000 by 800
                    ' image gives 3600 bins and 3600 * 150 + 1 cells.
                    HougCalc(m_IData)

                    ' Entries come sorted by votes, largest first; unfilled slots keep Count 0 and
                    ' are skipped below.
                    BestLines = GetTop(MAX_BEST_LINES)

                    Dim MaxDeviation, MinDeviation As Double
                    Dim SkewSum As Double
                    Dim SkewCount As Integer

                    MaxDeviation = BestLines(0).Alpha
                    MinDeviation = BestLines(0).Alpha

                    For iterator = 0 To MAX_BEST_LINES - 1
                        If BestLines(iterator).Count > 0 Then
                            SkewSum = SkewSum + BestLines(iterator).Alpha
                            SkewCount = SkewCount + 1
                            MaxDeviation = Math.Max(MaxDeviation, BestLines(iterator).Alpha)
                            MinDeviation = Math.Min(MinDeviation, BestLines(iterator).Alpha)
                        End If
                    Next

                    ' The skew is accepted only when the top angles holding votes (up to 10) lie
                    ' within 4 degrees of each other. Otherwise SkewAngle stays 0.
                    If SkewCount > 0 AndAlso Math.Abs(MaxDeviation - MinDeviation) < MAX_DEVIATION Then
                        SkewAngle = SkewSum / SkewCount
                        ' A mean smaller than the spread counts as no skew: angles 0.4 and 2.4
                        ' give mean 1.4 below spread 2.0, so the result is 0, while 1.0, 1.2 and
                        ' 1.4 keep 1.2.
                        If Math.Abs(SkewAngle) < Math.Abs(MaxDeviation - MinDeviation) Then
                            SkewAngle = 0
                        End If
                    End If

                End If

            End If

        Else
            GetSkewAngle = TorreZoStatus.Aborted
        End If

        ' The sine and cosine tables survive until the next call rebuilds them.
        m_IData = Nothing
        cHMatrix = Nothing

    End Function

    ''' <summary>
    ''' A cell enters only if it beats the current last entry, which it replaces, and one backward
    ''' pass of swaps moves it into place because the rest is already sorted. A cell that only ties
    ''' the last entry is not taken, so among equal counts the lower indices win.
    ''' </summary>
    Private Function GetTop(ByVal nLinesCount As Integer) As HougLine()

        Dim iLine As Integer
        Dim lY, lIndx As Integer
        Dim nlIter As Integer
        Dim n As Integer
        Dim Buffer As HougLine
        Dim Result() As HougLine

        ReDim Result(0 To nLinesCount)

        For iLine = LBound(cHMatrix) To UBound(cHMatrix)
            If (cHMatrix(iLine) > Result(nLinesCount - 1).Count) Then
                Result(nLinesCount - 1).Count = cHMatrix(iLine)
                Result(nLinesCount - 1).Index = iLine
                n = nLinesCount - 1
                If n > 0 Then
                    Do While n > 0
                        If (Result(n).Count > Result(n - 1).Count) Then
                            Buffer = Result(n)
                            Result(n) = Result(n - 1)
                            Result(n - 1) = Buffer
                        End If
                        n = n - 1
                    Loop
                End If
            End If
        Next
        For nlIter = 0 To nLinesCount - 1
            ' Taking the remainder by m_AngleCount recovers the angle index: flat index 452 with
            ' 150 angles gives row 3 and angle index 2, which is -14.6 degrees.
            lY = Result(nlIter).Index \ m_AngleCount
            lIndx = Result(nlIter).Index - lY * m_AngleCount

            Result(nlIter).Alpha = GetAlpha(lIndx)
        Next

        GetTop = Result

    End Function

    ''' <summary>
    ''' Only rows from a quarter to three quarters of the height are scanned, and columns 1 to width
    ''' - 2, so lNPix + 1 stays inside the row. A point votes where a dark pixel has a light right
    ''' neighbour.
    ''' </summary>
    Private Sub HougCalc(ByRef Idata() As ColorARGB)

        Dim lNPix As Integer
        Dim lU, lV As Integer

        Dim Y1, Y2 As Integer

        Y1 = m_ImageHeight / 4
        Y2 = m_ImageHeight * 3 / 4

        If m_PixelFormat = PixelFormat.Format1bppIndexed Then
            For lV = Y1 To Y2
                For lU = 1 To m_ImageWidth - 2
                    lNPix = lV * m_ImageWidth + lU
                    If (Idata(lNPix).Red = 0) AndAlso (Idata(lNPix + 1).Red <> 0) Then
                        Calc(lU, lV)
                    End If
                Next
            Next
        ElseIf m_GrayScaleImage = True Then
            For lV = Y1 To Y2
                For lU = 1 To m_ImageWidth - 2
                    lNPix = lV * m_ImageWidth + lU
                    ' Gray images are judged by the red channel alone, with 120 or less counting
                    ' as dark; other formats use IsBlackColor.
                    If (Idata(lNPix).Red <= 120) AndAlso (Idata(lNPix + 1).Red > 120) Then
                        Calc(lU, lV)
                    End If
                Next
            Next
        Else
            For lV = Y1 To Y2
                For lU = 1 To m_ImageWidth - 2
                    lNPix = lV * m_ImageWidth + lU
                    If (IsBlackColor(Idata(lNPix))) AndAlso (IsBlackColor(Idata(lNPix + 1)) = False) Then
                        Calc(lU, lV)
                    End If
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' For each angle a, the distance is y cos a - X sin a; for example, X 100 and y 200 at angle 0
    ''' give 200. Adding the width shifts negative distances into valid bins, and indices outside
    ''' the accumulator are dropped.
    ''' </summary>
    Private Sub Calc(ByVal X As Integer, ByVal y As Integer)

        Dim lAlpha As Integer
        Dim dblRo As Double
        Dim nRo As Integer
        Dim nCurPos As Integer

        For lAlpha = 0 To m_AngleCount - 1

            dblRo = (y * arCosBuff(lAlpha)) - (X * arSinBuff(lAlpha))
            nRo = dblRo + m_ImageWidth

            'assemble index
            nCurPos = nRo * m_AngleCount + lAlpha
            If nCurPos >= 0 And nCurPos <= UBound(cHMatrix) Then
                cHMatrix(nCurPos) = cHMatrix(nCurPos) + 1
            End If
        Next

    End Sub

    ''' <summary>
    ''' Weighted luminance below 140 counts as black; pure red gives 255 * 0.299 = 76.2 and is
    ''' black.
    ''' </summary>
    Private Function IsBlackColor(ByRef Color As ColorARGB) As Boolean
        Dim lColor As Double
        lColor = Color.Red * 0.299 + Color.Green * 0.587 + Color.Blue * 0.114
        IsBlackColor = (lColor < 140)
    End Function

    Private Function GetAlpha(ByVal Index As Integer) As Double
        GetAlpha = -MaxAngleOfResearch + (Index * ANGLE_STEP)
    End Function

    Public Sub New()
        MaxAngleOfResearch = MaxAngleOfResearchDefault
    End Sub


End Class
