Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class GdPicturePDF
    Implements IDisposable

#Region "Page handling"

    ''' <summary>
    ''' Swaps positions of two pages inside the document.
    ''' </summary>
    ''' <param name="Page1">First page.</param>
    ''' <param name="Page2">Second page.</param>
    Public Function SwapPages(ByVal Page1 As Int32, ByVal Page2 As Int32) As TorreZoStatus
        ' The licence is checked before the document, so an unlicensed call reports InvalidLicense
        ' even when no document is loaded. After that, the document must be present and
        ' unencrypted.
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SwapPages(Page1, Page2)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Moves the specified page before a destination page number.
    ''' </summary>
    ''' <param name="PageNo">The page number of the PDF page that will be moved.</param>
    ''' <param name="Destination">Moves the selected page before this page.</param>
    Public Function MovePage(ByVal PageNo As Int32, ByVal Destination As Int32) As TorreZoStatus
        ' The licence is checked first, as in SwapPages, so InvalidLicense takes precedence over
        ' document errors.
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.MovePage(PageNo, Destination)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Gets the total number of pages in the current PDF document.
    ''' </summary>
    ''' <returns>The total number of pages, or 0 if document has no page or is encrypted</returns>
    Public Function GetPageCount() As Int32
        ' A return of 0 stands for an empty document and for an error alike. GetCurrentPage treats
        ' any count of 0 as having no current page.
        If HasNativePDF() Then
            If CheckEncryption() Then
                Return m_NativePDF.PageCount()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                Return 0
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Gets the width of the current page.
    ''' </summary>
    ''' <returns>The width of the current PDF page, in points.</returns>
    Public Function GetPageWidth() As Single
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' This measures the current page, so call SelectPage first to measure a different
                ' one.
                m_Stat = TorreZoStatus.OK
                Return m_NativePDF.PageWidth()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                Return 0
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Gets the height of the current page.
    ''' </summary>
    ''' <returns>The height of the current PDF page, in points.</returns>
    Public Function GetPageHeight() As Single
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                ' Like GetPageWidth, this measures the page chosen by SelectPage.
                Return m_NativePDF.PageHeight()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                Return 0
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Gets the dimensions of a page box.
    ''' </summary>
    ''' <param name="PageBox">Kind of page box.</param>
    ''' <param name="Left">Left. (For more information, read Coordinate systems in TorreZo.NET)</param>
    ''' <param name="Top">Top. (For more information, read Coordinate systems in TorreZo.NET)</param>
    ''' <param name="Right">Right. (For more information, read Coordinate systems in TorreZo.NET)</param>
    ''' <param name="Bottom">Bottom. (For more information, read Coordinate systems in TorreZo.NET)</param>
    Public Function GetPageBox(ByVal PageBox As PdfPageBox, ByRef Left As Single, ByRef Top As Single, ByRef Right As Single, ByRef Bottom As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' The native layer receives the enum member's name with its "PdfPageBox" prefix
                ' removed, so a member named PdfPageBoxX is passed as "X". Renaming a member of
                ' PdfPageBox changes the string that is sent.
                m_Stat = m_NativePDF.GetPageBox(PageBox.ToString.Replace("PdfPageBox", ""), Left, Top, Right, Bottom)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Sets the dimensions of a page box.
    ''' </summary>
    ''' <param name="PageBox">Kind of page box.</param>
    ''' <param name="Left">Left. (For more information, read Coordinate systems in TorreZo.NET)</param>
    ''' <param name="Top">Top. (For more information, read Coordinate systems in TorreZo.NET)</param>
    ''' <param name="Right">Right. (For more information, read Coordinate systems in TorreZo.NET)</param>
    ''' <param name="Bottom">Bottom. (For more information, read Coordinate systems in TorreZo.NET)</param>
    Public Function SetPageBox(ByVal PageBox As PdfPageBox, ByVal Left As Single, ByVal Top As Single, ByVal Right As Single,
        ByVal Bottom As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' This uses the same name mapping as GetPageBox, and the two must stay in step.
                m_Stat = m_NativePDF.SetPageBox(PageBox.ToString.Replace("PdfPageBox", ""), Left, Top, Right, Bottom)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Selects a new page as the current one.</summary>
    ''' <param name="PageNo">The page number.</param>
    ''' <returns>The return status of the operation.</returns>
    ''' <remarks>Use this method before other methods that works on the current PDF page like DrawLine, DrawImage, etc.</remarks>
    Public Function SelectPage(ByVal PageNo As Int32) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SelectPage(PageNo)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Returns the current page number.</summary>
    ''' <returns>The current page number or 0 in case of error. Use GetStat to obtain the returned TorreZoStatus.</returns>
    Public Function GetCurrentPage() As Int32
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' An empty document has no current page, so zero pages is reported as
                ' PdfInvalidContent without asking the native layer. GetPageCount repeats the
                ' presence and encryption checks that already passed above.
                If GetPageCount() > 0 Then
                    m_Stat = TorreZoStatus.OK
                    Return (m_NativePDF.GetCurrentPage())
                Else
                    m_Stat = TorreZoStatus.PdfInvalidContent
                    Return 0
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                Return (0)
            End If
        Else
            ' Unlike most members, a missing document is reported here as Aborted rather than
            ' GenericError.
            m_Stat = TorreZoStatus.Aborted
            Return (0)
        End If
    End Function

    ''' <summary>
    ''' Gets the rotation of the current page.
    ''' </summary>
    ''' <returns>The rotation angle in degrees.</returns>
    Public Function GetPageRotation() As Int32
        ' A return of 0 is given both for an unrotated page and for an error.
        If HasNativePDF() Then
            If CheckEncryption() Then
                Return m_NativePDF.PageRotation()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                Return 0
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Rotates the current page.
    ''' </summary>
    ''' <param name="Rotation">The rotation angle in degrees.</param>
    Public Function RotatePage(ByVal Rotation As Int32) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' This affects only the current page. RotatePages uses a separate native call for
                ' the whole document.
                m_Stat = m_NativePDF.RotatePage(Rotation)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Rotates all the pages.
    ''' </summary>
    ''' <param name="Rotation">The rotation angle in degrees.</param>
    Public Function RotatePages(ByVal Rotation As Int32) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' The native call reports only success or failure, so every failure becomes
                ' GenericError.
                If m_NativePDF.RotateDocument(Rotation) Then
                    m_Stat = TorreZoStatus.OK
                Else
                    m_Stat = TorreZoStatus.GenericError
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function


    ''' <summary>Adds XMP metadatas to the current page.</summary>
    ''' <param name="XMP">The XMP metadatas.</param>
    ''' <returns>The return status of the operation.</returns>
    Public Function SetPageMetadata(ByVal XMP As String) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' The native call returns only a Boolean, so any failure is reported as
                ' GenericError.
                Dim Stat As Boolean = m_NativePDF.SetPageMetadata(XMP)
                If Stat Then
                    m_Stat = TorreZoStatus.OK
                Else
                    m_Stat = TorreZoStatus.GenericError
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Sets a private tag to the current page.</summary>
    ''' <param name="Tag">The tag name must start with a forward slash '/'</param>
    ''' <param name="Content">The tag content.</param>
    ''' <returns>The return status of the operation.</returns>
    Public Function SetPagePrivateTag(ByVal Tag As String, ByVal Content As String) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' The leading '/' required by the documentation is not checked here; the tag is
                ' passed on as given.
                m_Stat = m_NativePDF.SetPagePrivateTag(Tag, Content)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Gets the specified private tag from the current page.</summary>
    ''' <param name="Tag">The tag name, starts with a forward slash '/'</param>
    ''' <returns>The tag content.</returns>
    Public Function GetPagePrivateTag(ByVal Tag As String) As String
        ' Content starts empty and is returned unchanged on any failure, so an empty result alone
        ' does not show whether the tag was read. m_Stat does.
        Dim Content As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.GetPagePrivateTag(Tag, Content)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return Content
    End Function

    ''' <summary>Deletes the specified private tag from the current page.</summary>
    ''' <param name="Tag">The tag name, starts with a forward slash '/'</param>
    ''' <returns>The return status of the operation.</returns>
    Public Function DeletePagePrivateTag(ByVal Tag As String) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' As with SetPagePrivateTag, the tag name is passed through without checking its
                ' leading '/'.
                m_Stat = m_NativePDF.DeletePagePrivateTag(Tag)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Gets XMP metadatas of the current page.</summary>
    ''' <returns>String that contains the metadatas, or empty string if not found.</returns>
    Public Function GetPageMetadata() As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                Return (m_NativePDF.GetPageMetadata())
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        ' This is reached only when the document is missing or encrypted. The result is then the
        ' same empty string a page without metadata gives.
        Return ("")
    End Function


#End Region

#Region "Render to image"

    ''' <summary>Renders the current page to a TorreZo image using 32bits (ARGB) pixel format.</summary>
    ''' <param name="DPI">The minimum DPI used to render the current page. If the parameter ForceDPI from the TorreZoPDF.SetOutputResolution method is greater than 0, the DPI value will be the size defined in this parameter.</param>
    ''' <param name="RenderFormFields">Whether the form fields should be displayed on rasterization</param>
    ''' <returns>The TorreZo image identifier or 0 on error.</returns>
    ''' <example>This sample shows how to render the current PDF page to a TorreZo image.
    ''' <code>
    ''' Dim imageID as Integer = NativePDF.RenderPageToGdPictureImage(96, True)
    ''' If Not imageID = 0 Then 'No error</code></example>
    Public Function RenderPageToGdPictureImage(ByVal DPI As Single, ByVal RenderFormFields As Boolean) As Integer
        ' This delegates to the PixelFormat overload, so the licence check happens there.
        Return RenderPageToGdPictureImage(DPI, RenderFormFields, Imaging.PixelFormat.Format32bppPArgb)
    End Function

    ''' <summary>Renders the current page to a TorreZo image.</summary>
    ''' <param name="DPI">The minimum DPI used to render the current page. If the parameter ForceDPI from the TorreZoPDF.SetOutputResolution method is greater than 0, the DPI value will be the size defined in this parameter.</param>
    ''' <param name="RenderFormFields">Whether the form fields should be displayed on rasterization</param>
    ''' <param name="PixelFormat">The pixel format of the TorreZo image.</param>
    ''' <returns>The TorreZo image identifier or 0 on error.</returns>
    ''' <example>This sample shows how to render the current PDF page to a TorreZo image.
    ''' <code>
    ''' Dim imageID as Integer = NativePDF.RenderPageToGdPictureImage(96, True, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
    ''' If Not imageID = 0 Then 'No error</code></example>
    Public Function RenderPageToGdPictureImage(ByVal DPI As Single, ByVal RenderFormFields As Boolean, ByVal PixelFormat As Imaging.PixelFormat) As Integer
        If Not CheckLicensePDF(True, True) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return 0
        End If
        Return RenderPageToGdPictureImage_Internal(DPI, RenderFormFields, PixelFormat, False)
    End Function

    ''' <summary>Renders the current page to a TorreZo image.</summary>
    ''' <param name="DPI">The minimum DPI used to render the current page. If the parameter ForceDPI from the TorreZoPDF.SetOutputResolution method is greater than 0, the DPI value will be the size defined in this parameter.</param>
    ''' <param name="RenderFormFields">Whether the form fields should be displayed on rasterization</param>
    ''' <param name="KeepTransparency">Whether transparency should be rendered.</param>
    ''' <returns>The TorreZo image identifier or 0 on error.</returns>
    ''' <example>This sample shows how to render the current PDF page to a TorreZo image.
    ''' <code>
    ''' Dim imageID as Integer = NativePDF.RenderPageToGdPictureImage(96, True, True)
    ''' If Not imageID = 0 Then 'No error</code></example>
    Public Function RenderPageToGdPictureImage(ByVal DPI As Single, ByVal RenderFormFields As Boolean, ByVal KeepTransparency As Boolean) As Integer
        ' The second licence flag is the negation of KeepTransparency. Asking for transparency
        ' gives CheckLicensePDF(True, False), the same check the editing members use. Without
        ' transparency it gives (True, True), like the PixelFormat overload.
        If Not CheckLicensePDF(True, Not KeepTransparency) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return 0
        End If
        Return RenderPageToGdPictureImage_Internal(DPI, RenderFormFields, Imaging.PixelFormat.Format32bppPArgb, KeepTransparency)
    End Function

    ''' <summary>
    ''' This member is Friend and makes no licence check, so any caller inside the assembly must
    ''' call CheckLicensePDF itself first. ImageID stays 0 when the document is missing or
    ''' encrypted, which matches the error value the public overloads document.
    ''' </summary>
    Friend Function RenderPageToGdPictureImage_Internal(ByVal DPI As Single, ByVal RenderFormFields As Boolean, ByVal PF As Imaging.PixelFormat, ByVal KeepTransparency As Boolean) As Integer
        Dim ImageID As Integer = 0
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' ImageID is returned as this call leaves it. The call's own return value is not
                ' kept.
                GDPDFPLUGRenderPageToGdPictureImage(ImageID, 1, DPI, True, RenderFormFields, RotateFlipType.RotateNoneFlipNone, TorreZoPDFGlobals.PdfRasterDestinationDev.PRDScreen, 0, 0, PF, False, Nothing, KeepTransparency)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return ImageID
    End Function

    ''' <summary>Renders the current page to a TorreZo image using the maximum size authorized by the dimensions in parameters.</summary>
    ''' <param name="DPI">The minimum DPI used to render the current page. If the parameter ForceDPI from the TorreZoPDF.SetOutputResolution method is greater than 0, the DPI value will be the size defined in this parameter.</param>
    ''' <param name="RenderFormFields">Whether the form fields should be displayed on rasterization</param>
    ''' <returns>The TorreZo image identifier or 0 on error.</returns>
    ''' <example>This sample shows how to render the current PDF page to a TorreZo image.
    ''' <code>
    ''' Dim imageID as Integer = NativePDF.RenderPageToGdPictureImageEx(96, True)
    ''' If Not imageID = 0 Then 'No error</code></example>
    Public Function RenderPageToGdPictureImageEx(ByVal DPI As Single, ByVal RenderFormFields As Boolean) As Int32
        ' This delegates to the PixelFormat overload, which performs the licence check.
        Return RenderPageToGdPictureImageEx(DPI, RenderFormFields, Imaging.PixelFormat.Format32bppPArgb)
    End Function

    ''' <summary>Renders the current page to a TorreZo image using the maximum size authorized by the dimensions in parameters.</summary>
    ''' <param name="DPI">The minimum DPI used to render the current page. If the parameter ForceDPI from the TorreZoPDF.SetOutputResolution method is greater than 0, the DPI value will be the size defined in this parameter.</param>
    ''' <param name="RenderFormFields">Whether the form fields should be displayed on rasterization</param>
    ''' <param name="PixelFormat">The pixel format of the TorreZo image.</param>
    ''' <returns>The TorreZo image identifier or 0 on error.</returns>
    ''' <example>This sample shows how to render the current PDF page to a TorreZo image.
    ''' <code>
    ''' Dim imageID as Integer = NativePDF.RenderPageToGdPictureImageEx(96, True, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
    ''' If Not imageID = 0 Then 'No error</code></example>
    Public Function RenderPageToGdPictureImageEx(ByVal DPI As Single, ByVal RenderFormFields As Boolean, ByVal PixelFormat As PixelFormat) As Int32
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return 0
        End If
        Dim ImageID As Integer = 0
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' Unlike the non-Ex path, this overload keeps the render call's return value as
                ' the status.
                m_Stat = GDPDFPLUGRenderPageToGdPictureImageEx(ImageID, False, 1, DPI, True, RenderFormFields, RotateFlipType.RotateNoneFlipNone, TorreZoPDFGlobals.PdfRasterDestinationDev.PRDScreen, 0, 0, PixelFormat, False)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return ImageID
    End Function

    ''' <summary>Gets the current page thumbnail in a TorreZo image.</summary>
    ''' <param name="Width">Desired width in pixels of the thumbnail.</param>
    ''' <param name="Height">Desired height in pixels of the thumbnail.</param>
    ''' <param name="BackColor">Thumbnail background color.</param>
    ''' <returns>The TorreZo image identifier or 0 on error.</returns>
    Public Function GetPageThumbnail(ByVal Width As Int32, ByVal Height As Int32, ByVal BackColor As System.Drawing.Color) As Int32
        Dim thumb As Int32 = 0
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim currPage As Int32 = GetCurrentPage()
                ' When there is no page or an error occurs, GetCurrentPage returns 0. In that case
                ' thumb stays 0 and m_Stat keeps the status that GetCurrentPage set.
                If currPage > 0 Then
                    Dim zoomX, zoomY As Double
                    zoomY = GDPDFPLUGGetZoomForHeight(Height, RotateFlipType.RotateNoneFlipNone)
                    zoomX = GDPDFPLUGGetZoomForWidth(Width, RotateFlipType.RotateNoneFlipNone)
                    Dim ZoomF As Double
                    ' The larger of the two zooms is used so the rendered page is at least as
                    ' large as the requested thumbnail in both directions. CreateThumbnailHQ then
                    ' works from an image no smaller than its target.
                    If zoomY > zoomX Then
                        ZoomF = zoomY
                    Else
                        ZoomF = zoomX
                    End If

                    Dim ImgID As Int32

                    GDPDFPLUGRenderPageToGdPictureImage(ImgID, CSng(ZoomF), 96, True, True, RotateFlipType.RotateNoneFlipNone, TorreZoPDFGlobals.PdfRasterDestinationDev.PRDScreen, 0, 0, Imaging.PixelFormat.Format32bppPArgb, False, Nothing, True)
                    ' The success of the render is judged from m_Stat, not from a return value.
                    ' GetCurrentPage has just set m_Stat to OK.
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = Globals.GdPictureBitmapManager.CreateThumbnailHQ(ImgID, thumb, Width, Height, BackColor, False, Nothing)
                        ' The full render is only an intermediate and is released once the
                        ' thumbnail exists. The thumbnail itself is not disposed here; its
                        ' identifier passes to the caller.
                        Globals.GdPictureBitmapManager.DisposeImage(ImgID)
                    End If
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return thumb
    End Function

#End Region

#Region "Form fields"

    ''' <summary>Flatten all form fields into page content.</summary>
    ''' <returns>The return status of the operation.</returns>
    Public Function FlattenFormFields() As TorreZoStatus
        ' Flattening runs over all form fields through one native call. The licence is checked
        ' first, as for the other form field members.
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.FlattenFormFields()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Returns the number of form fields in the current PDF page.</summary>
    ''' <returns>The number of form fields in the current PDF page or 0 in case nor form field is present or error.</returns>
    Public Function GetFormFieldsCount() As Int32
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return 0
        End If
        Dim FormFieldCount As Integer = 0
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' FormFieldCount stays 0 when the native call fails, so a 0 result needs m_Stat to
                ' tell an empty page from an error.
                m_Stat = m_NativePDF.GetFormFieldCount(FormFieldCount)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return FormFieldCount
    End Function

    ''' <summary>Gets the title of the specified form field from the current PDF page.</summary>
    ''' <param name="FormIdx">Form field index.</param>
    ''' <returns>Form field title or empty string in case of error.</returns>
    Public Function GetFormFieldTitle(ByVal FormIdx As Int32) As String
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return ""
        End If
        Dim Title As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim formID As Object = Nothing
                ' Every form field member first turns the index into an opaque id. If that lookup
                ' fails, its status is what the caller sees, and the field call is skipped.
                m_Stat = m_NativePDF.GetFormFieldIdByIndex(FormIdx, formID)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = m_NativePDF.GetFormFieldTitle(formID, Title)
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return Title
    End Function

    ''' <summary>Sets the title of the specified form field in the current PDF page.</summary>
    ''' <param name="FormIdx">Form field index.</param>
    ''' <param name="Title">Title.</param>
    ''' <returns>The return status of the operation.</returns>
    Public Function SetFormFieldTitle(ByVal FormIdx As Int32, ByVal Title As String) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim formID As Object = Nothing
                m_Stat = m_NativePDF.GetFormFieldIdByIndex(FormIdx, formID)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = m_NativePDF.SetFormFieldTitle(formID, Title)
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Sets the checked state of the specified checkbox form field in the current PDF page.</summary>
    ''' <param name="FormIdx">Form field index.</param>
    ''' <param name="Checked">Whether the checkbox should be checked.</param>
    ''' <returns>The return status of the operation.</returns>
    Public Function SetFormFieldChecked(ByVal FormIdx As Int32, ByVal Checked As Boolean) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim formID As Object = Nothing
                m_Stat = m_NativePDF.GetFormFieldIdByIndex(FormIdx, formID)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = m_NativePDF.SetFormFieldChecked(formID, Checked)
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Checks whether the specified checkbox form field is checked.</summary>
    ''' <param name="FormIdx">Form field index.</param>
    ''' <returns>True when checked. False when unchecked or in case of error.</returns>
    Public Function GetFormFieldChecked(ByVal FormIdx As Int32) As Boolean
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return False
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim formID As Object = Nothing
                m_Stat = m_NativePDF.GetFormFieldIdByIndex(FormIdx, formID)
                If m_Stat = TorreZoStatus.OK Then
                    Dim isChecked As Boolean = False
                    m_Stat = m_NativePDF.GetFormFieldChecked(formID, isChecked)
                    ' isChecked is returned even when GetFormFieldChecked fails. It starts as
                    ' False, so a failure reads as unchecked, and only m_Stat tells the two apart.
                    Return isChecked
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return False
    End Function

    ''' <summary>Gets the current value of the specified form field from the current PDF page.</summary>
    ''' <param name="FormIdx">Form field index.</param>
    ''' <returns>The form field value or empty string in case of error.</returns>
    Public Function GetFormFieldValue(ByVal FormIdx As Int32) As String
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return ""
        End If
        Dim Value As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim formID As Object = Nothing
                m_Stat = m_NativePDF.GetFormFieldIdByIndex(FormIdx, formID)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = m_NativePDF.GetFormFieldValue(formID, Value)
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return Value
    End Function

    ''' <summary>Returns the standard font name of the specified form field in the current PDF page if defined in its default appearance.</summary>
    ''' <param name="FormIdx">Form field index.</param>
    ''' <returns>The standard font name if defined in the default appearance of the form field or empty string in case of error.</returns>
    Public Function GetFormFieldFontName(ByVal FormIdx As Int32) As String
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return ""
        End If
        Dim Value As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim formID As Object = Nothing
                m_Stat = m_NativePDF.GetFormFieldIdByIndex(FormIdx, formID)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = m_NativePDF.GetFormFieldFontName(formID, Value)
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return Value
    End Function

    ''' <summary>Returns the font size of the specified form field in the current PDF page if defined in its default appearance.</summary>
    ''' <param name="FormIdx">Form field index.</param>
    ''' <returns>The font size if defined in the default appearance of the form field or 0 in case of error.</returns>
    Public Function GetFormFieldFontSize(ByVal FormIdx As Int32) As Single
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return 0
        End If
        Dim Value As Single = 0
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim formID As Object = Nothing
                m_Stat = m_NativePDF.GetFormFieldIdByIndex(FormIdx, formID)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = m_NativePDF.GetFormFieldFontSize(formID, Value)
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return Value
    End Function

    ''' <summary>Returns the specified form field location in the current PDF page.</summary>
    ''' <param name="FormIdx">Form field index.</param>
    ''' <param name="Left">Left. (For more information, read Coordinate systems in TorreZo.NET)</param>
    ''' <param name="Top">Top. (For more information, read Coordinate systems in TorreZo.NET)</param>
    ''' <param name="Right">Right. (For more information, read Coordinate systems in TorreZo.NET)</param>
    ''' <param name="Bottom">Bottom. (For more information, read Coordinate systems in TorreZo.NET)</param>
    ''' <returns>The return status of the operation.</returns>
    Public Function GetFormFieldLocation(ByVal FormIdx As Int32, ByRef Left As Single, ByRef Top As Single, ByRef Right As Single, ByRef Bottom As Single) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim formID As Object = Nothing
                m_Stat = m_NativePDF.GetFormFieldIdByIndex(FormIdx, formID)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = m_NativePDF.GetFormFieldRect(formID, Left, Top, Right, Bottom)
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Returns the page index of the specified form field.</summary>
    ''' <param name="FormIdx">Form field index.</param>
    ''' <returns>The page index of the specified form field.</returns>
    Public Function GetFormFieldPage(ByVal FormIdx As Int32) As Int32
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return 0
        End If
        Dim pageNo As Int32 = 0
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim formID As Object = Nothing
                m_Stat = m_NativePDF.GetFormFieldIdByIndex(FormIdx, formID)
                If m_Stat = TorreZoStatus.OK Then
                    ' pageNo stays 0 when either the id lookup or the page query fails.
                    m_Stat = m_NativePDF.GetFormFieldPage(formID, pageNo)
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return pageNo
    End Function

    ''' <summary>Sets the value of the specified form field from the current PDF page.</summary>
    ''' <param name="FormIdx">Form field index.</param>
    ''' <param name="Value">Form field value.</param>
    ''' <returns>The return status of the operation.</returns>
    Public Function SetFormFieldValue(ByVal FormIdx As Int32, ByVal Value As String) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim formID As Object = Nothing
                m_Stat = m_NativePDF.GetFormFieldIdByIndex(FormIdx, formID)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = m_NativePDF.SetFormFieldValue(formID, Value)
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Returns the specified form field type in the current PDF page.</summary>
    ''' <param name="FormIdx">Form field index.</param>
    ''' <returns>The form field type, or PdfFormFieldTypeUnknown in case of error.</returns>
    Public Function GetFormFieldType(ByVal FormIdx As Int32) As PdfFormFieldType
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return PdfFormFieldType.PdfFormFieldTypeUnknown
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim formID As Object = Nothing
                m_Stat = m_NativePDF.GetFormFieldIdByIndex(FormIdx, formID)
                If m_Stat = TorreZoStatus.OK Then
                    Dim type As Internal.PDF.FormFieldType
                    m_Stat = m_NativePDF.GetFormFieldType(formID, type)
                    If m_Stat = TorreZoStatus.OK Then
                        ' The internal and public form field type enums are converted by value, so
                        ' their numeric values must correspond member for member.
                        Return CType(type, PdfFormFieldType)
                    End If
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        ' This is reached both for a lookup failure and for a failed type query, so
        ' PdfFormFieldTypeUnknown can mean either; m_Stat holds the cause.
        Return PdfFormFieldType.PdfFormFieldTypeUnknown
    End Function

    ''' <summary>Removes the specified form field from the current PDF page.</summary>
    ''' <param name="FormIdx">Form field index.</param>
    ''' <returns>The return status of the operation.</returns>
    Public Function RemoveFormField(ByVal FormIdx As Int32) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim formID As Object = Nothing
                m_Stat = m_NativePDF.GetFormFieldIdByIndex(FormIdx, formID)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = m_NativePDF.RemoveFormField(formID)
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Gets the links count.</summary>
    ''' <returns>The links count, or -1 in case of error.</returns>
    Public Function GetPageLinksCount() As Int32
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                Return CInt(m_NativePDF.GetLinkCount())
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                ' An error returns -1 rather than 0, so a page with no links can still be told
                ' apart from a failure.
                Return -1
            End If
        Else
            Return -1
        End If
    End Function

#End Region

#Region "Set Image Compression"

    ''' <summary>Sets the jpeg quality that will be used to compress color images.</summary>
    ''' <param name="Quality">The jpeg quality (0-100).</param>
    Public Sub SetJpegQuality(ByVal Quality As Integer)
        ' The value is passed on as given; nothing here limits it to 0-100. These compression
        ' setters do not call HasNativePDF, so m_NativePDF must already exist when they are used.
        m_NativePDF.JPEGQuality = Quality
    End Sub

    ''' <summary>Sets the method used to compress a bitonal image that will be added on the current PDF page.</summary>
    Public Sub SetCompressionForBitonalImage(ByVal Compression As PdfCompression)
        ' JBIG2 needs its own licence. Without it, the setting falls back to CCITT G4, and no
        ' status is recorded to show that.
        If Compression = PdfCompression.PdfCompressionJBIG2 Then
            If CheckLicenseJbig2(True) Then
                m_NativePDF.BitonalImageCompression = Internal.PDF.ImageCompression.Image_CCITT_JBIG2
            Else
                m_NativePDF.BitonalImageCompression = Internal.PDF.ImageCompression.Image_CCITT_G4
            End If
        Else
            ' Every value other than JBIG2 is handed to the internal setting by value, so
            ' PdfCompression and Internal.PDF.ImageCompression must agree numerically.
            m_NativePDF.BitonalImageCompression = Compression
        End If
    End Sub

    ''' <summary>Sets the method used to compress a color image that will be added on the current PDF page.</summary>
    Public Sub SetCompressionForColorImage(ByVal Compression As PdfCompression)
        ' As with the other compression setters, this assumes m_NativePDF is set.
        m_NativePDF.ColorImageCompression = Compression
    End Sub

#End Region

#Region "Add Image"

    ''' <summary>Adds a TorreZo image on the current page.</summary>
    ''' <param name="ImageID">The TorreZo image identifier.</param>
    ''' <param name="ImageMask">True if the image must be used as an ImageMask, otherwise False.
    ''' If True, the drawing is rendered with the ImageMask drawing method. The ImageMask method is like a 'stencil'
    ''' process. It colorizes a part of the current drawing object area by using the current brush. In the
    ''' resulting PDF document, the image is a monochrome bitmap with 1 color (current brush) for pixels
    ''' having a black color, and transparency for those having white color. Pixels with another color
    ''' are colorized by the current pen and brush. It's the same technique for mixing color when using
    ''' pastel. The lower is the black component of the modified pixel, the strongest is the brush color.
    ''' The current brush must have a semi-opaque color because an opaque color will hide the pixel since it mixes with
    ''' the color of the black pixels (ARGB : 0,0,0,0).</param>
    ''' <param name="DrawImage">Whether the image should be drawed on a new PDF page.</param>
    ''' <returns>The resource name of the image.</returns>
    Public Function AddImageFromGdPictureImage(ByVal ImageID As Int32, ByVal ImageMask As Boolean, ByVal DrawImage As Boolean) As String
        ' An ImageID that the bitmap manager cannot resolve gives Nothing here, which
        ' AddImageFromBitmap reports as InvalidParameter.
        Return AddImageFromBitmap(Globals.GdPictureBitmapManager.GetGdiplusBitmap(ImageID), ImageMask, DrawImage)
    End Function

    ''' <summary>Adds a System.Drawing.Bitmap image on the current page.</summary>
    ''' <param name="bitmap">The bitmap.</param>
    ''' <param name="ImageMask">True if the image must be used as an ImageMask, otherwise False.
    ''' If True, the drawing is rendered with the ImageMask drawing method. The ImageMask method is like a 'stencil'
    ''' process. It colorizes a part of the current drawing object area by using the current brush. In the
    ''' resulting PDF document, the image is a monochrome bitmap with 1 color (current brush) for pixels
    ''' having a black color, and transparency for those having white color. Pixels with another color
    ''' are colorized by the current pen and brush. It's the same technique for mixing color when using
    ''' pastel. The lower is the black component of the modified pixel, the strongest is the brush color.
    ''' The current brush must have a semi-opaque color because an opaque color will hide the pixel since it mixes with
    ''' the color of the black pixels (ARGB : 0,0,0,0).</param>
    ''' <param name="DrawImage">Whether the image should be drawed on a new PDF page.</param>
    ''' <returns>The resource name of the image.</returns>
    Public Function AddImageFromBitmap(ByVal bitmap As Bitmap, ByVal ImageMask As Boolean, ByVal DrawImage As Boolean) As String
        Dim ImageName As String = ""
        ' The null check comes before the document checks, so a null bitmap reports
        ' InvalidParameter even when no document is loaded.
        If Not bitmap Is Nothing Then
            If HasNativePDF() Then
                If CheckEncryption() Then
                    m_Stat = m_NativePDF.AddBitmap(bitmap, ImageMask, ImageName, True)
                    If DrawImage AndAlso m_Stat = TorreZoStatus.OK Then
                        ' The page size is the pixel size divided by the bitmap's stored
                        ' resolution, scaled so that neither side exceeds 200 while the aspect
                        ' ratio is kept. For a 3000 x 1500 bitmap at 10 dpi, x = 300 and y = 150.
                        ' The width cap then gives y = 150 * 200 / 300 = 100 and x = 200.
                        Dim x As Single = bitmap.Width / bitmap.HorizontalResolution
                        Dim y As Single = bitmap.Height / bitmap.VerticalResolution
                        If x > 200 Then
                            y = y * (200 / x)
                            x = 200
                        End If
                        ' This runs after the width cap because shrinking x can still leave y
                        ' above 200 for tall images. For example, 400 x 800 becomes 200 x 400
                        ' after the first cap, then 100 x 200 here.
                        If y > 200 Then
                            x = x * (200 / y)
                            y = 200
                        End If

                        ' The caller's unit mode and origin are saved here and restored below, so
                        ' the temporary switch to inches (x and y are inches) and a top-left origin does not carry over
                        ' into later drawing calls. The restore runs whether DrawImage succeeds or
                        ' not. An exception between the two would skip it.
                        Dim Unit As Internal.PDF.PdfUnitMode = m_NativePDF.GetUnits()
                        Dim Origin As Internal.PDF.PdfOrigin = m_NativePDF.GetOrigin()

                        m_NativePDF.SetUnitMode(Internal.PDF.PdfUnitMode.PdfUnitInch)
                        m_NativePDF.Origin(Internal.PDF.PdfOrigin.PdfOriginTopLeft)
                        m_NativePDF.NewPage(x, y)

                        ' With a top-left origin, drawing at 0,0 at the page's own size fills the
                        ' new page exactly. This status replaces the one from AddBitmap, so a
                        ' failed draw is reported even though the image resource was already
                        ' added.
                        m_Stat = m_NativePDF.DrawImage(ImageName, 0, 0, x, y)

                        m_NativePDF.Origin(Origin)
                        m_NativePDF.SetUnitMode(Unit)
                    End If
                Else
                    m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                End If
            Else
                m_Stat = TorreZoStatus.GenericError
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        ' This is empty when the bitmap was rejected or the document could not be used. If only
        ' the drawing of the new page failed, the name from AddBitmap is still returned.
        Return ImageName
    End Function

    ''' <summary>Deletes an image.</summary>
    ''' <param name="ImageResName">The resource name of the image.</param>
    ''' <returns>The return status of the operation.</returns>
    Public Function DeleteImage(ByVal ImageResName As String) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.DeleteBitmap(ImageResName)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Replace the content of an image already added.</summary>
    ''' <param name="ImageResName">The resource name of the image.</param>
    ''' <param name="ImageID">The TorreZo image identifier.</param>
    ''' <param name="ImageMask">True if the image must be used as an ImageMask, otherwise False.</param>
    ''' <returns>The return status of the operation.</returns>
    ''' <example>This sample shows how to replace the content of an image already added.
    ''' <code>Dim status as TorreZoStatus = NativePDF.ReplaceImage(resName, GdPic.ImageID, False)
    ''' If status = TorreZoStatus.OK Then 'Successfully updated</code></example>
    Public Function ReplaceImage(ByVal ImageResName As String, ByVal ImageID As Int32, ByVal ImageMask As Boolean) As TorreZoStatus
        ' The short overload passes CheckSize as False.
        Return ReplaceImage(ImageResName, ImageID, ImageMask, False)
    End Function

    ''' <summary>Replace the content of an image already added.</summary>
    ''' <param name="ImageResName">The resource name of the image.</param>
    ''' <param name="ImageID">The TorreZo image identifier.</param>
    ''' <param name="ImageMask">True if the image must be used as an ImageMask, otherwise False.</param>
    ''' <param name="CheckSize">True to check size of both image into the PDF file, False otherwise.</param>
    ''' <returns>The return status of the operation.</returns>
    Public Function ReplaceImage(ByVal ImageResName As String, ByVal ImageID As Int32, ByVal ImageMask As Boolean, ByVal CheckSize As Boolean) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        Dim ImageName As String = ""
        ' The licence is checked before the bitmap lookup. An ImageID the bitmap manager cannot
        ' resolve gives Nothing, which is reported as InvalidParameter.
        Dim bitmap As Bitmap = Globals.GdPictureBitmapManager.GetGdiplusBitmap(ImageID)
        If Not bitmap Is Nothing Then
            If HasNativePDF() Then
                If CheckEncryption() Then
                    ' CheckSize is passed straight to the native replace call.
                    m_Stat = m_NativePDF.ReplaceBitmap(bitmap, ImageMask, ImageResName, True, CheckSize)
                Else
                    m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                End If
            Else
                m_Stat = TorreZoStatus.GenericError
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Gets the coordinates of Image in content.
    ''' </summary>
    ''' <param name="ImageIdx">The index of image in content.</param>
    ''' <param name="x0">Left. (For more information, read Coordinate systems in TorreZo.NET)</param>
    ''' <param name="y0">Top. (For more information, read Coordinate systems in TorreZo.NET)</param>
    ''' <param name="x1">Right. (For more information, read Coordinate systems in TorreZo.NET)</param>
    ''' <param name="y1">Bottom. (For more information, read Coordinate systems in TorreZo.NET)</param>
    ''' <param name="x2">Affine transformation a. (For more information, read Coordinate systems in TorreZo.NET)</param>
    ''' <param name="y2">Affine transformation b. (For more information, read Coordinate systems in TorreZo.NET)</param>
    Public Function GetPageImageCoordinates(ByVal ImageIdx As Integer, ByRef x0 As Single, ByRef y0 As Single, ByRef x1 As Single, ByRef y1 As Single, ByRef x2 As Single, ByRef y2 As Single) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' The native call returns only a Boolean, so any failure is reported as
                ' GenericError.
                If m_NativePDF.GetImageCoordinates(ImageIdx, x0, y0, x1, y1, x2, y2) Then
                    m_Stat = TorreZoStatus.OK
                Else
                    m_Stat = TorreZoStatus.GenericError
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Gets the list of filters used to encode the image.
    ''' </summary>
    ''' <param name="ImageIdx">The index of image in content.</param>
    Public Function GetPageImageFilters(ByVal ImageIdx As Integer) As String()
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return Nothing
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim aInfo As String() = Nothing
                m_Stat = m_NativePDF.GetImageFilters(ImageIdx, aInfo)
                ' Assigning to the function name sets the result. aInfo is returned whatever
                ' status GetImageFilters gives, and it may be Nothing.
                GetPageImageFilters = aInfo
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                Return Nothing
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Gets the image masking mode of Image in content.
    ''' </summary>
    ''' <param name="ImageIdx">The index of image in content.</param>
    Public Function GetPageImageMaskMode(ByVal ImageIdx As Integer) As PdfImageMaskType
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim aInfo As String() = Nothing
                Dim maskType As Internal.PDF.PdfImageMaskType
                m_Stat = m_NativePDF.GetImageMaskMode(ImageIdx, maskType)
                ' The internal mask type is returned as the public PdfImageMaskType, so both enums
                ' must keep matching numeric values. If GetImageMaskMode fails, maskType still
                ' holds whatever it has, by default the enum's zero value. The status is available
                ' only in m_Stat.
                Return maskType
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                Return PdfImageMaskType.MaskTypeNone
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
            Return PdfImageMaskType.MaskTypeNone
        End If
    End Function


    ''' <summary>
    ''' Gets the horizontal and vertical resolution of the image in pixels per inch.
    ''' </summary>
    ''' <param name="ImageIdx">The index of image in content.</param>
    ''' <param name="HorizontalResolution">The horizontal resolution.</param>
    ''' <param name="VerticalResolution">The vertical resolution.</param>
    Public Function GetPageImageResolution(ByVal ImageIdx As Integer, ByRef HorizontalResolution As Single, ByRef VerticalResolution As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.GetImageResolution(ImageIdx, HorizontalResolution, VerticalResolution)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

#End Region

End Class
