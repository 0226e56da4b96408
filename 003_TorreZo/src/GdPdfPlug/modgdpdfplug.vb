' Wraps a native PDF plug-in DLL through Declare statements, and adds helpers that turn page sizes
' into zoom factors and pixel sizes and that render pages to an image or a device context. Callers
' get a document handle from GDPDFPLUGLoadFromFile or GDPDFPLUGLoadFromStream, pass it to the
' other calls, and release it with GDPDFPLUGClose; EnableGdpdfPlug checks that the DLL loads and
' is recent enough. The native side keeps a current page per handle, so each size or render helper
' selects the requested page before reading sizes or rasterizing. Sizes come from page points
' divided by 72 to get inches, swapped for quarter turns, then multiplied by 96 pixels per inch
' and the zoom. The Disposable base gives subclasses one Dispose(Boolean) hook, called from both
' the public Dispose and the finalizer.
Imports System.Runtime.InteropServices.ComTypes
Namespace GdPdfPlug
    ''' <summary>
    ''' Subclasses put all cleanup in Dispose(Boolean); the flag tells them whether the call came
    ''' from user code (True) or from the finalizer (False).
    ''' </summary>
    Public MustInherit Class Disposable : Implements IDisposable
        Protected MustOverride Sub Dispose(ByVal disposing As Boolean)
        Protected Sub New()
        End Sub
        ''' <summary>
        ''' Passes False, so by the usual pattern an override releases only unmanaged resources
        ''' here, since other managed objects may already be finalized.
        ''' </summary>
        Protected Overrides Sub Finalize()
            Try
                Dispose(False)
            Catch ex As Exception
                ' Exceptions must not leave the finalizer.
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub
    End Class
