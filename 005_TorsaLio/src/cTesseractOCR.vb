' Runs Tesseract OCR on a rectangular region of an image and turns the recognised characters into
' plain text or an invisible PDF text layer. The caller calls TesseractOCR first; it prepares a
' working bitmap, downscales it when the resolution is high, copies the region into an unmanaged
' buffer and hands that buffer to the native engine. The engine returns a block of native
' character records. DerefTesseractChars copies those records into managed structures, maps
' positions back to source-image pixels and applies size filters. GetFormatedText or DrawPDFOCR
' then consume the resulting array. m_ScaleInput links these steps, so the character calls must
' follow the TesseractOCR call that set it.
#If WIN64 Then
Imports TorsaLio.Tesseract3.GdPictureTesseract3Invokes
#Else
Imports TorsaLio.Tesseract3.GdPictureTesseract3Invokes
#End If
Imports System.IO
Imports System.Drawing.Imaging

''' <summary>
''' Owns one native engine handle from construction until Dispose. The handle is shared by every
''' call, so the methods are not meant to run at the same time on one instance.
''' </summary>
Friend NotInheritable Class cTesseractOCR
    Implements IDisposable

    ''' <summary>
    ''' Factor from source-image pixels to the pixels handed to the engine. TesseractOCR resets it
    ''' to 1, and getOptimalBitmap lowers it for high-resolution images. DerefTesseractChars later
    ''' divides by it to map positions back.
    ''' </summary>
    Private m_ScaleInput As Single = 1
    ''' <summary>
    ''' Native engine handle. Zero means there is no engine; ReleaseEngine clears it after deletion.
    ''' </summary>
    Private m_Engine As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Upper bound on the blank run that GetFormatedText will expand into spaces for one character.
    ''' </summary>
    Private Const MAX_BLANKS As Integer = 1000

    Private m_Disposed As Boolean = False
    ''' <summary>
    ''' Stored so the chosen segmentation context is kept alongside the engine it was applied to.
    ''' </summary>
    Private m_OCRContext As OCRContext

    ''' <summary>
    ''' Clears what the engine has adapted from earlier pages. The licence and DLL checks come
    ''' first, so a failure returns a status without touching the engine.
    ''' </summary>
    Friend Function TesseractOCRClearAdaptiveClassifier() As TorreZoStatus
        If CheckLicenseOCRTesseract() = False Then Return TorreZoStatus.InvalidLicense
        If EnableTesseract(True) = False Then Return TorreZoStatus.OCRTesseractDllRequired
        ClearAdaptiveClassifier(m_Engine)
        Return TorreZoStatus.OK
    End Function


    ''' <summary>
    ''' Clears the engine's current recognition state, behind the same licence and DLL checks as the
    ''' other entry points.
    ''' </summary>
    Friend Function TesseractOCRClear() As TorreZoStatus
        If CheckLicenseOCRTesseract() = False Then Return TorreZoStatus.InvalidLicense
        If EnableTesseract(True) = False Then
            Return TorreZoStatus.OCRTesseractDllRequired
        End If
        Clear(m_Engine)
        Return TorreZoStatus.OK
    End Function

    ''' <summary>
    ''' Reads the mean confidence straight from the engine with no checks, so it reflects whatever
    ''' recognition ran last on this handle.
    ''' </summary>
    Friend Function TesseractOCRMeanTextConf() As Integer
        Return MeanTextConf(m_Engine)
    End Function

    ''' <summary>
    ''' The attribute lets the Catch below also see access violations raised inside the native
    ''' engine (on .NET Framework). The engine's result pointer and count come back through out and
    ''' wcount, which the caller then passes to DerefTesseractChars. Every path frees the unmanaged
    ''' buffer and the working image it created.
    ''' </summary>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()> Friend Function TesseractOCR(ByVal nImage As Integer, ByVal LeftPos As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Dictionary As String, ByVal sDictionaryPath As String, ByVal charlist As String, ByRef out As IntPtr, ByRef wcount As Integer, ByVal PC As Integer, ByVal timeout_millisec As Integer) As TorreZoStatus

        Dim arBmpData As modTypes.BitmapData
        Dim ret As Integer

        ' Reset before getOptimalBitmap so a scale left over from an earlier call does not leak
        ' into this one.
        m_ScaleInput = 1

        'check the license
        If CheckLicenseOCRTesseract() = False Then Return TorreZoStatus.InvalidLicense

        'check if the Tesseract DLL exists
        If EnableTesseract(True) = False Then
            Return TorreZoStatus.OCRTesseractDllRequired
        End If
        ' Normalises the folder to backslashes with one trailing separator so the file name can be
        ' appended directly; for example "data/tess" becomes "data\tess\".
        sDictionaryPath = Replace(Trim(sDictionaryPath), "/", "\")
        If Right(sDictionaryPath, 1) <> "\" Then sDictionaryPath = sDictionaryPath & "\"


        ' The engine needs "<Dictionary>.traineddata" in that folder, so the call stops early with
        ' a status instead of failing inside native code.
        If IO.File.Exists(sDictionaryPath & Dictionary & ".traineddata") = False Then
            'dictionary not found
            Return TorreZoStatus.OCRDictionaryNotFound
        End If

        Dim rectImage As modTypes.RECT
        Dim bppImgSrc As Integer
        Dim nBmpSrc As IntPtr
        Dim thesold As Boolean
        Dim ResH As Single
        Dim ResV As Single

        ' Get a perfect 24bpp bmp in memory
        Dim stat As TorreZoStatus = getOptimalBitmap(nImage, bppImgSrc, thesold)

        ' getOptimalBitmap is called with thesold still False, so no 1bpp thresholding is
        ' requested on this path. The image it returns may be downscaled, so the region below is
        ' scaled by m_ScaleInput and then clipped.
        If stat = TorreZoStatus.OK Then
            TorreZoBitmapManager.GetVerticalResolution(bppImgSrc, ResV)
            TorreZoBitmapManager.GetHorizontalResolution(bppImgSrc, ResH)
            Dim h As Integer
            Dim w As Integer
            ' Calc optimal perfect 24bpp bmp size
            TorreZoBitmapManager.GetHeight(bppImgSrc, h)
            TorreZoBitmapManager.GetWidth(bppImgSrc, w)
            ' The region is moved into working-image pixels and clamped to the image. For example,
            ' with scale 1, w = 1000, LeftPos = 900 and Width = 300, Width becomes 1000 - 900 =
            ' 100. With scale 0.5, a Left of 400 becomes 200.
            Height = System.Math.Min(CInt(Height * m_ScaleInput), h)
            Width = System.Math.Min(CInt(Width * m_ScaleInput), w)
            LeftPos = LeftPos * m_ScaleInput
            Top = Top * m_ScaleInput
            If LeftPos < 0 Then LeftPos = 0
            If Top < 0 Then Top = 0
            If LeftPos + Width > w Then
                Width = w - LeftPos
            End If
            If Top + Height > h Then
                Height = h - Top
            End If

            arBmpData.Height = Height
            arBmpData.Width = Width

            ' The pixel format is read from the working image rather than assumed. A 1bpp source
            ' is cloned unchanged, so it is not always 24bpp.
            TorreZoBitmapManager.GetGdPictureImagePixelFormat(bppImgSrc, arBmpData.PixelFormat)

            ' The stride is computed for the clipped width and the format's bit depth. The buffer
            ' below is stride times Height bytes, which is what the lock call fills and the engine
            ' reads.
            arBmpData.stride = TorreZoBitmapManager.GetStrideSmaller(Width, TorreZoBitmapManager.GetPixelFormatBitDepth(arBmpData.PixelFormat))
            ' lock the source bitmaps to be processed
            rectImage.Top = Top
            rectImage.LeftRect = LeftPos
            rectImage.RightRect = Width
            rectImage.Bottom = Height
            ' Alloc memory
            nBmpSrc = System.Runtime.InteropServices.Marshal.AllocHGlobal(arBmpData.stride * Height)
            If nBmpSrc = IntPtr.Zero Then stat = TorreZoStatus.OutOfMemory
            If stat = TorreZoStatus.OK Then

                arBmpData.scan0 = nBmpSrc

                'extract the defined bitmap zone with the desired pixel format
                stat = TorreZoBitmapManager.BitmapLockBits(bppImgSrc, rectImage, 5, arBmpData.PixelFormat, arBmpData, True)

                If stat = TorreZoStatus.OK Then

                    ' Appending an empty string turns a Nothing charlist into "" before it is
                    ' UTF-8 encoded.
                    charlist = charlist & ""
                    'unlock tesseract
                    Unlock(25647, 98161, 18916, 31548)
                    'set passes count
                    Call SetPassCount(m_Engine, PC)

                    ' The engine is given the pixel pointer, width, height, bit depth, stride and
                    ' the working image's resolution. Any nonzero return becomes a generic error,
                    ' and an exception is mapped to a status instead of escaping.
                    Try
                        'OCR perform
                        If DoOCR(m_Engine, Dictionary, sDictionaryPath, WinApiInvokes.modWinapi.UTF8Encode(charlist), out,
                            ret, arBmpData.Width, arBmpData.Height, arBmpData.scan0,
                            TorreZoBitmapManager.GetPixelFormatBitDepth(arBmpData.PixelFormat),
                            arBmpData.stride, wcount, 0, 0, 0, 0, CInt(ResH), CInt(ResV), timeout_millisec, 0, 0, 0, 0, 0) <> 0 Then stat = TorreZoStatus.GenericError
                    Catch ex As Exception
                        stat = modHelper.ToGdPictureStatus(ex)
                    End Try
                    ' unlock the safe array and free the memory allocated
                    TorreZoBitmapManager.BitmapUnlockBits(bppImgSrc, arBmpData)
                    ' if the tesseract pulgin unlock failed
                    If ret = -2 Then
                        ' A ret of -2 from the engine makes the method show a blocking message
                        ' box. The returned status is still decided by the code above.
                        MsgBox("TorreZo Tesseract Plugin license needed ! " & vbCrLf & "Contact the TorreZo sales team to get a license KEY", MsgBoxStyle.Critical)
                    End If
                End If
                ' free the previously requested memory
                System.Runtime.InteropServices.Marshal.FreeHGlobal(nBmpSrc)
            End If
            ' The working copy created by getOptimalBitmap is disposed here. The caller's nImage
            ' is left alone.
            TorreZoBitmapManager.DisposeImage(bppImgSrc)
        End If
        Return stat
    End Function

    ''' <summary>
    ''' Writes the recognised words as invisible text onto the current PDF page and returns the same
    ''' words as a string. A word starts at the first character, at any character with blanks &gt;
    ''' 0, or on a line change. Each word is drawn at the left of its first character, with a size
    ''' that makes it span its box. XRes and YRes are pixel resolutions in dots per inch.
    ''' </summary>
    Friend Function DrawPDFOCR(ByRef arTesseractChar() As TESSERACTOCRPLUG_CHAR, ByVal nTesseractCharCount As Integer, ByRef oPDF As TesseractPdfOCR, ByVal XRes As Single, ByVal YRes As Single) As String

        Dim PdfWord As Boolean = True
        Dim i As Integer
        Dim LastLineNumber As Integer = 1
        Dim nFirstCharOfWord As Integer
        Dim sWord As String = ""
        Dim sPage As String = ""
        Dim fStartWord As Single
        Dim NewLine As Boolean = False
        ' Invisible mode places the text on the page without painting it.
        oPDF.PDF.SetTextMode(PdfTextMode.PdfTextModeInvisible)

        ' The font resource is added once and its name kept on oPDF, so later pages reuse it.
        If oPDF.FontResName = "" Then
            oPDF.FontResName = oPDF.PDF.GetNativePDF().AddType3FontFromNameU("Courier New",
                                                                             Internal.PDF.FontCharSet.DEFAULT_CHARSET,
                                                                             False, False, False,
                                                                             False, False, False, True)
        End If

        oPDF.PDF.GetNativePDF().SelectFont(oPDF.FontResName)

        ' Converts dots per inch into points per pixel. At 300 dpi the factor is 72 / 300 = 0.24,
        ' so a Left of 1000 px maps to 240 pt.
        XRes = 72 / XRes
        YRes = 72 / YRes
        For i = 0 To nTesseractCharCount - 1 Step 1
            If i <> 0 Then
                If arTesseractChar(i).blanks > 0 Then
                    PdfWord = True
                End If
            Else
                PdfWord = True
            End If
            If arTesseractChar(i).Line <> LastLineNumber Then
                NewLine = True
                PdfWord = True
            End If
            ' Starting a new word first draws the word collected so far, then starts a new one
            ' from character i. A trailing space is added to the finished word only when character
            ' i shares a line with the character after it.
            If PdfWord = True Then
                If i <> 0 Then
                    If i + 1 < nTesseractCharCount Then
                        If arTesseractChar(i).Line = arTesseractChar(i + 1).Line Then
                            sWord = sWord & " "
                        End If
                    End If

                    Dim fWordHeight As Single

                    fWordHeight = CalcWordHeight(arTesseractChar, nFirstCharOfWord, nTesseractCharCount, XRes, oPDF)

                    Dim wordX As Single = fStartWord
                    Dim wordy As Single = CalcWordPosY(arTesseractChar, nFirstCharOfWord, nTesseractCharCount, YRes, oPDF)

                    oPDF.PDF.SetTextSize(fWordHeight)
                    oPDF.PDF.DrawText(oPDF.FontResName, wordX, wordy, sWord)
                    sPage = sPage & sWord

                    If Len(sPage) > 0 And Right(sPage, 1) <> " " Then
                        sPage = sPage & " "
                    End If
                End If
                ' Only codes within the ChrW range are turned into text. Other codes give an empty
                ' word start and are skipped when appending.
                If arTesseractChar(i).char_code >= Int16.MinValue And arTesseractChar(i).char_code <= UInt16.MaxValue Then
                    sWord = ChrW(arTesseractChar(i).char_code)
                Else
                    sWord = ""
                End If
                nFirstCharOfWord = i
                fStartWord = arTesseractChar(i).Left * XRes
            Else

                If arTesseractChar(i).char_code >= Int16.MinValue And arTesseractChar(i).char_code <= UInt16.MaxValue Then
                    sWord = sWord & ChrW(arTesseractChar(i).char_code)
                End If
            End If
            LastLineNumber = arTesseractChar(i).Line
            PdfWord = False
            ' The last character flushes the word still being collected, since no later word start
            ' will draw it.
            If i = nTesseractCharCount - 1 Then
                If Len(sWord) > 0 Then

                    Dim fWordHeight As Single

                    fWordHeight = CalcWordHeight(arTesseractChar, nFirstCharOfWord, nTesseractCharCount, XRes, oPDF)

                    Dim wordX As Single = fStartWord
                    Dim wordy As Single = CalcWordPosY(arTesseractChar, nFirstCharOfWord, nTesseractCharCount, YRes, oPDF)

                    oPDF.PDF.SetTextSize(fWordHeight)
                    oPDF.PDF.DrawText(oPDF.FontResName, wordX, wordy, sWord)
                    sPage = sPage & sWord

                End If
            ElseIf NewLine Then
                ' On a line change, the finished word's trailing space is trimmed from the page
                ' text and replaced by a line break. The new word is appended later.
                If Len(sPage) > 0 Then
                    sPage = Trim(sPage) & vbNewLine
                End If
                NewLine = False
            End If
        Next i
        Return sPage
    End Function

    ''' <summary>
    ''' Builds plain text from the characters. It inserts one line break whenever Line rises above
    ''' the last seen value, starting from 1, and puts each character's blanks in front of it as
    ''' spaces.
    ''' </summary>
    Friend Function GetFormatedText(
        ByRef arTesseractChar() As TESSERACTOCRPLUG_CHAR,
        ByVal nTesseractCharCount As Integer
        ) As String
        Dim sbResult As New System.Text.StringBuilder(nTesseractCharCount)
        Dim NewLineNumber As Integer
        Dim LastLineNumber As Integer = 1
        ' NewLineNumber is still 0 here, so this tests the first element. A lone character with
        ' code 126 yields an empty result.
        If nTesseractCharCount = 1 AndAlso arTesseractChar(NewLineNumber).char_code = 126 Then
            Return ""
        End If
        For NewLineNumber = 0 To nTesseractCharCount - 1
            If LastLineNumber < arTesseractChar(NewLineNumber).Line Then
                LastLineNumber = arTesseractChar(NewLineNumber).Line
                sbResult.Append(vbNewLine)
            End If
            ' add the new char
            If arTesseractChar(NewLineNumber).char_code >= Int16.MinValue And arTesseractChar(NewLineNumber).char_code <= UInt16.MaxValue Then
                ' Blank counts of 1 to MAX_BLANKS become spaces. A count of 0, a negative count or
                ' a count above 1000 adds nothing.
                If arTesseractChar(NewLineNumber).blanks > 0 AndAlso arTesseractChar(NewLineNumber).blanks <= MAX_BLANKS Then
                    sbResult.Append(Space(arTesseractChar(NewLineNumber).blanks))
                End If
                sbResult.Append(ChrW(arTesseractChar(NewLineNumber).char_code))
            End If
        Next
        Return sbResult.ToString
    End Function


    ''' <summary>
    ''' Copies nWordsAdress, a native array of TesseractCharCount records, into TesseractChar. A
    ''' record is copied only if x0 &gt;= 0, 0 &lt;= x1 &lt; imgWidth and confidence &gt; 0; other
    ''' slots keep default zero values. Positions are then unscaled, and the size filters may shrink
    ''' both the array and the count.
    ''' </summary>
    Friend Sub DerefTesseractChars(
        ByVal nWordsAdress As IntPtr,
        ByRef TesseractCharCount As Integer,
        ByRef TesseractChar() As TESSERACTOCRPLUG_CHAR,
        ByVal CharFilters As TESSERACTOCRPLUG_CHAR_FILTERS,
        ByVal imgWidth As Integer
        )

        Dim CharParsingIndex As IntPtr
        Dim ts As Tesseract3.GdPictureTesseract3Invokes.TesseractChar
        Dim j As Integer
        If TesseractCharCount > 0 Then
            WinApiInvokes.modWinapi.GlobalLock(nWordsAdress)
            ReDim TesseractChar(TesseractCharCount - 1)
            For j = 0 To TesseractCharCount - 1 Step 1
                ' Records are laid out back to back, so record j starts Len(ts) * j bytes after
                ' the base address.
                CharParsingIndex = New IntPtr(nWordsAdress.ToInt64() + Len(ts) * j)
                ts = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(CharParsingIndex, GetType(Tesseract3.GdPictureTesseract3Invokes.TesseractChar)), Tesseract3.GdPictureTesseract3Invokes.TesseractChar)
                If ts.x0 >= 0 AndAlso ts.x1 >= 0 AndAlso ts.x1 < imgWidth AndAlso ts.confidence > 0 Then
                    TesseractChar(j).Left = ts.x0
                    TesseractChar(j).Right = ts.x1
                    TesseractChar(j).Top = ts.y0
                    TesseractChar(j).Bottom = ts.y1
                    TesseractChar(j).char_code = ts.char_code
                    TesseractChar(j).confidence = ts.confidence
                    TesseractChar(j).Line = ts.line
                    TesseractChar(j).blanks = ts.spaces
                End If
            Next
            WinApiInvokes.modWinapi.GlobalUnlock(nWordsAdress)
            ' Undoes the downscale from getOptimalBitmap so positions refer to the caller's image.
            ' It runs only after all records are read.
            If m_ScaleInput <> 1 Then
                ScaleTesseractCharsPos(TesseractChar, TesseractCharCount)
            End If

            ' Each call removes the first failing character and rescans from the start. The loop
            ' therefore ends only when a full pass finds nothing to remove.
            If CharFilters.MaxHeight <> 0 Or CharFilters.MaxWidth <> 0 Or CharFilters.MinHeight <> 0 Or CharFilters.MinWidth <> 0 Then
                Do
                Loop Until RemoveNextFiltredChar(TesseractCharCount, TesseractChar, CharFilters) = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Divides every box edge by m_ScaleInput. With a scale of 1/3, a Left of 100 becomes 300. The
    ''' result is stored back into the integer fields, so fractions are rounded.
    ''' </summary>
    Friend Sub ScaleTesseractCharsPos(ByRef TesseractChar() As TESSERACTOCRPLUG_CHAR, ByVal TesseractCharCount As Integer)
        Dim ChartindexNdx As Integer
        If TesseractCharCount > 0 Then
            For ChartindexNdx = 0 To TesseractCharCount - 1 Step 1
                TesseractChar(ChartindexNdx).Right = TesseractChar(ChartindexNdx).Right / m_ScaleInput
                TesseractChar(ChartindexNdx).Left = TesseractChar(ChartindexNdx).Left / m_ScaleInput
                TesseractChar(ChartindexNdx).Bottom = TesseractChar(ChartindexNdx).Bottom / m_ScaleInput
                TesseractChar(ChartindexNdx).Top = TesseractChar(ChartindexNdx).Top / m_ScaleInput
            Next
        End If
    End Sub

    ''' <summary>
    ''' Converts the context to an engine segmentation mode and applies it to the current engine
    ''' handle.
    ''' </summary>
    Friend Sub SetOCRContext(ByVal ctx As OCRContext)
        m_OCRContext = ctx
        Tesseract3.GdPictureTesseract3Invokes.SetOCRContext(m_Engine, OCRContext2tess_pageseg_mode(m_OCRContext))
    End Sub

    ' remove next char which match the char filters
    ' filters must be set to 0 if unused
    Private Function RemoveNextFiltredChar(
        ByRef TesseractCharCount As Integer,
        ByRef TesseractChar() As TESSERACTOCRPLUG_CHAR,
        ByVal CharFilters As TESSERACTOCRPLUG_CHAR_FILTERS
        ) As Boolean

        Dim LocalWidth As Integer
        Dim LocalHeight As Integer
        Dim ndxCharIndex As Integer
        Dim ndxCharArrayIndex As Integer

        ' Width and height are absolute edge differences, so swapped edges still measure
        ' correctly. A filter set to 0 or less is ignored.
        For ndxCharIndex = 0 To TesseractCharCount - 1 Step 1
            LocalWidth = System.Math.Abs(TesseractChar(ndxCharIndex).Right - TesseractChar(ndxCharIndex).Left)
            LocalHeight = System.Math.Abs(TesseractChar(ndxCharIndex).Bottom - TesseractChar(ndxCharIndex).Top)
            If LocalWidth > CharFilters.MaxWidth AndAlso CharFilters.MaxWidth > 0 Or LocalWidth < CharFilters.MinWidth AndAlso CharFilters.MinWidth > 0 Or LocalHeight > CharFilters.MaxHeight AndAlso CharFilters.MaxHeight > 0 Or LocalHeight < CharFilters.MinHeight AndAlso CharFilters.MinHeight > 0 Then

                ' Later entries shift down one slot over the whole array length, then the count
                ' drops by one.
                For ndxCharArrayIndex = ndxCharIndex To TesseractChar.Length - 2 Step 1
                    TesseractChar(ndxCharArrayIndex) = TesseractChar(ndxCharArrayIndex + 1)
                Next

                TesseractCharCount = TesseractCharCount - 1
                If TesseractCharCount > 0 Then
                    ReDim Preserve TesseractChar(TesseractCharCount)
                End If

                Return True
            End If
        Next

        Return False
    End Function

    ' Calc text height for word
    Private Function CalcWordHeight(ByRef arTesseractChar() As TESSERACTOCRPLUG_CHAR, ByVal Start As Integer, ByVal nTesseractCharCount As Integer, ByVal scale As Single, ByRef opdf As TesseractPdfOCR) As Single
        ' Collects the word from Start: same line, and after Start no character with blanks. Its
        ' width runs from the first character's Left to the last usable character's Right, in
        ' points. The PDF is then asked for the font height that makes this text fill that width.
        Dim ndx As Integer
        Dim fWordWidth As Single
        Dim fWordHeight As Single
        Dim PdfWord As Boolean = True
        ndx = Start
        Dim LineNumber As Integer = arTesseractChar(Start).Line
        Dim LastChar As Integer
        Dim sWord As String = ""
        fWordWidth = 0
        While PdfWord
            If ndx < nTesseractCharCount Then
                If arTesseractChar(ndx).Line = LineNumber Then
                    If ndx > Start Then
                        If arTesseractChar(ndx).blanks <> 0 Then
                            PdfWord = False
                        End If
                    End If
                    If PdfWord Then
                        If arTesseractChar(ndx).char_code >= Int16.MinValue And arTesseractChar(ndx).char_code <= UInt16.MaxValue Then
                            sWord = sWord & ChrW(arTesseractChar(ndx).char_code)
                            LastChar = ndx
                        End If
                    End If
                Else
                    PdfWord = False
                End If
            Else
                PdfWord = False
            End If
            ndx = ndx + 1
        End While
        fWordWidth = (arTesseractChar(LastChar).Right - arTesseractChar(Start).Left) * scale
        fWordHeight = opdf.PDF.GetNativePDF().GetFontHeightForTextWidth(sWord, fWordWidth, opdf.FontResName)
        Return fWordHeight
    End Function

    Private Function CalcWordPosY(ByRef arTesseractChar() As TESSERACTOCRPLUG_CHAR, ByVal Start As Integer, ByVal nTesseractCharCount As Integer, ByVal scale As Single, ByRef opdf As TesseractPdfOCR) As Single
        Dim ndx As Integer
        Dim LineNumber As Integer
        Dim BaseLine As Double = 0
        Dim ValideCharCount As Integer = 0
        LineNumber = arTesseractChar(Start).Line
        For ndx = Start To nTesseractCharCount - 1
            ' Averages the Bottom edges of the word's characters, excluding codes 112, 113, 106
            ' and 103. The average is flipped into PDF coordinates, which count upward from the
            ' page bottom. For example, a page height of 792 with bottoms averaging 1000 px at
            ' 0.24 gives 792 - 240 = 552.
            If (arTesseractChar(ndx).Line = LineNumber And arTesseractChar(ndx).blanks = 0) Or ndx = Start Then
                If Not (arTesseractChar(ndx).char_code = 112 OrElse arTesseractChar(ndx).char_code = 113 OrElse arTesseractChar(ndx).char_code = 106 OrElse arTesseractChar(ndx).char_code = 103) Then
                    ValideCharCount += 1
                    BaseLine += arTesseractChar(ndx).Bottom
                End If
            Else
                Exit For
            End If
        Next
        ' If every character was excluded, the start character's Bottom is used so no division by
        ' zero occurs.
        If ValideCharCount = 0 Then
            Return opdf.PDF.GetPageHeight - (arTesseractChar(Start).Bottom * scale)
        End If
        Return opdf.PDF.GetPageHeight - ((BaseLine / ValideCharCount) * scale)

    End Function

    ''' <summary>
    ''' Zeroing the handle makes a second call skip DeleteEngine.
    ''' </summary>
    Private Sub ReleaseEngine()
        If m_Engine <> IntPtr.Zero Then
            DeleteEngine(m_Engine)
        End If
        m_Engine = IntPtr.Zero
    End Sub

    ''' <summary>
    ''' A new engine starts in the document segmentation context.
    ''' </summary>
    Private Sub NewEngine()
        m_Engine = Tesseract3.GdPictureTesseract3Invokes.NewEngine()
        SetOCRContext(OCRContext.OCRContextDocument)
    End Sub

    ''' <summary>
    ''' m_Disposed makes repeated Dispose calls release the engine only once.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)

        If Not m_Disposed Then
            ReleaseEngine()
        End If
        m_Disposed = True
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Friend Sub New()
        NewEngine()
    End Sub

    ''' <summary>
    ''' Produces a new working image and leaves nImage untouched. If both resolutions exceed 400, it
    ''' is resized by 200 / max resolution; for example, 600 dpi gives a scale of 1/3, so 3000 px
    ''' becomes 1000 px at 24bpp. Otherwise, images that are not 1bpp are converted to 24bpp and
    ''' 1bpp images are cloned. The thresold flag also converts the result to 1bpp, and the image is
    ''' released if that conversion fails.
    ''' </summary>
    Private Function getOptimalBitmap(ByRef nImage As Integer, ByRef NewBitmap As Integer, ByVal thresold As Boolean) As TorreZoStatus
        Dim bpp As Integer
        Dim iStat As TorreZoStatus = TorreZoStatus.OK
        Dim resH As Single
        Dim resV As Single
        Dim GdImaging As New TorreZoImaging

        TorreZoBitmapManager.GetBitDepth(nImage, bpp)

        Dim ResH_Temp As Single
        TorreZoBitmapManager.GetVerticalResolution(nImage, ResH_Temp)
        TorreZoBitmapManager.GetHorizontalResolution(nImage, resV)
        If ResH_Temp > 400 And resV > 400 Then
            m_ScaleInput = 200 / System.Math.Max(ResH_Temp, resV)
            Dim newWidth As Integer
            Dim newHeight As Integer
            newWidth = GdImaging.GetWidth(nImage) * m_ScaleInput
            newHeight = GdImaging.GetHeight(nImage) * m_ScaleInput
            GdImaging.GetResizedGdPictureImageInternal(nImage, NewBitmap, newWidth, newHeight, System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic, PixelFormat.Format24bppRgb, False)

            If NewBitmap <> 0 Then
                If thresold Then
                    iStat = GdImaging.ConvertTo1BppAT(NewBitmap)
                    If iStat <> TorreZoStatus.OK Then
                        Call GdImaging.ReleaseGdPictureImage(NewBitmap)
                        NewBitmap = 0
                    End If
                End If
            Else
                iStat = TorreZoStatus.OutOfMemory
            End If
        Else
            If bpp <> 1 Then
                iStat = TorreZoBitmapManager.ConvertPixelFormat(nImage, PixelFormat.Format24bppRgb, True, NewBitmap, True, False)
                If thresold And iStat = TorreZoStatus.OK Then
                    iStat = GdImaging.ConvertTo1BppAT(NewBitmap)
                    If iStat <> TorreZoStatus.OK Then
                        Call GdImaging.ReleaseGdPictureImage(NewBitmap)
                        NewBitmap = 0
                    End If
                End If
            Else
                NewBitmap = GdImaging.CreateClonedGdPictureImageI(nImage)
                iStat = GdImaging.GetStat
            End If
        End If
        ' The helper object is disposed on every path. The image it produced belongs to the caller
        ' through NewBitmap.
        GdImaging.Dispose()
        Return iStat
    End Function

    ''' <summary>
    ''' Maps the context to the Tesseract page segmentation mode number, passed as a string. An
    ''' unknown context falls back to mode 3, fully automatic segmentation.
    ''' </summary>
    Private Function OCRContext2tess_pageseg_mode(ctx As OCRContext) As String
        Select Case ctx
            Case OCRContext.OCRContextDocument
                Return "3"
            Case OCRContext.OCRContextSingleColumn
                Return "4"
            Case OCRContext.OCRContextSingleBlock
                Return "6"
            Case OCRContext.OCRContextSingleBlockVertical
                Return "5"
            Case OCRContext.OCRContextSingleLine
                Return "7"
            Case OCRContext.OCRContextSingleWord
                Return "8"
            Case OCRContext.OCRContextSingleWordCircle
                Return "9"
            Case OCRContext.OCRContextSingleChar
                Return "10"
            Case Else
                Return "3"
        End Select
    End Function
End Class
