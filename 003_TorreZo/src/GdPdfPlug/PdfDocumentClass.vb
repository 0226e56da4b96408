Namespace GdPdfPlug
    ''' <summary>
    ''' The document class behind the PdfDocument interface: one document loaded by the PDF
    ''' plug-in (modgdpdfplug), read through its handle.
    ''' </summary>
    Public NotInheritable Class PdfDocumentClass
        Implements PdfDocument, IDisposable

        ''' <summary>
        ''' Plug-in handle of the loaded document; every member passes it to modgdpdfplug, and
        ''' Dispose sets it to zero after closing it.
        ''' </summary>
        Private m_PdfID As IntPtr
        ''' <summary>
        ''' Rasterizing resolution in dots per inch, which Render multiplies by m_ZoomFactor.
        ''' </summary>
        Private m_Resolution As UInt32 = modgdpdfplug.DPI_SCREEN
        Private m_ZoomFactor As Double = 1
        ''' <summary>
        ''' Extra rotation on top of the page's own; Render passes it to the rasterizer and the
        ''' Rotation getter adds it to the page rotation.
        ''' </summary>
        Private m_Rotation As Integer

        ''' <summary>
        ''' Takes the handle of a document the plug-in has already loaded; this object then closes
        ''' it in Dispose.
        ''' </summary>
        Friend Sub New(ByVal PdfID As IntPtr)
            m_PdfID = PdfID
        End Sub

        Public ReadOnly Property PageCount As Integer Implements PdfDocument.PageCount
            Get
                Return modgdpdfplug.GDPDFPLUG_PageCount(m_PdfID)
            End Get
        End Property

        Public Property PageIndex As Integer Implements PdfDocument.PageIndex
            Get
                Return modgdpdfplug.GDPDFPLUG_GetCurrentPage(m_PdfID)
            End Get
            Set(value As Integer)
                modgdpdfplug.GDPDFPLUG_SelectPage(m_PdfID, value)
            End Set
        End Property

        Public ReadOnly Property PageWidth As Integer Implements PdfDocument.PageWidth
            Get
                ' Render reads this same width as points, 72 to the inch, when it sizes the
                ' bitmap.
                Return CInt(modgdpdfplug.GDPDFPLUG_PageWidth(m_PdfID))
            End Get
        End Property

        Public ReadOnly Property PageHeight As Integer Implements PdfDocument.PageHeight
            Get
                Return CInt(modgdpdfplug.GDPDFPLUG_PageHeight(m_PdfID))
            End Get
        End Property

        ''' <summary>
        ''' Draws the current page, rasterized at Resolution × ZoomFactor, into Destination (an
        ''' Image), or saves it into Destination (a Stream) in the ImageType format.
        ''' </summary>
        Public Sub Render(Destination As Object, Optional ImageType As String = "Image/Bmp") Implements PdfDocument.Render
            ' Example: a 612 by 792 page at 96 dpi and zoom 1.5 gives dRes 144 and a 1224 by 1584
            ' bitmap; Math.Max keeps a zero-sized page at one pixel.
            Dim dRes As Double = m_Resolution * m_ZoomFactor
            Dim nWidth As Integer = Math.Max(1, CInt(Math.Round(modgdpdfplug.GDPDFPLUG_PageWidth(m_PdfID) / 72 * dRes)))
            Dim nHeight As Integer = Math.Max(1, CInt(Math.Round(modgdpdfplug.GDPDFPLUG_PageHeight(m_PdfID) / 72 * dRes)))
            Dim nImage As Integer, pGdipImage As IntPtr
            ' Success is reported as 1 together with a GDI+ image; otherwise the call throws
            ' before the Try, while no library image exists yet.
            If modgdpdfplug.GDPDFPLUG_Rasterize(m_PdfID, dRes, pGdipImage, nWidth, nHeight, m_Rotation, False) <> 1 OrElse pGdipImage = IntPtr.Zero Then Throw New InvalidOperationException("The page could not be rendered.")
            ' From here the page is a library image whose identifier the Finally block disposes,
            ' whichever way Render leaves.
            If modMain.LoadFromGdiPlusImage(nImage, pGdipImage, False) <> GdPictureStatus.OK Then Throw New InvalidOperationException("The page could not be rendered.")
            Try
                Dim oPage As Bitmap = modMain.GetGdiplusBitmap(nImage)
                If TypeOf Destination Is Image Then
                    ' The page is drawn from the destination's top-left corner; a smaller
                    ' destination clips it.
                    Using g As Graphics = Graphics.FromImage(CType(Destination, Image))
                        g.DrawImage(oPage, 0, 0)
                    End Using
                ElseIf TypeOf Destination Is IO.Stream Then
                    Dim oFormat As Imaging.ImageFormat = Imaging.ImageFormat.Bmp
                    ' Matching ignores case; an unknown type, the default included, is saved as
                    ' BMP.
                    Select Case LCase(ImageType)
                        Case "image/png" : oFormat = Imaging.ImageFormat.Png
                        Case "image/jpeg", "image/jpg" : oFormat = Imaging.ImageFormat.Jpeg
                        Case "image/tiff" : oFormat = Imaging.ImageFormat.Tiff
                        Case "image/gif" : oFormat = Imaging.ImageFormat.Gif
                    End Select
                    oPage.Save(CType(Destination, IO.Stream), oFormat)
                Else
                    Throw New ArgumentException("Destination must be an Image or a Stream.")
                End If
            Finally
                modMain.DisposeImage(nImage)
            End Try
        End Sub

        Public Function ExtractText(Optional [Option] As Integer = 0) As String Implements PdfDocument.ExtractText
            ' The plug-in returns a string pointer that PtrToStrW turns into the returned String.
            Return PtrToStrW(modgdpdfplug.GDPDFPLUG_GetTextAreaW(m_PdfID, -1, -1, -1, -1))
        End Function

        Public Property Resolution As UInt32 Implements PdfDocument.Resolution
            Get
                Return m_Resolution
            End Get
            Set(value As UInt32)
                m_Resolution = value
            End Set
        End Property

        Public Property ZoomFactor As Double Implements PdfDocument.ZoomFactor
            Get
                Return m_ZoomFactor
            End Get
            Set(value As Double)
                m_ZoomFactor = value
            End Set
        End Property

        Public Property Rotation As Integer Implements PdfDocument.Rotation
            Get
                ' Reads the page's own rotation plus the stored extra, while the setter stores
                ' only the extra: setting 90 on a page rotated 90 reads back 180.
                Return modgdpdfplug.GDPDFPLUG_PageRotation(m_PdfID) + m_Rotation
            End Get
            Set(value As Integer)
                m_Rotation = value
            End Set
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Zeroing the handle makes a second Dispose do nothing.
            If m_PdfID <> IntPtr.Zero Then modgdpdfplug.GDPDFPLUG_Close(m_PdfID)
            m_PdfID = IntPtr.Zero
        End Sub
    End Class
End Namespace