End Namespace
Module modgdpdfplug

    ''' <summary>
    ''' Sent to the native library by UnlockPdfPlug.
    ''' </summary>
    Public Const GDPDFPLUG_KEY As String = "YOUR_GDPDFPLUG_LICENSE_KEY"
    ''' <summary>
    ''' Lowest DLL version EnableGdpdfPlug accepts; it is compared as a Double with &gt;=.
    ''' </summary>
    Private Const GDPDFPLUG_VERSION As Double = 1.160001
    ''' <summary>
    ''' Pixels per inch used to turn page sizes in inches into screen pixels and back again.
    ''' </summary>
    Public Const DPI_SCREEN As Integer = 96
    Public Const MAX_PIXEL_FOR_PDF_RENDERING As Integer = 10000
    ''' <summary>
    ''' Passed as the Mode argument of GDPDFPLUG_SetRenderingMode before each rasterization.
    ''' </summary>
    Public Enum PdfRasterDestinationDev
        PRDDontCare = 0
        PRDScreen = 1
        PRDPrinter = 2
    End Enum
    ''' <summary>
    ''' The Unicode declarations marshal strings as UTF-16; the Ansi ones pass only handles and
    ''' numbers. Document handles are IntPtr values from a load call, and the wrappers below treat a
    ''' return of 1 (select, rasterize) or greater than 0 (encryption, password) as success.
    ''' </summary>
    Public Declare Unicode Function GDPDFPLUG_SetLicenseNumberW Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByRef sRegKey As String) As Integer
    Private Declare Unicode Function GDPDFPLUG_LoadFromFileW Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByRef FileName As String) As IntPtr
    Public Declare Unicode Function GDPDFPLUG_SetPasswordW Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr, ByRef Password As String) As Integer
    Public Declare Unicode Function GDPDFPLUG_GetDescriptionW Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr, ByVal nKEY As Integer) As IntPtr
    Public Declare Unicode Function GDPDFPLUG_GetTextAreaW Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As IntPtr
    Public Declare Unicode Function GDPDFPLUG_FindTextW Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr, ByRef Text As String, ByVal CaseSensitive As Boolean, ByRef Left As Single, ByRef Top As Single, ByRef Width As Single, ByRef Height As Single, ByVal Occurence As Integer, ByRef index As Integer) As Boolean
    Public Declare Ansi Function GDPDFPLUG_GetMetadataW Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr) As IntPtr
    Public Declare Ansi Function GDPDFPLUG_Close Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal DocumentID As IntPtr) As Integer
    Public Declare Ansi Function GDPDFPLUG_HasEncryption Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr) As Integer
    Public Declare Ansi Function GDPDFPLUG_PageCount Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr) As Integer
    Public Declare Ansi Function GDPDFPLUG_SelectPage Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr, ByVal PageNumber As Integer) As Integer
    ''' <summary>
    ''' GPImage receives an image pointer that GDPDFPLUGRenderPageToGdPictureImage passes on to
    ''' modMain.LoadFromGdiPlusImage.
    ''' </summary>
    Public Declare Ansi Function GDPDFPLUG_Rasterize Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr, ByVal DPI As Double, ByRef GPImage As IntPtr, ByVal Width As Integer, ByVal height As Integer, ByVal Rotate As Integer, ByVal DisplayAnnotations As Boolean) As Integer
    Public Declare Ansi Function GDPDFPLUG_RasterizeToDC Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr, ByVal DPI As Double, ByVal DC As IntPtr, ByVal Rotate As Integer, ByVal DisplayAnnotations As Boolean) As Integer
    Public Declare Ansi Function GDPDFPLUG_PageHeight Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr) As Double
    Public Declare Ansi Function GDPDFPLUG_PageWidth Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr) As Double
    Public Declare Ansi Function GDPDFPLUG_GetCurrentPage Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr) As Integer
    Public Declare Ansi Function GDPDFPLUG_PageRotation Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr) As Integer
    Public Declare Ansi Function GDPDFPLUG_GetVersion Lib "GdPicture.NET.pdf.gdpdfplug.dll" () As Double
    Public Declare Ansi Function GDPDFPLUG_GetEncryptionScheme Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr) As Integer
    Public Declare Ansi Function GDPDFPLUG_LoadFromStream Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal Stream As IStream) As IntPtr
    Public Declare Ansi Sub GDPDFPLUG_SetRenderingMode Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr, ByVal Mode As Integer)
    Public Declare Ansi Function GDPDFPLUG_GetImageCount Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr) As Integer
    Public Declare Ansi Function GDPDFPLUG_GetImage Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr, ByVal ImageIDX As Integer) As IntPtr
    Public Declare Ansi Function GDPDFPLUG_GetTextStruct Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr) As IntPtr
    Public Declare Ansi Sub GDPDFPLUG_GetImageResolution Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr, ByVal ImageIdx As Integer, ByRef XRes As Single, ByRef YRes As Single)
    Public Declare Ansi Sub GDPDFPLUG_SetOffsetX Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr, ByVal Offset As Integer)
    Public Declare Ansi Sub GDPDFPLUG_SetExtraTextExtraction Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr, ByVal mode As Integer)
    Public Declare Ansi Sub GDPDFPLUG_SetOffsetY Lib "GdPicture.NET.pdf.gdpdfplug.dll" (ByVal PdfID As IntPtr, ByVal Offset As Integer)

    ''' <summary>
    ''' Set once a version check passes; after that EnableGdpdfPlug returns at once without calling
    ''' into the DLL.
    ''' </summary>
    Private GDPDFPLUG_ENABLED As Boolean = False
    Public Function GDPDFPLUGLoadFromStream(ByRef Stream As IStream) As IntPtr
        Return GDPDFPLUG_LoadFromStream(Stream)
    End Function

    Public Function GDPDFPLUGLoadFromFile(ByVal FilePath As String) As IntPtr
        Return GDPDFPLUG_LoadFromFileW(FilePath)
    End Function

    ''' <summary>
    ''' An obsolete DLL leaves the flag False, so every later call checks again and throws again
    ''' until a newer DLL is present.
    ''' </summary>
    Public Function EnableGdpdfPlug() As Boolean
        Dim bError As Boolean = False
        Dim ErrorMessage As String = ""
        If GDPDFPLUG_ENABLED = False Then
            Try
                Dim Version As Double = GDPDFPLUG_GetVersion()
                If Version >= GDPDFPLUG_VERSION Then
                    GDPDFPLUG_ENABLED = True
                Else
                    bError = True
                    ErrorMessage = "The version of GdPicture.NET.pdf.gdpdfplug.dll is obsolete. Please, copy last version of this dll into your application directory at: " & Application.StartupPath
                End If
            Catch ex As Exception
                bError = True
                ErrorMessage = "Can not found GdPicture.NET.pdf.gdpdfplug.dll. Please, copy last version of this dll into your application directory at: " & Application.StartupPath
            End Try
            If bError Then
                Throw New Exception(ErrorMessage)
            End If
        End If
        Return GDPDFPLUG_ENABLED
    End Function

    ''' <summary>
    ''' Returns the page height in screen pixels at the given zoom, or 0 when the page cannot be
    ''' selected; for example, 842 points is about 11.69 inches, which at zoom 1 gives about 1122.7
    ''' pixels.
    ''' </summary>
    Public Function GDPDFPLUGGetHeightForZoom(ByVal PdfID As IntPtr, ByVal Zoom As Double, ByVal Rotation As RotateFlipType, ByVal PageNo As Integer) As Double
        Dim Width As Double, Height As Double
        If GDPDFPLUG_SelectPage(PdfID, PageNo) = 1 Then
            GDPDFPLUGPageSizes(PdfID, Width, Height, Rotation, PageNo)
            Return Zoom * Height * DPI_SCREEN
        Else
            Return 0
        End If
    End Function

    Public Function GDPDFPLUGGetWidthForZoom(ByVal PdfID As IntPtr, ByVal Zoom As Double, ByVal Rotation As RotateFlipType, ByVal PageNo As Integer) As Double
        Dim Width As Double, Height As Double
        If GDPDFPLUG_SelectPage(PdfID, PageNo) = 1 Then
            GDPDFPLUGPageSizes(PdfID, Width, Height, Rotation, PageNo)
            Return Zoom * Width * DPI_SCREEN
        Else : Return 0
        End If
    End Function
    ''' <summary>
    ''' Unlike the handle overload, this one has no failure path: it sets PageIndex and divides by
    ''' the height it reads, and Double division by a zero height gives infinity rather than an
    ''' exception.
    ''' </summary>
    Public Function GDPDFPLUGGetZoomForHeight(ByVal PDF As TorreZo.Interop.Pdf.PdfDocument, ByVal HeightPixel As Integer, ByVal Rotation As RotateFlipType, ByVal PageNo As Integer) As Double
        PDF.PageIndex = PageNo
        Dim Width As Double, Height As Double
        GDPDFPLUGPageSizes(PDF, Width, Height, Rotation, PageNo)
        ' Pixels over inches over 96; for example, 1000 pixels on an 11.69-inch page gives a zoom
        ' of about 0.89.
        Return HeightPixel / Height / DPI_SCREEN
    End Function

    Public Function GDPDFPLUGGetZoomForHeight(ByVal PdfID As IntPtr, ByVal HeightPixel As Integer, ByVal Rotation As RotateFlipType, ByVal PageNo As Integer) As Double
        Dim Width As Double, Height As Double
        If GDPDFPLUG_SelectPage(PdfID, PageNo) = 1 Then
            GDPDFPLUGPageSizes(PdfID, Width, Height, Rotation, PageNo)
            Return HeightPixel / Height / DPI_SCREEN
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Inverse of GDPDFPLUGGetWidthForZoom: 800 pixels on a 595-point (8.26-inch) page gives 800 /
    ''' 8.26 / 96, about 1.008.
    ''' </summary>
    Public Function GDPDFPLUGGetZoomForWidth(ByVal PdfID As IntPtr, ByVal WidthPixel As Integer, ByVal Rotation As RotateFlipType, ByVal PageNo As Integer) As Double
        Dim Width As Double, Height As Double, ZOOM As Double
        If GDPDFPLUG_SelectPage(PdfID, PageNo) = 1 Then
            GDPDFPLUGPageSizes(PdfID, Width, Height, Rotation, PageNo)
            ZOOM = WidthPixel / Width / DPI_SCREEN
        Else
            ZOOM = 0
        End If
        Return ZOOM
    End Function

    Public Function GDPDFPLUGGetZoomForWidth(ByVal PDF As TorreZo.Interop.Pdf.PdfDocument, ByVal WidthPixel As Integer, ByVal Rotation As RotateFlipType, ByVal PageNo As Integer) As Double
        PDF.PageIndex = PageNo
        Dim Width As Double, Height As Double
        GDPDFPLUGPageSizes(PDF, Width, Height, Rotation, PageNo)
        Return WidthPixel / Width / DPI_SCREEN
    End Function

    ''' <summary>
    ''' Fills Width and Height in inches for the page as it will be shown. If the page cannot be
    ''' selected, both ByRef values keep what the caller passed in.
    ''' </summary>
    Public Sub GDPDFPLUGPageSizes(ByVal PdfID As IntPtr, ByRef Width As Double, ByRef Height As Double, ByVal Rotation As RotateFlipType, ByVal PageNo As Integer)
        Dim newVal As Double
        newVal = Height
        If GDPDFPLUG_SelectPage(PdfID, PageNo) = 1 Then
            Width = GDPDFPLUG_PageWidth(PdfID) / 72
            Height = GDPDFPLUG_PageHeight(PdfID) / 72
            ' The requested rotation swaps the sides for a quarter turn; 180 degrees and the
            ' flip-only cases leave them as they are.
            If ToPDFRotation(Rotation) = 90 Or ToPDFRotation(Rotation) = 270 Then
                newVal = Height : Height = Width : Width = newVal
            End If
            Dim rot As Integer = GDPDFPLUG_PageRotation(PdfID)
            ' The page's own rotation swaps them again, so a page stored at 90 degrees and shown
            ' with a requested 90-degree turn comes back to its unrotated shape. Math.Abs also
            ' treats -90 and -270 as quarter turns.
            If Math.Abs(rot) = 90 Or Math.Abs(rot) = 270 Then
                newVal = Height : Height = Width : Width = newVal
            End If
        End If
    End Sub

    Public Sub GDPDFPLUGPageSizes(ByVal PDF As TorreZo.Interop.Pdf.PdfDocument, ByRef Width As Double, ByRef Height As Double, ByVal Rotation As RotateFlipType, ByVal PageNo As Integer)
        Dim newVal As Double
        newVal = Height
        PDF.PageIndex = PageNo
        Width = PDF.PageWidth / 72
        Height = PDF.PageHeight / 72
        If ToPDFRotation(Rotation) = 90 Or ToPDFRotation(Rotation) = 270 Then
            newVal = Height : Height = Width : Width = newVal
        End If
        If Math.Abs(PDF.Rotation) = 90 Or Math.Abs(PDF.Rotation) = 270 Then
            newVal = Height : Height = Width : Width = newVal
        End If
    End Sub

    ''' <summary>
    ''' Rasterizes one page into a new image, returns it through ImageID, and stamps the image with
    ''' the DPI actually used.
    ''' </summary>
    Public Function GDPDFPLUGRenderPageToGdPictureImage(ByRef ImageID As Integer, ByVal PdfID As IntPtr, ByVal PageNo As Integer, ByVal ZOOM As Double, ByVal Res As Double, ByVal SilentMode As Boolean, ByVal RenderFormFields As Boolean, ByVal Rotation As RotateFlipType, ByVal DestDev As PdfRasterDestinationDev, ByVal OffsetX As Integer, ByVal OffsetY As Integer) As GdPictureStatus
        ' Zoom is folded into the DPI: Res 96 with zoom 1.5 renders at 144 DPI, so an 8.26-inch
        ' page becomes about 1190 pixels wide.
        If ZOOM <> 1 Then Res *= ZOOM
        Dim S As GdPictureStatus
        Dim Width As Double, Height As Double
        Dim Code As Integer
        Dim GDIPImage As IntPtr
        If GDPDFPLUG_SelectPage(PdfID, PageNo) = 1 Then
            GDPDFPLUGPageSizes(PdfID, Width, Height, Rotation, PageNo)
            Width = Math.Round(Width * Res)
            Height = Math.Round(Height * Res)
            ' A tiny zoom can round a side to 0; each side is kept at least 1 pixel.
            If CInt(Width) <= 0 Then Width = 1
            If CInt(Height) <= 0 Then Height = 1
            ' Offsets and rendering mode are state held on the handle, so they must be set before
            ' the rasterize call reads them.
            GDPDFPLUG_SetOffsetX(PdfID, OffsetX)
            GDPDFPLUG_SetOffsetY(PdfID, OffsetY)
            GDPDFPLUG_SetRenderingMode(PdfID, DestDev)
            Code = GDPDFPLUG_Rasterize(PdfID, Res, GDIPImage, CInt(Width), CInt(Height), ToPDFRotation(Rotation), RenderFormFields)
            ' A failure code shows a message box unless SilentMode is set.
            If Code <> 1 Then
                S = GdPictureStatus.PdfRasterizerRenderingPageError
                If Not SilentMode Then
                    MsgBox("Error rendering PDF page: " + Trim(Str(PageNo)), MsgBoxStyle.Critical)
                End If
            End If
            ' Whenever an image comes back, the status from loading it replaces the status set
            ' just above.
            If GDIPImage <> IntPtr.Zero Then S = modMain.LoadFromGdiPlusImage(ImageID, GDIPImage, False)
        Else
            S = GdPictureStatus.PdfRasterizerRenderingPageError
        End If

        ' The resolution is stamped only when loading succeeded, so ImageID is touched only on
        ' success.
        If S = GdPictureStatus.OK Then
            modMain.SetResolution(ImageID, CSng(Res), CSng(Res), False)
        End If
        Return S
    End Function

    ''' <summary>
    ''' Draws the page straight onto the device context HDC at Res times zoom. S is assigned only on
    ''' the failure paths; a successful render returns the enum's default value.
    ''' </summary>
    Public Function GDPDFPLUGRenderPageToDC(ByRef HDC As IntPtr, ByVal PdfID As IntPtr, ByVal PageNo As Integer, ByVal ZOOM As Double, ByVal Res As Double, ByVal SilentMode As Boolean, ByVal RenderFormFields As Boolean, ByVal Rotation As RotateFlipType, ByVal DestDev As PdfRasterDestinationDev, ByVal OffsetX As Integer, ByVal OffsetY As Integer) As GdPictureStatus
        If ZOOM <> 1 Then Res *= ZOOM
        Dim S As GdPictureStatus
        Dim Width As Double, Height As Double
        If GDPDFPLUG_SelectPage(PdfID, PageNo) = 1 Then
            GDPDFPLUGPageSizes(PdfID, Width, Height, Rotation, PageNo)
            Width = Math.Round(Width * Res)
            Height = Math.Round(Height * Res)
            If CInt(Width) <= 0 Then Width = 1
            If CInt(Height) <= 0 Then Height = 1
            GDPDFPLUG_SetOffsetX(PdfID, OffsetX)
            GDPDFPLUG_SetOffsetY(PdfID, OffsetY)
            GDPDFPLUG_SetRenderingMode(PdfID, DestDev)
            ' Only DPI, rotation and the annotation flag reach the native call; the device
            ' context's own extent bounds the drawing.
            Dim Code As Integer = GDPDFPLUG_RasterizeToDC(PdfID, Res, HDC, ToPDFRotation(Rotation), RenderFormFields)
            If Code <> 1 Then
                S = GdPictureStatus.PdfRasterizerRenderingPageError
                If Not SilentMode Then
                    ' The message shows the DPI after zoom scaling.
                    MsgBox("Can't render page. Unexpected error. DPI: " + Str(Math.Round(Res)), MsgBoxStyle.Critical)
                End If
            End If
        Else
            S = GdPictureStatus.PdfRasterizerRenderingPageError
        End If
        Return S
    End Function
    ''' <summary>
    ''' Any positive native result counts as encrypted.
    ''' </summary>
    Public Function GDPDFPLUGHasEncryption(ByVal PdfID As IntPtr) As Boolean
        Return GDPDFPLUG_HasEncryption(PdfID) > 0
    End Function

    ''' <summary>
    ''' The native call returns a pointer to a wide string, which modHelper.PtrToStrW converts to a
    ''' managed String.
    ''' </summary>
    Public Function GDPDFPLUGGetDescription(ByVal PdfID As IntPtr, ByVal Key As Integer) As String
        Return modHelper.PtrToStrW(GDPDFPLUG_GetDescriptionW(PdfID, Key))
    End Function
    Public Function GDPDFPLUGGetMetadata(ByVal PdfID As IntPtr) As String
        Return modHelper.PtrToStrW(GDPDFPLUG_GetMetadataW(PdfID))
    End Function

    Public Function GDPDFPLUGSelectPage(ByVal PdfID As IntPtr, ByVal Page As Integer) As Boolean
        Return GDPDFPLUG_SelectPage(PdfID, Page) = 1
    End Function

    ''' <summary>
    ''' A zero page count shows a message unless SilentMode is set; the count is returned either
    ''' way.
    ''' </summary>
    Public Function GDPDFPLUGGetPageCount(ByVal PdfID As IntPtr, ByVal SilentMode As Boolean) As Integer
        Dim Count As Integer = GDPDFPLUG_PageCount(PdfID)
        If Count = 0 AndAlso Not SilentMode Then MsgBox("This PDF file has no page", MsgBoxStyle.Critical)
        Return Count
    End Function
    ''' <summary>
    ''' The native integer is cast straight to PdfEncryption, so the enum's values must match the
    ''' native codes.
    ''' </summary>
    Public Function GDPDFPLUGGetEncryptionScheme(ByVal PdfID As IntPtr) As PdfEncryption
        Return CType(GDPDFPLUG_GetEncryptionScheme(PdfID), PdfEncryption)
    End Function
    ''' <summary>
    ''' True when the native call returns a positive value, meaning the password was accepted.
    ''' </summary>
    Public Function GDPDFPLUGSetPassword(ByVal PdfID As IntPtr, ByVal PassWord As String) As Boolean
        Return GDPDFPLUG_SetPasswordW(PdfID, PassWord) > 0
    End Function

    ''' <summary>
    ''' The key is copied into a local variable because the declaration takes the string ByRef.
    ''' </summary>
    Public Sub UnlockPdfPlug()
        Dim Key As String = GDPDFPLUG_KEY
        GDPDFPLUG_SetLicenseNumberW(Key)
    End Sub

    Public Function GDPDFPLUGClose(ByVal hPDF As IntPtr) As Integer
        Return GDPDFPLUG_Close(hPDF)
    End Function


    ''' <summary>
    ''' Reduces a RotateFlipType to clockwise degrees and ignores the flip; any value not listed,
    ''' including no rotation, gives 0.
    ''' </summary>
    Private Function ToPDFRotation(ByVal Rotation As RotateFlipType) As Integer
        Dim res As Integer = 0
        Select Case Rotation
            Case RotateFlipType.Rotate90FlipNone, RotateFlipType.Rotate90FlipX
                res = 90
            Case RotateFlipType.Rotate180FlipNone, RotateFlipType.Rotate180FlipX
                res = 180
            Case RotateFlipType.Rotate270FlipNone, RotateFlipType.Rotate270FlipX
                res = 270
        End Select
        Return res
    End Function
End Module
