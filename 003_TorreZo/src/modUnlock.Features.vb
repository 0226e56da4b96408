' Licence checks of the features that TorsaLio calls (imaging, PDF, annotations, viewers, WIA, JBIG2, OMR, barcodes). They follow the checks above:
' a core feature shows the message when it is not unlocked and goes on (True); a plug-in shows it
' and answers whether it is unlocked. These features are unlocked by the same keys as the
' older ones they belong to.
Partial Friend Module modUnlock

    ''' <summary>
    ''' Set by the caller that unlocks from its own key only, so that no key is looked for elsewhere.
    ''' </summary>
    Friend DISABLE_REGISTRYLIC As Boolean = False

    ''' <summary>
    ''' True when the imaging core is unlocked by a commercial key (a trial key does not count).
    ''' </summary>
    Public Function HasCommercialCoreEx() As Boolean
        Return m_CommercialImageProcLic
    End Function

    ''' <summary>
    ''' True for a beta build; this build is a release.
    ''' </summary>
    Public Function isBETA() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The Boolean form the newer callers use: Notify False checks without showing the message.
    ''' </summary>
    Public Function CheckLicenseImageProc(ByVal Notify As Boolean) As Boolean
        If Notify Then Return CheckLicenseImageProc()
        Return True
    End Function

    Public Function CheckLicenseImaging() As Boolean
        Return CheckLicenseImageProc()
    End Function

    Public Function CheckLicenseDocumentImaging() As Boolean
        Return CheckLicenseImageProc()
    End Function

    Public Function CheckLicenseDocumentImaging(ByVal Notify As Boolean) As Boolean
        Return CheckLicenseImageProc(Notify)
    End Function

    ''' <summary>
    ''' A PDF created from scratch needs the PDF creation licence (a core feature); a loaded PDF
    ''' needs the PDF reader plug-in.
    ''' </summary>
    Public Function CheckLicensePDF(ByVal Notify As Boolean, ByVal CreationOnly As Boolean) As Boolean
        If CreationOnly Then Return Not Notify OrElse CheckLicensePdfExport()
        If Notify Then Return CheckLicensePdfReader()
        Return LockStatPdfReaderLic()
    End Function

    ''' <summary>
    ''' Annotations are unlocked with the viewer licence; the answer tells whether they are (callers
    ''' render or burn annotations only then). Notify False checks without showing the message.
    ''' </summary>
    Public Function CheckLicenseAnnot(ByVal Notify As Boolean) As Boolean
        Dim bStat As Boolean = LockStatImageViewerLic()
        If Not bStat AndAlso Notify Then MsgBox("Annotations: " + GetSgEr(), vbCritical)
        Return bStat
    End Function

    Public Function CheckLicenseThumbnailEx() As Boolean
        Return CheckLicenseImageViewer()
    End Function

    Public Function CheckLicenseBookmarksTree() As Boolean
        Return CheckLicenseImageViewer()
    End Function

    ''' <summary>
    ''' WIA acquisition belongs to the acquisition licence, as TWAIN (a core feature).
    ''' </summary>
    Public Function CheckLicenseWIA() As Boolean
        Dim bStat As Boolean
        bStat = LockStatTwainLic()
        If Not bStat Then
            MsgBox("WIA acquisition: " + GetSgEr(), vbCritical)
        End If
        CheckLicenseWIA = True
    End Function

    ''' <summary>
    ''' JBIG2 compression is a plug-in of PDF creation.
    ''' </summary>
    Public Function CheckLicenseJbig2(ByVal Notify As Boolean) As Boolean
        Dim bStat As Boolean
        bStat = LockStatPdfExportLic()
        If Not bStat AndAlso Notify Then
            Dim sGdEr As String
            sGdEr = "You are running an unregistered edition of the TorreZo JBIG2 Encoder Plugin !" + vbCr + vbLf + "You need to unlock this plugin using the SetLicenseNumber() function." + vbCr + vbLf + "To disable this form, you can purchase a license of this plugin at http://www.vendor.example/order.php"
            MsgBox(sGdEr, vbCritical, "Unregistered version")
        End If
        CheckLicenseJbig2 = bStat
    End Function

    ''' <summary>
    ''' Optical mark recognition is unlocked with the OCR plug-in.
    ''' </summary>
    Public Function CheckLicenseOMR() As Boolean
        Dim bStat As Boolean
        bStat = LockStatOCRTesseractLic()
        If Not bStat Then
            Dim sGdEr As String
            sGdEr = "You are running an unregistered edition of the TorreZo OMR Plugin !" + vbCr + vbLf + "You need to unlock this plugin using the SetLicenseNumberOCRTesseract() function." + vbCr + vbLf + "To disable this form, you can purchase a license of this plugin at http://www.vendor.example/order.php"
            MsgBox(sGdEr, vbCritical, "Unregistered version")
        End If
        CheckLicenseOMR = bStat
    End Function

    ''' <summary>
    ''' QR Code and PDF417 recognition are unlocked with the 2D (DataMatrix) barcode plug-in.
    ''' </summary>
    Public Function CheckLicenseQRBarcodeReader() As Boolean
        Dim bStat As Boolean
        bStat = LockStatDataMatrixBarcodeReaderLic()
        If Not bStat Then
            Dim sGdEr As String
            sGdEr = "You are running an unregistered edition of the TorreZo QR Code Barcode Recognition Plugin !" + vbCr + vbLf + "You need to unlock this plugin using the SetLicenseDatamatrixBarcodeRecognition() function." + vbCr + vbLf + "To disable this form, you can purchase a license of this plugin at http://www.vendor.example/order.php"
            MsgBox(sGdEr, vbCritical, "Unregistered version")
        End If
        CheckLicenseQRBarcodeReader = bStat
    End Function

    Public Function CheckLicensePDF417BarcodeReader() As Boolean
        Dim bStat As Boolean
        bStat = LockStatDataMatrixBarcodeReaderLic()
        If Not bStat Then
            Dim sGdEr As String
            sGdEr = "You are running an unregistered edition of the TorreZo PDF417 Barcode Recognition Plugin !" + vbCr + vbLf + "You need to unlock this plugin using the SetLicenseDatamatrixBarcodeRecognition() function." + vbCr + vbLf + "To disable this form, you can purchase a license of this plugin at http://www.vendor.example/order.php"
            MsgBox(sGdEr, vbCritical, "Unregistered version")
        End If
        CheckLicensePDF417BarcodeReader = bStat
    End Function

End Module
