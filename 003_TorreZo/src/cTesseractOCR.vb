' Wraps a native OCR library and turns its per-character results into PDF text and plain text.
' EnableTesseractPlug fixes how the native code is reached, and m_LibraryAccessMode records the
' choice: entry points fetched from a dynamically loaded module and called through delegates, or
' functions declared in modTesseractOCR. The engine returns character records at a native address.
' DerefTesseractChars copies them into a managed array, undoes any downscaling that ScaleBitmap
' recorded in m_ScaleInput, and drops characters outside the size filters. DrawPDFOCR then groups
' the records into words and draws each one into a cPDF page, using CalcWordPosY and
' CalcWordHeight for placement and size. GetFormatedText rebuilds the same records as plain lines.
' TesseractOCRDisposeEngine clears the engine and unloads the module so it can be loaded again
' later.
Imports System.Runtime.InteropServices
Imports TorreZo.GdPdfPlug.Runtime.InteropServices.ComTypes

Class cTesseractOCR

    ''' <summary>
    ''' LAMUnknown holds until EnableTesseractPlug succeeds. LAMLoadLibrary means the entry points
    ''' came from GetProcAddress on a module loaded at run time. LAMDeclare means the declared
    ''' functions in modTesseractOCR answered.
    ''' </summary>
    Private Enum LibraryAccessMode
        LAMUnknown = -1
        LAMLoadLibrary = 0
        LAMDeclare = 1
    End Enum

    ''' <summary>
    ''' These signatures are used with Marshal.GetDelegateForFunctionPointer on the m_h pointers and
    ''' must match the exports. The number after @ in each export name is the stdcall argument size.
    ''' _OCR takes 23 four-byte parameters, so 23 × 4 = 92. _UNLOCK takes 4, giving 16, and
    ''' _PASSCOUNT takes 1, giving 4.
    ''' </summary>
    Private Delegate Function _OCR(ByVal lang As String, ByVal datapath As String, ByVal charlist As String, ByRef [out] As IntPtr, ByRef ocrerrcode As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal bits As IntPtr, ByVal bpp As Integer, ByVal stride As Integer, ByRef wcount As Integer, ByVal LeftPos As Integer, ByVal RightPos As Integer, ByVal Top As Integer, ByVal Bottom As Integer, ByVal res1 As Integer, ByVal res2 As Integer, ByVal res3 As Integer, ByVal res4 As Integer, ByVal res5 As Integer, ByVal res6 As Integer, ByVal res7 As Integer, ByVal res8 As Integer) As Integer
    Private Delegate Sub _REINIT()
    Private Delegate Sub _UNLOCK(ByVal k1 As Integer, ByVal k2 As Integer, ByVal k3 As Integer, ByVal k4 As Integer)
    Private Delegate Sub _CLEAR()
    Private Delegate Function _WCOUNT() As Integer
    Private Delegate Function _LASTERROR() As Integer
    Private Delegate Function _WORDSADR() As Integer
    Private Delegate Function _PASSCOUNT(ByVal PassCount As Integer) As Integer
    ''' <summary>
    ''' Holds the factor by which ScaleBitmap shrank the input image, where 1.0 means unscaled.
    ''' Character coordinates are divided by it to map them back to the original pixels. At 600 dpi
    ''' the factor is 200/600 ≈ 0.333, so a Left of 100 becomes about 300.
    ''' </summary>
    Private m_ScaleInput As Single = 1.0F

    Private LastImage As IntPtr


    Private m_LibraryAccessMode As LibraryAccessMode = LibraryAccessMode.LAMUnknown
    ''' <summary>
    ''' Holds the module handle from LoadLibrary and stays Nothing in declared mode. The m_h
    ''' entry-point fields below are valid only while this handle is loaded.
    ''' </summary>
    Private m_TesseractLib As IntPtr = Nothing
    Private m_hCLEAR As IntPtr = Nothing
    Private m_hOCR As IntPtr = Nothing
    Private m_hREINIT As IntPtr = Nothing
    Private m_hUNLOCK As IntPtr = Nothing
    Private m_hWCOUNT As IntPtr = Nothing
    Private m_hLASTERROR As IntPtr = Nothing
    Private m_hWORDSADR As IntPtr = Nothing
    Private m_hPASSCOUNT As IntPtr = Nothing

    Public Function TesseractOCRClear() As TorreZoStatus

        ' Returns Aborted only when there is no module handle and the declared functions are not
        ' in use, which is the state before a successful EnableTesseractPlug.
        If m_TesseractLib = Nothing And m_LibraryAccessMode <> LibraryAccessMode.LAMDeclare Then
            Return TorreZoStatus.Aborted
        End If

        Select Case m_LibraryAccessMode
            Case LibraryAccessMode.LAMLoadLibrary
                ' A _CLEAR delegate is built around the stored pointer on each call and invoked
                ' late-bound.
                Marshal.GetDelegateForFunctionPointer(Me.m_hCLEAR, GetType(_CLEAR)).DynamicInvoke()
            Case LibraryAccessMode.LAMDeclare
                modTesseractOCR.TesseractCLEAR_()
        End Select

        Return TorreZoStatus.OK

    End Function

    ''' <summary>
    ''' Acts only in LAMLoadLibrary mode. In declared mode there is no handle, so the method returns
    ''' OCRTesseractDllRequired and the mode stays LAMDeclare.
    ''' </summary>
    Public Function TesseractOCRDisposeEngine() As TorreZoStatus

        If m_TesseractLib = Nothing Then
            Return TorreZoStatus.OCRTesseractDllRequired
        End If

        If m_TesseractLib <> Nothing Then

            ' Clearing has to come before FreeLibrary, because m_hCLEAR points into the module and
            ' is meaningless once the module is unloaded.
            Me.TesseractOCRClear()

            FreeLibrary(m_TesseractLib)

            Me.m_TesseractLib = Nothing
            Me.m_hCLEAR = Nothing
            Me.m_hOCR = Nothing
            Me.m_hREINIT = Nothing
            Me.m_hUNLOCK = Nothing
            Me.m_hWCOUNT = Nothing
            Me.m_hLASTERROR = Nothing
            Me.m_hWORDSADR = Nothing
            Me.m_hPASSCOUNT = Nothing
            ' Resetting the mode to LAMUnknown lets a later EnableTesseractPlug load the module
            ' again.
            Me.m_LibraryAccessMode = LibraryAccessMode.LAMUnknown
        End If

        Return TorreZoStatus.OK

    End Function

    ''' <summary>
    ''' Walks the records in order. A new word starts at the first record, at any later record with
    ''' blanks &gt; 0, or when the line number changes. At each new word the finished word is drawn
    ''' and appended to the returned page text. Example: "H", "i" (blanks 0) and then "y" (blanks 1)
    ''' on one line: "Hi" is drawn when "y" arrives, and "y" starts the next word.
    ''' </summary>
    Public Function DrawPDFOCR(ByRef arTesseractChar() As modTesseractOCR.TESSERACTOCRPLUG_CHAR, ByVal nTesseractCharCount As Integer, ByRef oPDF As cPDF, ByVal PDFImageID As Integer) As String

        Dim n As Integer

        Dim m_Word As String = ""
        Dim m_Word_pos As Single
        Dim m_Word_start As Integer

        Dim bFirst As Boolean = True
        Dim bNewline As Boolean = False

        ' Starts at 1, so line numbers are compared as 1-based. A first record on another line
        ' only sets bNewline, which has no effect while the page text is still empty.
        Dim nCurrentLine As Integer = 1

        Dim m_PageText = ""

        For n = 0 To nTesseractCharCount - 1

            If n <> 0 Then
                If arTesseractChar(n).blanks > 0 Then
                    bFirst = True
                End If
            Else
                bFirst = True
            End If

            If arTesseractChar(n).Line <> nCurrentLine Then

                bNewline = True
                bFirst = True
            End If
            ' At a boundary other than the first record, the pending word is flushed before the
            ' current record starts the next one.
            If bFirst Then
                If n <> 0 Then
                    ' The flushed word gets a trailing space when the record starting the next
                    ' word and the one after it share a line. The test n + 1 < count - 1 means no
                    ' space is added for the last two positions.
                    If n + 1 < nTesseractCharCount - 1 Then
                        If arTesseractChar(n).Line = arTesseractChar(n + 1).Line Then
                            m_Word = m_Word & " "
                        End If
                    End If

                    ' X is the word's first Left in points. Y uses the vertical resolution and the
                    ' font size uses the horizontal one. Font index 1 here matches the index
                    ' CalcWordHeight measures with.
                    oPDF.DrawText(m_Word_pos, Me.CalcWordPosY(arTesseractChar, m_Word_start, nTesseractCharCount, oPDF.ImageResY(PDFImageID), oPDF), m_Word, 1, CalcWordHeight(arTesseractChar, m_Word_start, nTesseractCharCount, CInt(oPDF.ImageResX(PDFImageID)), oPDF))
                    m_PageText = m_PageText & m_Word
                    ' A separator follows each word unless one is already there. It is removed by
                    ' Trim when a newline is added.
                    If Len(m_PageText) > 0 And Right(m_PageText, 1) <> " " Then m_PageText = m_PageText & " "
                End If
                ' ChrW accepts only -32768 to 65535 and throws outside that range, so such codes
                ' yield an empty word start. Negative values map to the upper half of the UTF-16
                ' range.
                If arTesseractChar(n).char_code >= -32768 And arTesseractChar(n).char_code <= 65535 Then
                    m_Word = ChrW(arTesseractChar(n).char_code)
                Else
                    m_Word = ""
                End If
                m_Word_start = n
                ' Converts pixels to points as pixels / dpi × 72. Example: Left 300 at 300 dpi
                ' gives 72 pt, one inch from the left edge.
                m_Word_pos = arTesseractChar(n).Left / oPDF.ImageResX(PDFImageID) * 72

            Else
                If arTesseractChar(n).char_code >= -32768 And arTesseractChar(n).char_code <= 65535 Then m_Word = m_Word & ChrW(arTesseractChar(n).char_code)

            End If

            nCurrentLine = arTesseractChar(n).Line
            ' Clearing bFirst makes the next record append to this word unless a boundary sets it
            ' again.
            bFirst = False

            ' No later boundary will flush the last word, so it is drawn here, and newline
            ' handling is skipped for the final record.
            If n = nTesseractCharCount - 1 Then
                If Len(m_Word) > 0 Then
                    oPDF.DrawText(m_Word_pos, Me.CalcWordPosY(arTesseractChar, m_Word_start, nTesseractCharCount, oPDF.ImageResY(PDFImageID), oPDF), m_Word, 1, CalcWordHeight(arTesseractChar, m_Word_start, nTesseractCharCount, CInt(oPDF.ImageResX(PDFImageID)), oPDF))
                    m_PageText = m_PageText & m_Word
                End If
            Else
                ' The line changed at this record, and the current word has not been appended yet.
                ' The newline therefore lands between the previous word and this one, after Trim
                ' strips the pending trailing space (and any leading spaces).
                If bNewline Then
                    If Len(m_PageText) > 0 Then m_PageText = Trim(m_PageText) & vbNewLine
                    bNewline = False
                End If
            End If

        Next

        Return m_PageText
    End Function

    ''' <summary>
    ''' Adds one newline each time the line number rises, even when it jumps by more than one, and
    ''' inserts blanks spaces before a character. A result of exactly one record with code 126 gives
    ''' an empty string.
    ''' </summary>
    Public Function GetFormatedText(ByRef arTesseractChar() As modTesseractOCR.TESSERACTOCRPLUG_CHAR, ByVal nTesseractCharCount As Integer) As String
        Dim n As Integer
        Dim PageText As String = ""
        Dim CurrentTextLine As Integer = 1

        ' n is still 0 here, so the test reads the first record.
        If nTesseractCharCount = 1 And arTesseractChar(n).char_code = 126 Then
            Return ""
        End If

        For n = 0 To nTesseractCharCount - 1

            ' Only an increase counts; a record with a lower line number adds no newline.
            If CurrentTextLine < arTesseractChar(n).Line Then
                CurrentTextLine = arTesseractChar(n).Line
                PageText = PageText & vbNewLine
            End If

            If arTesseractChar(n).char_code >= -32768 And arTesseractChar(n).char_code <= 65535 Then
                If arTesseractChar(n).blanks > 0 Then
                    PageText = PageText & Space(CInt(Math.Abs(arTesseractChar(n).blanks)))
                End If
                PageText = PageText & ChrW(arTesseractChar(n).char_code)
            End If

        Next

        Return PageText

    End Function

    ''' <summary>
    ''' Copies TesseractCharCount records from the native address into a freshly sized array, then
    ''' rescales and filters them. The count is ByRef because filtering lowers it. A count of zero
    ''' or less returns at once and leaves the array as it was.
    ''' </summary>
    Public Sub DerefTesseractChars(ByVal nWordsAdress As IntPtr, ByRef TesseractCharCount As Integer, ByRef TesseractChar() As modTesseractOCR.TESSERACTOCRPLUG_CHAR, ByVal CharFilters As modTesseractOCR.TESSERACTOCRPLUG_CHAR_FILTERS)
        If TesseractCharCount <= 0 Then Exit Sub

        GlobalLock(nWordsAdress)
        ReDim TesseractChar(TesseractCharCount - 1)
        ' The byte count is the VB record size from Len times the count, so the
        ' TESSERACTOCRPLUG_CHAR layout must match the native record exactly. The copy is bracketed
        ' by GlobalLock and GlobalUnlock on the same address.
        CopyMemoryPtrToPtr(modHelper.Vb6VarPtr(TesseractChar), nWordsAdress, Len(TesseractChar(0)) * TesseractCharCount)
        GlobalUnlock(nWordsAdress)

        ' Runs only after ScaleBitmap changed the factor from 1.0.
        If m_ScaleInput <> 1.0F Then
            ScaleTesseractCharsPos(TesseractChar, TesseractCharCount)
        End If

        ' A zero limit is inactive. Each call removes at most one record and the loop repeats
        ' until a pass removes none, because removal shifts later records down and the scan must
        ' restart.
        If CharFilters.MaxHeight <> 0 Or CharFilters.MaxWidth <> 0 Or
           CharFilters.MinHeight <> 0 Or CharFilters.MinWidth <> 0 Then

            Dim InvalidCharRemoved As Boolean
            Do
                InvalidCharRemoved = RemoveNextFiltredChar(TesseractCharCount, TesseractChar, CharFilters)
            Loop Until InvalidCharRemoved = False
        End If

    End Sub

    ''' <summary>
    ''' Divides all four edges by m_ScaleInput. CShort rounds to the nearest integer and throws
    ''' OverflowException if the result leaves -32768 to 32767. Example: Left 100 with factor 0.5
    ''' becomes 200.
    ''' </summary>
    Public Sub ScaleTesseractCharsPos(ByRef TesseractChar() As modTesseractOCR.TESSERACTOCRPLUG_CHAR, ByRef TesseractCharCount As Integer)
        If TesseractCharCount <= 0 Then Exit Sub

        Dim nChar As Integer

        For nChar = 0 To TesseractCharCount - 1
            TesseractChar(nChar).Right = CShort(CSng(TesseractChar(nChar).Right / Me.m_ScaleInput))
            TesseractChar(nChar).Left = CShort(CSng(TesseractChar(nChar).Left / Me.m_ScaleInput))
            TesseractChar(nChar).Bottom = CShort(CSng(TesseractChar(nChar).Bottom / Me.m_ScaleInput))
            TesseractChar(nChar).Top = CShort(CSng(TesseractChar(nChar).Top / Me.m_ScaleInput))
        Next


    End Sub

    ''' <summary>
    ''' Finds the first record whose width or height breaks an active (positive) limit, using the
    ''' absolute edge differences. It shifts later records down by one and shrinks both the count
    ''' and the array. Returns True only when something was removed. Example: MaxHeight 40, Top 10
    ''' and Bottom 60 give height 50, so the record is removed.
    ''' </summary>
    Private Function RemoveNextFiltredChar(ByRef TesseractCharCount As Integer, ByRef TesseractChar() As modTesseractOCR.TESSERACTOCRPLUG_CHAR, ByVal CharFilters As modTesseractOCR.TESSERACTOCRPLUG_CHAR_FILTERS) As Boolean
        Dim CharWidth As Integer
        Dim CharHeight As Integer
        Dim nChar As Integer
        Dim Cent As Integer
        Dim RemoveExecuted As Boolean = False

        For nChar = 0 To TesseractCharCount - 1
            CharWidth = Math.Abs(CShort(TesseractChar(nChar).Right - TesseractChar(nChar).Left))
            CharHeight = Math.Abs(CShort(TesseractChar(nChar).Bottom - TesseractChar(nChar).Top))

            If (CharWidth > CharFilters.MaxWidth And CharFilters.MaxWidth > 0) Or
               (CharWidth < CharFilters.MinWidth And CharFilters.MinWidth > 0) Or
               (CharHeight > CharFilters.MaxHeight And CharFilters.MaxHeight > 0) Or
               (CharHeight < CharFilters.MinHeight And CharFilters.MinHeight > 0) Then

                ' Length equals the count here, because DerefTesseractChars sizes the array to the
                ' count and each removal resizes it to the new count.
                For Cent = nChar To TesseractChar.Length - 2
                    TesseractChar(Cent) = TesseractChar(Cent + 1)
                Next Cent

                TesseractCharCount = TesseractCharCount - 1
                ' When the last record goes, the array keeps one stale element, but a count of 0
                ' makes every loop over it skip that element.
                If TesseractCharCount > 0 Then
                    ReDim Preserve TesseractChar(TesseractCharCount - 1)
                End If
                RemoveExecuted = True
                Exit For
            End If
        Next nChar

        Return RemoveExecuted
    End Function

    ''' <summary>
    ''' Collects the word from Start until a later record has blanks or the line changes. It then
    ''' raises the font size from 0.1 in 0.1 steps until the measured text width reaches the word's
    ''' pixel span in points. The step is added before the loop exits, so the returned size is 0.1
    ''' above the first size that reached the target. Example: a span of 600 px at 300 dpi gives a
    ''' target of 144 pt.
    ''' </summary>
    Private Function CalcWordHeight(ByRef arTesseractChar() As modTesseractOCR.TESSERACTOCRPLUG_CHAR, ByVal Start As Integer, ByVal nTesseractCharCount As Integer, ByVal Xres As Single, ByRef opdf As cPDF) As Single
        Dim n As Integer
        Dim bCalc As Boolean = True

        Dim nWordLine As Integer
        Dim nWordWidth As Single
        Dim nMaxWordWidth As Double
        Dim hFontHeight As Single

        Dim nLastChar As Integer = Nothing

        Dim m_Word As String = ""

        'on calcul avec d'abord le nombre de pixel

        nWordLine = arTesseractChar(Start).Line
        n = Start

        While bCalc
            If n < nTesseractCharCount Then
                If arTesseractChar(n).Line = nWordLine Then
                    If n > Start Then
                        If arTesseractChar(n).blanks <> 0 Then
                            bCalc = False
                        End If
                    End If
                    If bCalc Then
                        If arTesseractChar(n).char_code >= -32768 And arTesseractChar(n).char_code <= 65535 Then
                            m_Word = m_Word & ChrW(arTesseractChar(n).char_code)
                            nLastChar = n
                        End If
                    End If
                Else
                    bCalc = False
                End If
            Else
                bCalc = False
            End If
            n = n + 1
        End While

        hFontHeight = 0.1
        ' The span runs from the first record's Left to the last collected record's Right,
        ' converted as pixels / Xres × 72.
        nMaxWordWidth = CShort(arTesseractChar(nLastChar).Right - arTesseractChar(Start).Left) / Xres * 72

        bCalc = True
        Dim OldWidth As Single = -1
        While bCalc

            nWordWidth = opdf.TextWidth(m_Word, 1, hFontHeight)

            ' Stops if two consecutive sizes measure the same width, since a width that no longer
            ' grows would never reach the target.
            If nWordWidth <> OldWidth Then

                bCalc = nWordWidth < nMaxWordWidth
                OldWidth = nWordWidth
                hFontHeight = hFontHeight + 0.1
            Else
                bCalc = False
            End If

        End While

        Return hFontHeight
    End Function

    ''' <summary>
    ''' Averages the Bottom edge of the word's records and converts it to a PDF Y coordinate.
    ''' Records with codes 103, 106, 112 and 113 (g, j, p, q) are left out of the average.
    ''' </summary>
    Private Function CalcWordPosY(ByRef arTesseractChar() As modTesseractOCR.TESSERACTOCRPLUG_CHAR, ByVal Start As Integer, ByVal nTesseractCharCount As Integer, ByVal Yres As Single, ByRef opdf As cPDF) As Single
        Dim n As Integer
        Dim CurrentWordLine As Integer

        CurrentWordLine = arTesseractChar(Start).Line

        Dim CountedChar As Integer = 0
        Dim cumul As Double = 0
        Dim WordY As Single
        For n = Start To nTesseractCharCount - 1
            ' Start is always taken, even if it has blanks. Later records count only while they
            ' stay on the same line with blanks of 0.
            If (arTesseractChar(n).Line = CurrentWordLine And arTesseractChar(n).blanks = 0) Or n = Start Then
                If arTesseractChar(n).char_code = 112 Or arTesseractChar(n).char_code = 113 Or arTesseractChar(n).char_code = 106 Or arTesseractChar(n).char_code = 103 Then
                    'continue
                Else
                    CountedChar = CountedChar + 1
                    cumul = cumul + arTesseractChar(n).Bottom
                End If
            Else
                Exit For
            End If
        Next
        ' If every record was left out, Start's own Bottom is used. Y is flipped as PaperHeight
        ' minus points because PDF Y grows upward while image rows grow downward. Example: Bottom
        ' 300 px at 300 dpi on a 792 pt page gives 720.
        If CountedChar = 0 Then
            WordY = opdf.PaperHeight - (arTesseractChar(Start).Bottom / Yres * 72)
        Else
            WordY = opdf.PaperHeight - ((cumul / CountedChar) / Yres * 72)
        End If

        Return WordY

    End Function

    ''' <summary>
    ''' Does anything only while the mode is LAMUnknown. It first tries to load the module and
    ''' resolve all eight entry points. If the module cannot be loaded, it probes the declared
    ''' functions with an UNLOCK call and shows a message if that fails. Returns True when either
    ''' mode is established.
    ''' </summary>
    Private Function EnableTesseractPlug() As Boolean

        If m_LibraryAccessMode = LibraryAccessMode.LAMUnknown Then

            m_TesseractLib = LoadLibrary("TorreZo.NET.ocr.tesseract.dll")

            If m_TesseractLib <> Nothing Then
                m_LibraryAccessMode = LibraryAccessMode.LAMLoadLibrary
            End If

            If m_LibraryAccessMode = LibraryAccessMode.LAMLoadLibrary Then

                Try
                ' The names carry the stdcall decoration. A missing entry point frees the
                ' library, returns the mode to LAMUnknown and rethrows.
                Me.m_hOCR = GetProcAddress(Me.m_TesseractLib, "_OCR@92")
                If m_hOCR = Nothing Then
                    Throw New Exception("Can't find _OCR@92 entry point of the TorreZo.NET.ocr.tesseract.dll library !")
                End If

                Me.m_hREINIT = GetProcAddress(Me.m_TesseractLib, "_REINIT@0")
                If m_hREINIT = Nothing Then
                    Throw New Exception("Can't find _REINIT@0 entry point of the TorreZo.NET.ocr.tesseract.dll library !")
                End If

                Me.m_hUNLOCK = GetProcAddress(Me.m_TesseractLib, "_UNLOCK@16")
                If m_hUNLOCK = Nothing Then
                    Throw New Exception("Can't find _UNLOCK@16 entry point of the TorreZo.NET.ocr.tesseract.dll library !")
                End If

                Me.m_hCLEAR = GetProcAddress(Me.m_TesseractLib, "_CLEAR@0")
                If m_hCLEAR = Nothing Then
                    Throw New Exception("Can't find _CLEAR@0 entry point of the TorreZo.NET.ocr.tesseract.dll library !")
                End If

                Me.m_hWCOUNT = GetProcAddress(Me.m_TesseractLib, "_WCOUNT@0")
                If m_hWCOUNT = Nothing Then
                    Throw New Exception("Can't find _WCOUNT@0 entry point of the TorreZo.NET.ocr.tesseract.dll library !")
                End If

                Me.m_hLASTERROR = GetProcAddress(Me.m_TesseractLib, "_LASTERROR@0")
                If m_hLASTERROR = Nothing Then
                    Throw New Exception("Can't find _LASTERROR@0 entry point of the TorreZo.NET.ocr.tesseract.dll library !")
                End If

                Me.m_hWORDSADR = GetProcAddress(Me.m_TesseractLib, "_WORDSADR@0")
                If m_hWORDSADR = Nothing Then
                    Throw New Exception("Can't find _WORDSADR@0 entry point of the TorreZo.NET.ocr.tesseract.dll library !")
                End If


                Me.m_hPASSCOUNT = GetProcAddress(Me.m_TesseractLib, "_PASSCOUNT@4")
                If m_hPASSCOUNT = Nothing Then
                    Throw New Exception("Can't find _PASSCOUNT@4 entry point of the TorreZo.NET.ocr.tesseract.dll library !")
                End If
                Catch
                    FreeLibrary(Me.m_TesseractLib)
                    Me.m_TesseractLib = Nothing
                    Me.m_LibraryAccessMode = LibraryAccessMode.LAMUnknown
                    Throw
                End Try

            Else

                Try
                    ' An exception here leaves the mode at LAMUnknown. In LoadLibrary mode this
                    ' method makes no UNLOCK call.
                    modTesseractOCR.TesseractUNLOCK_(25647, 98161, 18916, 31548)
                    m_LibraryAccessMode = LibraryAccessMode.LAMDeclare
                Catch ex As Exception
                    MsgBox("TorreZo.NET.ocr.tesseract.dll library not found. Please, copy this dll into your application directory at: " & System.Windows.Forms.Application.StartupPath)
                End Try

            End If

        End If

        Return Not (Me.m_LibraryAccessMode = LibraryAccessMode.LAMUnknown)

    End Function

    ''' <summary>
    ''' Values not listed, including English, fall back to "eng".
    ''' </summary>
    Private Function TesseractGetDictPrefix(ByVal nDictionary As TesseractDictionary) As String
        Dim DictPrefix As String

        Select Case nDictionary
            Case TesseractDictionary.TesseractDictionaryDutch
                DictPrefix = "nld"
            Case TesseractDictionary.TesseractDictionaryFraktur
                DictPrefix = "deu-f"
            Case TesseractDictionary.TesseractDictionaryFrench
                DictPrefix = "fra"
            Case TesseractDictionary.TesseractDictionaryGerman
                DictPrefix = "deu"
            Case TesseractDictionary.TesseractDictionaryItalian
                DictPrefix = "ita"
            Case TesseractDictionary.TesseractDictionaryPortuguese
                DictPrefix = "por"
            Case TesseractDictionary.TesseractDictionarySpanish
                DictPrefix = "spa"
            Case TesseractDictionary.TesseractDictionaryVietnamese
                DictPrefix = "vie"
            Case TesseractDictionary.TesseractDictionaryPolish
                DictPrefix = "pol"
            Case TesseractDictionary.TesseractDictionaryBasque
                DictPrefix = "eus"
            Case TesseractDictionary.TesseractDictionaryCustom1
                DictPrefix = "cs1"
            Case TesseractDictionary.TesseractDictionaryCustom2
                DictPrefix = "cs2"
            Case TesseractDictionary.TesseractDictionaryCustom3
                DictPrefix = "cs3"
            Case TesseractDictionary.TesseractDictionaryCustom4
                DictPrefix = "cs4"
            Case TesseractDictionary.TesseractDictionaryCustom5
                DictPrefix = "cs5"
            Case Else
                DictPrefix = "eng"
        End Select

        Return DictPrefix
    End Function

    ''' <summary>
    ''' Depth 1 stays 1 and every other depth becomes 24, in step with
    ''' TesseractOCRGetPixelFormatLock, which maps the same inputs to Format1bppIndexed and
    ''' Format24bppRgb.
    ''' </summary>
    Private Function TesseractOCRGetBitDepthLock(ByVal ColorDepth As Integer) As Integer
        Dim BitDepth As Integer

        Select Case ColorDepth
            Case 1
                BitDepth = 1
            Case Else
                BitDepth = 24
        End Select

        Return BitDepth
    End Function

    Private Function TesseractOCRGetPixelFormatLock(ByVal ColorDepth As Integer) As System.Drawing.Imaging.PixelFormat
        Dim PixFormat As System.Drawing.Imaging.PixelFormat

        Select Case ColorDepth
            Case 1
                PixFormat = System.Drawing.Imaging.PixelFormat.Format1bppIndexed
            Case Else
                PixFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb
        End Select

        Return PixFormat
    End Function

    ''' <summary>
    ''' Acts only when both resolutions exceed 400. The factor comes from the vertical resolution
    ''' alone and applies to both axes. Example: 2400 × 3000 px at 600 dpi with factor 1/3 becomes
    ''' 800 × 1000. On success nImage is replaced by the resized image and the factor is stored for
    ''' DerefTesseractChars. A result of 0 leaves the image and the factor unchanged.
    ''' </summary>
    Private Function ScaleBitmap(ByRef nImage As Integer) As Boolean
        Dim bScaled As Boolean = False
        Dim HorizontalResolution As Single
        Dim VerticalResolution As Single

        modMain.GetVerticalResolution(nImage, VerticalResolution)
        modMain.GetHorizontalResolution(nImage, HorizontalResolution)

        If VerticalResolution > 400 And HorizontalResolution > 400 Then
            Dim nScaledImage As Integer
            Dim nNewHeight As Integer
            Dim nNewWidth As Integer
            Dim oImaging As TorreZoImaging
            Dim ScaleFactor As Single = 200 / VerticalResolution

            oImaging = New TorreZoImaging()
            nNewWidth = CInt(oImaging.GetWidth(nImage) * ScaleFactor)
            nNewHeight = CInt(oImaging.GetHeight(nImage) * ScaleFactor)
            nScaledImage = oImaging.GetResizedTorreZoImage(nImage, nNewWidth, nNewHeight, System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic)
            If nScaledImage <> 0 Then
                nImage = nScaledImage
                bScaled = True
                m_ScaleInput = ScaleFactor
            End If
        End If

        Return bScaled
    End Function

End Class
