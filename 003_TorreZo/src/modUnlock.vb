''' <summary>
''' Keeps process-wide licence state as pairs of flags per feature, one commercial and one demo, and
''' treats a feature as unlocked when either flag of its pair is set. Unlock checks a 25-character
''' key against digit sums embedded in it. Depending on the first digit and the code after it, the
''' key then sets commercial flags, records a product tier, or starts a dated demo for features not
''' yet commercial. The CheckLicense functions read that state and show a message box when a feature
''' is locked, so Unlock has to run before them. Flags only accumulate: the one place a flag goes
''' False is a commercial grant clearing the matching demo flag.
''' </summary>
Friend Module modUnlock

    ''' <summary>
    ''' The tier is recorded by keys whose first digit is 1 or 6. Keys with first digit 9 grant
    ''' features only when an earlier Unlock call recorded the matching tier, so the order keys are
    ''' applied in matters.
    ''' </summary>
    Private Enum TorreZoActiveXLic
        Undefined = -1
        TorreZoPro = 0
        GdTwainPro = 1
        GdViewerPro = 2
    End Enum

    Public Const GDOCRPLUGTESSERACT_K1 As Integer = 25647
    Public Const GDOCRPLUGTESSERACT_K2 As Integer = 98161
    Public Const GDOCRPLUGTESSERACT_K3 As Integer = 18916
    Public Const GDOCRPLUGTESSERACT_K4 As Integer = 31548

    ''' <summary>
    ''' Commercial flags are set only by Unlock and never reset, so a feature granted here stays
    ''' commercial for the life of the process.
    ''' </summary>
    Private m_CommercialImageProcLic As Boolean
    Private m_CommercialPdfExportLic As Boolean
    Private m_CommercialImageViewerLic As Boolean
    Private m_CommercialPdfViewerLic As Boolean
    Private m_CommercialTwainLic As Boolean
    Private m_CommercialOCRTesseractLic As Boolean
    Private m_Commercial1DBarcodeReaderLic As Boolean
    Private m_CommercialDataMatrixBarcodeReaderLic As Boolean
    Private m_CommercialPdfReaderLic As Boolean
    ''' <summary>
    ''' Demo flags go True only through a time-locked key that has not expired, and only for
    ''' features whose commercial flag is still False. A later commercial grant sets the demo flag
    ''' back to False.
    ''' </summary>
    Private m_DemoImageProcLic As Boolean
    Private m_DemoPdfExportLic As Boolean
    Private m_DemoImageViewerLic As Boolean
    Private m_DemoPdfViewerLic As Boolean
    Private m_DemoTwainLic As Boolean
    Private m_DemoOCRTesseractLic As Boolean
    Private m_Demo1DBarcodeReaderLic As Boolean
    Private m_DemoDataMatrixBarcodeReaderLic As Boolean
    Private m_DemoPdfReaderLic As Boolean
    ''' <summary>
    ''' Keys on this list stop Unlock before any checksum work. They are compared after Trim, as
    ''' exact strings.
    ''' </summary>
    Private m_BlackList() As String = {
        "4118459918758727573272040",
        "4984239402469326548521948",
        "5329329973598507469312272",
        "5329340565635276055451424"
    }
    ''' <summary>
    ''' Stays Undefined until a key with first digit 1 or 6 names a tier, and each such key
    ''' overwrites the previous value.
    ''' </summary>
    Private m_TorreZoActiveXLic As TorreZoActiveXLic = TorreZoActiveXLic.Undefined

    ''' <summary>
    ''' Reads only the commercial viewer flag, so a running demo licence gives False here.
    ''' </summary>
    Public Function IsCommercialViewer() As Boolean
        Return m_CommercialImageViewerLic
    End Function

    ''' <summary>
    ''' Shows the shared text from GetSgEr, prefixed with the feature name, when neither viewer flag
    ''' is set. The PDF export, image processing and TWAIN checks below follow the same pattern.
    ''' </summary>
    Public Function CheckLicenseImageViewer() As Boolean
        Dim bStat As Boolean
        bStat = LockStatImageViewerLic()
        If Not bStat Then
            MsgBox("Raster image & metafile viewing: " + GetSgEr(), vbCritical)
        End If
        CheckLicenseImageViewer = True
    End Function

    Public Function CheckLicensePdfExport() As Boolean
        Dim bStat As Boolean
        bStat = LockStatPdfExportLic()
        If Not bStat Then
            MsgBox("PDF creation: " + GetSgEr(), vbCritical)
        End If
        CheckLicensePdfExport = True
    End Function

    ''' <summary>
    ''' Unlike its neighbours, returns the lock state without showing any message.
    ''' </summary>
    Public Function CheckLicensePdfViewer() As Boolean
        Return LockStatPdfViewerLic()
    End Function

    Public Function CheckLicenseImageProc() As Boolean
        Dim bStat As Boolean
        bStat = LockStatImageProcLic()
        If Not bStat Then
            MsgBox("Image processing: " + GetSgEr(), vbCritical)
        End If
        CheckLicenseImageProc = True
    End Function

    Public Function CheckLicenseTwain() As Boolean
        Dim bStat As Boolean
        bStat = LockStatTwainLic()
        If Not bStat Then
            MsgBox("TWAIN acquisition: " + GetSgEr(), vbCritical)
        End If
        CheckLicenseTwain = True
    End Function

    ''' <summary>
    ''' Returns the real lock state and shows its own plugin-specific text instead of GetSgEr. The
    ''' two barcode checks and the PDF reader check below do the same.
    ''' </summary>
    Public Function CheckLicenseOCRTesseract() As Boolean
        Dim bStat As Boolean
        bStat = LockStatOCRTesseractLic()
        If Not bStat Then
            Dim sGdEr As String
            sGdEr = "You are running an unregistered edition of the TorreZo Tesseract Plugin !" + vbCr + vbLf + "You need to unlock this plugin using the SetLicenseNumberOCRTesseract() function." + vbCr + vbLf + "To disable this form, you can purchase a license of this plugin at http://www.vendor.example/order.php"
            MsgBox(sGdEr, vbCritical, "Unregistered version")
        End If
        CheckLicenseOCRTesseract = bStat
    End Function

    Public Function CheckLicense1DBarcodeReader() As Boolean
        Dim bStat As Boolean
        bStat = LockStat1DBarcodeReaderLic()
        If Not bStat Then
            Dim sGdEr As String
            sGdEr = "You are running an unregistered edition of the TorreZo 1D Barcode Recognition Plugin !" + vbCr + vbLf + "You need to unlock this plugin using the SetLicenseNumber1DBarcodeRecognition() function." + vbCr + vbLf + "To disable this form, you can purchase a license of this plugin at http://www.vendor.example/order.php"
            MsgBox(sGdEr, vbCritical, "Unregistered version")
        End If
        CheckLicense1DBarcodeReader = bStat
    End Function

    Public Function CheckLicenseDataMatrixBarcodeReader() As Boolean
        Dim bStat As Boolean
        bStat = LockStatDataMatrixBarcodeReaderLic()
        If Not bStat Then
            Dim sGdEr As String
            sGdEr = "You are running an unregistered edition of the TorreZo DataMatrix Barcode Recognition Plugin !" + vbCr + vbLf + "You need to unlock this plugin using the SetLicenseDatamatrixBarcodeRecognition() function." + vbCr + vbLf + "To disable this form, you can purchase a license of this plugin at http://www.vendor.example/order.php"
            MsgBox(sGdEr, vbCritical, "Unregistered version")
        End If
        CheckLicenseDataMatrixBarcodeReader = bStat
    End Function

    Public Function CheckLicensePdfReader() As Boolean
        Dim bStat As Boolean
        bStat = LockStatPdfReaderLic()
        If Not bStat Then
            Dim sGdEr As String
            sGdEr = "PDF Import Plugin not Unlocked !"
            MsgBox(sGdEr, vbCritical, "Unregistered version")
        End If
        CheckLicensePdfReader = bStat
    End Function

    ''' <summary>
    ''' The old key runs first so its tier and flags are in place before the new key is checked,
    ''' which is what first-digit-9 keys rely on. The result reports the new key alone.
    ''' </summary>
    Public Function UnlockWithUpgrade(ByVal OldKey As String, ByVal sKey As String) As Boolean
        Unlock(OldKey)
        Return Unlock(sKey)
    End Function

    ''' <summary>
    ''' Merges whatever sKey grants into the module flags. Digits 2 to 15 are summed into
    ''' EncData(1). The two-digit groups at positions 16-17, 18-19, 20-21, 22-23 and 24-25 must
    ''' equal, in order: that sum; the sum less digits 2 and 3; 100 less that; the sum of digits 11
    ''' to 13; and digit 12 times 8. Only when all five match does the first digit pick a grant.
    ''' </summary>
    Public Function Unlock(ByVal sKey As String) As Boolean

        Dim i As Integer
        Dim iPos As Double
        Dim sEnc As Double
        ' Indexes 2 to 15 hold single digits and 16 to 20 hold the two-digit check groups; indexes
        ' 0 and 1 stay 0.
        Dim aEncData(20) As Double
        Dim EncData(5) As Double
        Dim lDateTime As Double
        Dim bDateTimeCheck As Boolean

        Unlock = True
        ' The key must be exactly 25 characters once surrounding spaces are trimmed. Any other
        ' length leaves every flag untouched.
        If Len(Trim(sKey)) <> 25 Then
            Exit Function
        End If

        If IsBlackListed(sKey) Then
            Exit Function
        End If
        ' Val of one character gives its digit, or 0 for a non-digit, so letters add nothing to
        ' the sum.
        For i = 2 To 15
            iPos = Val(Mid(Trim(sKey), i, 1))
            aEncData(i) = iPos
            EncData(1) = EncData(1) + iPos
        Next i
        ' A group read by Val can be at most 99. The 14 digits summed above can reach 126, so any
        ' sum above 99 cannot match EncData(1).
        aEncData(16) = Val(Mid(Trim(sKey), 16, 2))
        aEncData(17) = Val(Mid(Trim(sKey), 18, 2))
        aEncData(18) = Val(Mid(Trim(sKey), 20, 2))
        aEncData(19) = Val(Mid(Trim(sKey), 22, 2))
        aEncData(20) = Val(Mid(Trim(sKey), 24, 2))

        ' This is the sum of digits 4 to 15, obtained by removing digits 2 and 3 from the full
        ' sum.
        EncData(2) = EncData(1) - aEncData(2) - aEncData(3)
        ' Moves opposite to EncData(2): for example, a sum of 55 requires 45 in positions 20-21.
        EncData(3) = 100.0 - EncData(2)
        EncData(4) = aEncData(11) + aEncData(12) + aEncData(13)
        ' Digit 12 times 8 ranges from 0 to 72, which always fits in two characters.
        EncData(5) = aEncData(12) * 8.0

        Unlock = True
        ' All five groups are compared even after a mismatch. Any single mismatch sets Unlock to
        ' False and skips every grant below.
        For i = 1 To 5
            If aEncData(15 + i) <> EncData(i) Then
                Unlock = False
            End If
        Next i

        If Unlock Then
            ' The first character chooses the branch. A non-digit reads as 0 and so takes the
            ' time-locked branch.
            sEnc = Val(Mid(Trim(sKey), 1, 1))
            If sEnc = 0.0 Then
                ' sEnc=0 >TimeLocked
                Dim sDateTime(4) As String
                ' The expiry value is built from five key characters taken out of order (positions
                ' 2, 5, 4, 6 and 3) and read as one number. These same characters also count in
                ' the checksum above.
                sDateTime(0) = Mid(sKey, 2, 1)
                sDateTime(1) = Mid(sKey, 5, 1)
                sDateTime(2) = Mid(sKey, 4, 1)
                sDateTime(3) = Mid(sKey, 6, 1)
                sDateTime(4) = Mid(sKey, 3, 1)
                lDateTime = Val(String.Concat(sDateTime))
                ' Today has no time part, so its OLE Automation value is a whole day count. A key
                ' therefore stays valid through the day it names and stops from the next day.
                bDateTimeCheck = lDateTime >= Today.ToOADate() * 1.0
                ' An expired key changes no flag.
                If bDateTimeCheck Then
                    ' Demo flags are raised only for features that are not already commercial, so
                    ' a trial key never sets a demo flag beside a commercial one.
                    If Not m_CommercialImageProcLic Then
                        m_DemoImageProcLic = bDateTimeCheck
                    End If
                    If Not m_CommercialPdfExportLic Then
                        m_DemoPdfExportLic = bDateTimeCheck
                    End If
                    If Not m_CommercialImageViewerLic Then
                        m_DemoImageViewerLic = bDateTimeCheck
                    End If
                    If Not m_CommercialPdfViewerLic Then
                        m_DemoPdfViewerLic = bDateTimeCheck
                    End If
                    If Not m_CommercialTwainLic Then
                        m_DemoTwainLic = bDateTimeCheck
                    End If
                    If Not m_CommercialOCRTesseractLic Then
                        m_DemoOCRTesseractLic = bDateTimeCheck
                    End If
                    If Not m_Commercial1DBarcodeReaderLic Then
                        m_Demo1DBarcodeReaderLic = bDateTimeCheck
                    End If
                    If Not m_CommercialDataMatrixBarcodeReaderLic Then
                        m_DemoDataMatrixBarcodeReaderLic = bDateTimeCheck
                    End If
                    If Not m_CommercialPdfReaderLic Then
                        m_DemoPdfReaderLic = bDateTimeCheck
                    End If
                End If
            ElseIf sEnc = 1.0 Then
                ' sEnc=1
                If Mid(sKey, 2, 3) = "714" Then
                    ' Within each first-digit branch, characters 2 to 4 choose the grant, and a
                    ' code that matches no If changes nothing.
                    m_CommercialImageViewerLic = True
                    m_CommercialPdfViewerLic = True
                    m_DemoImageViewerLic = False
                    m_DemoPdfViewerLic = False
                End If
                If Mid(sKey, 2, 3) = "519" Then
                    ' Records the tier only. No feature flag changes until a key with first digit
                    ' 9 is applied afterwards.
                    m_TorreZoActiveXLic = TorreZoActiveXLic.TorreZoPro
                End If

                If Mid(sKey, 2, 3) = "789" Then
                    m_TorreZoActiveXLic = TorreZoActiveXLic.GdTwainPro
                End If
            ElseIf sEnc = 2.0 Then
                If Mid(sKey, 2, 3) = "549" Then
                    m_CommercialTwainLic = True
                    m_CommercialImageProcLic = True
                    m_DemoImageProcLic = False
                    m_DemoTwainLic = False
                End If
            ElseIf sEnc = 3.0 Then
                ' The Ifs in this branch test the same three characters against different codes,
                ' so at most one of them matches.
                If Mid(sKey, 2, 3) = "619" Then
                    m_CommercialTwainLic = True
                    m_CommercialImageProcLic = True
                    m_CommercialPdfExportLic = True
                    m_DemoImageProcLic = False
                    m_DemoTwainLic = False
                    m_DemoPdfExportLic = False
                End If
                If Mid(sKey, 2, 3) = "123" Then
                    m_CommercialOCRTesseractLic = True
                    m_DemoOCRTesseractLic = False
                End If
                If Mid(sKey, 2, 3) = "456" Then
                    m_CommercialOCRTesseractLic = True
                    m_DemoOCRTesseractLic = False
                End If
                If Mid(sKey, 2, 3) = "284" Then
                    m_Commercial1DBarcodeReaderLic = True
                    m_Demo1DBarcodeReaderLic = False
                End If
                If Mid(sKey, 2, 3) = "264" Then
                    m_Commercial1DBarcodeReaderLic = True
                    m_Demo1DBarcodeReaderLic = False
                End If
                If Mid(sKey, 2, 3) = "251" Then
                    m_CommercialPdfReaderLic = True
                    m_DemoPdfReaderLic = False
                End If
            ElseIf sEnc = 4.0 Then
                If Mid(sKey, 2, 3) = "984" Then
                    m_CommercialImageProcLic = True
                    m_CommercialPdfExportLic = True
                    m_CommercialImageViewerLic = True
                    m_DemoImageProcLic = False
                    m_DemoPdfExportLic = False
                    m_DemoImageViewerLic = False
                End If

                ' Sets every commercial flag except the DataMatrix reader, which only keys with
                ' first digit 7 grant.
                If Mid(sKey, 2, 3) = "118" Then
                    m_CommercialImageProcLic = True
                    m_CommercialPdfExportLic = True
                    m_CommercialImageViewerLic = True
                    m_CommercialPdfViewerLic = True
                    m_CommercialTwainLic = True
                    m_Commercial1DBarcodeReaderLic = True
                    m_CommercialOCRTesseractLic = True
                    m_CommercialPdfReaderLic = True
                    m_DemoImageProcLic = False
                    m_DemoPdfExportLic = False
                    m_DemoImageViewerLic = False
                    m_DemoPdfViewerLic = False
                    m_DemoTwainLic = False
                    m_Demo1DBarcodeReaderLic = False
                    m_DemoOCRTesseractLic = False
                    m_DemoPdfReaderLic = False
                End If
            ElseIf sEnc = 5.0 Then
                If Mid(sKey, 2, 3) = "329" Then
                    m_CommercialImageProcLic = True
                    m_CommercialPdfExportLic = True
                    m_CommercialImageViewerLic = True
                    m_CommercialPdfViewerLic = True
                    m_CommercialTwainLic = True
                    m_CommercialPdfReaderLic = True
                    m_DemoPdfReaderLic = False
                    m_DemoImageProcLic = False
                    m_DemoPdfExportLic = False
                    m_DemoImageViewerLic = False
                    m_DemoPdfViewerLic = False
                    m_DemoTwainLic = False
                End If
            ElseIf sEnc = 6.0 Then
                ' Compares five characters, 2 to 6, unlike the three-character codes used
                ' elsewhere.
                If Mid(sKey, 2, 5) = "22356" Then
                    m_TorreZoActiveXLic = TorreZoActiveXLic.GdViewerPro
                End If
            ElseIf sEnc = 7.0 Then
                If Mid(sKey, 2, 3) = "186" Then
                    m_CommercialDataMatrixBarcodeReaderLic = True
                    m_DemoDataMatrixBarcodeReaderLic = False
                End If
                If Mid(sKey, 2, 3) = "187" Then
                    m_CommercialDataMatrixBarcodeReaderLic = True
                    m_DemoDataMatrixBarcodeReaderLic = False
                End If
            ElseIf sEnc = 9.0 Then
                ' These grants depend on the tier recorded by an earlier key. The same key does
                ' nothing if it is applied before the key that sets its tier.
                If Mid(sKey, 2, 3) = "123" And m_TorreZoActiveXLic = TorreZoActiveXLic.TorreZoPro Then
                    m_CommercialImageProcLic = True
                    m_CommercialPdfExportLic = True
                    m_CommercialImageViewerLic = True
                    m_CommercialPdfViewerLic = True
                    m_CommercialTwainLic = True
                    m_CommercialPdfReaderLic = True
                    m_DemoImageProcLic = False
                    m_DemoPdfExportLic = False
                    m_DemoImageViewerLic = False
                    m_DemoPdfViewerLic = False
                    m_DemoTwainLic = False
                    m_DemoPdfReaderLic = False
                End If
                If Mid(sKey, 2, 3) = "456" And m_TorreZoActiveXLic = TorreZoActiveXLic.GdTwainPro Then
                    m_CommercialImageProcLic = True
                    m_CommercialPdfExportLic = True
                    m_CommercialImageViewerLic = True
                    m_CommercialPdfViewerLic = True
                    m_CommercialTwainLic = True
                    m_CommercialPdfReaderLic = True
                    m_DemoImageProcLic = False
                    m_DemoPdfExportLic = False
                    m_DemoImageViewerLic = False
                    m_DemoPdfViewerLic = False
                    m_DemoTwainLic = False
                    m_DemoPdfReaderLic = False
                End If
                If Mid(sKey, 2, 3) = "789" And m_TorreZoActiveXLic = TorreZoActiveXLic.GdViewerPro Then
                    m_CommercialImageViewerLic = True
                    m_CommercialPdfViewerLic = True
                    m_DemoImageViewerLic = False
                    m_DemoPdfViewerLic = False
                End If
                If Mid(sKey, 2, 3) = "666" And m_TorreZoActiveXLic = TorreZoActiveXLic.TorreZoPro Then
                    m_CommercialImageProcLic = True
                    m_CommercialPdfExportLic = True
                    m_CommercialImageViewerLic = True
                    m_CommercialPdfViewerLic = True
                    m_CommercialTwainLic = True
                    m_CommercialOCRTesseractLic = True
                    m_Commercial1DBarcodeReaderLic = True
                    m_CommercialPdfReaderLic = True
                    m_DemoImageProcLic = False
                    m_DemoPdfExportLic = False
                    m_DemoImageViewerLic = False
                    m_DemoPdfViewerLic = False
                    m_DemoTwainLic = False
                    m_DemoOCRTesseractLic = False
                    m_Demo1DBarcodeReaderLic = False
                    m_DemoPdfReaderLic = False
                End If
                ' Needs the image processing, PDF export, image viewer, PDF viewer and TWAIN
                ' commercial flags already set, then adds OCR and the 1D barcode reader. If any of
                ' the five is missing, the key changes nothing.
                If Mid(sKey, 2, 3) = "777" Then
                    If m_CommercialImageProcLic Then
                        If m_CommercialPdfExportLic Then
                            If m_CommercialImageViewerLic Then
                                If m_CommercialPdfViewerLic Then
                                    If m_CommercialTwainLic Then
                                        m_CommercialOCRTesseractLic = True
                                        m_Commercial1DBarcodeReaderLic = True
                                        m_DemoOCRTesseractLic = False
                                        m_Demo1DBarcodeReaderLic = False
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                ' Reached for a first digit with no branch here, such as 8, and turns an otherwise
                ' matching key into a failure.
                Unlock = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Each LockStat function is True when either the commercial or the demo flag of its feature is
    ''' set.
    ''' </summary>
    Private Function LockStatImageProcLic() As Boolean
        LockStatImageProcLic = m_CommercialImageProcLic Or m_DemoImageProcLic
    End Function

    Private Function LockStatPdfExportLic() As Boolean
        LockStatPdfExportLic = m_CommercialPdfExportLic Or m_DemoPdfExportLic
    End Function

    Private Function LockStatImageViewerLic() As Boolean
        LockStatImageViewerLic = m_CommercialImageViewerLic Or m_DemoImageViewerLic
    End Function

    Private Function LockStatPdfViewerLic() As Boolean
        LockStatPdfViewerLic = m_CommercialPdfViewerLic Or m_DemoPdfViewerLic
    End Function

    Private Function LockStatTwainLic() As Boolean
        LockStatTwainLic = m_CommercialTwainLic Or m_DemoTwainLic
    End Function

    Private Function LockStat1DBarcodeReaderLic() As Boolean
        LockStat1DBarcodeReaderLic = m_Commercial1DBarcodeReaderLic Or m_Demo1DBarcodeReaderLic
    End Function

    Private Function LockStatDataMatrixBarcodeReaderLic() As Boolean
        LockStatDataMatrixBarcodeReaderLic = m_CommercialDataMatrixBarcodeReaderLic Or m_DemoDataMatrixBarcodeReaderLic
    End Function

    Private Function LockStatOCRTesseractLic() As Boolean
        LockStatOCRTesseractLic = m_CommercialOCRTesseractLic Or m_DemoOCRTesseractLic
    End Function

    Private Function LockStatPdfReaderLic() As Boolean
        LockStatPdfReaderLic = m_CommercialPdfReaderLic Or m_DemoPdfReaderLic
    End Function

    ''' <summary>
    ''' Shared text used by the image viewer, PDF export, image processing and TWAIN checks.
    ''' </summary>
    Private Function GetSgEr() As String
        GetSgEr = "This option has not been unlocked !" + vbCr + vbLf + "Please, unlock it with a trial or a commercial license key using the SetLicenseNumber() method." + vbCr + vbLf + "You can get a free 1 month trial license key from http://trial.vendor.example"
    End Function

    Private Function IsWindowsServer() As Boolean
        ' Looks for "Server" as a substring of the OS version string.
        Return InStr(System.Environment.OSVersion.ToString, "Server") > 0
    End Function

    ''' <summary>
    ''' Trims before comparing, the same way Unlock measures the key, and stops at the first exact
    ''' match.
    ''' </summary>
    Private Function IsBlackListed(ByVal sLicenseKey As String) As Boolean
        Dim bStat As Boolean
        bStat = False
        sLicenseKey = Trim(sLicenseKey)
        For i As Integer = 0 To m_BlackList.Length - 1
            If sLicenseKey = m_BlackList(i) Then
                bStat = True
                Exit For
            End If
        Next i
        IsBlackListed = bStat
    End Function

End Module
