Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Drawing

''' <summary>
''' The AnnotationManager class allows you to add, edit, delete annotations. Annotations are supported on PDF, JPEG, PNG, GIF, BMP, TIFF and Metafiles.
''' </summary>
''' <remarks>
''' AnnotationManager is compliant with PDF annotations, JPEG, GIF, PNG and TIFF tags. More info about PDF annotations has been published <a href="http://wwwimages.adobe.com/content/dam/Adobe/en/devnet/acrobat/pdfs/PDF32000_2008.pdf">here<a/> and about TIFF tags <a href="http://partners.adobe.com/public/developer/en/xmp/sdk/XMPspecification.pdf">here<a/>.
''' </remarks>
<ComClass("8C19440D-B170-498E-8001-51249CF345A1", "D1A13C5E-83B5-41AB-ACC4-1DEF32736A4A", "25B4AFD3-C2DE-424B-B65C-C87822383DC9")> _
Public NotInheritable Class AnnotationManager
    Implements IDisposable
    ''' <summary>
    ''' These constants must equal the GUIDs in the ComClass attribute. Changing any of them makes
    ''' registered COM clients lose the class or its events.
    ''' </summary>
    Public Const ClassId As String = "8C19440D-B170-498E-8001-51249CF345A1"
    Public Const InterfaceId As String = "D1A13C5E-83B5-41AB-ACC4-1DEF32736A4A"
    Public Const EventsId As String = "25B4AFD3-C2DE-424B-B65C-C87822383DC9"
    ''' <summary>
    ''' Created with the manager. WithEvents lets the Handles clauses below attach to it. Dispose
    ''' sets it to Nothing, which is why most methods check for Nothing before use.
    ''' </summary>
    WithEvents m_AnnotationUnderLayer As New cAnnotationUnderLayer(Nothing, False)
    ''' <summary>
    ''' A bitmap handle from the bitmap manager. 0 means no image is bound.
    ''' </summary>
    Private m_NativeImage As Integer = 0
    Private m_NativePDF As TorreZoPDF = Nothing
    Private m_DocumentType As DocumentType = DocumentType.DocumentTypeUnknown
    ''' <summary>
    ''' The last recorded status. Several methods return it unchanged when none of their steps sets
    ''' it.
    ''' </summary>
    Private m_Stat As TorreZoStatus
    ''' <summary>
    ''' The page whose annotations the layer currently holds, 1-based. 0 when nothing is loaded.
    ''' </summary>
    Private m_CurrentPage As Integer
    Private m_Disposed As Boolean

    Friend ReadOnly Property AnnotationUnderLayer() As cAnnotationUnderLayer
        Get
            Return m_AnnotationUnderLayer
        End Get
    End Property

    ''' <summary>
    ''' The layer's events are re-raised unchanged as Friend events, so only code in this assembly
    ''' can subscribe. Indexes refer to the annotations of the current page.
    ''' </summary>
    Friend Event AnnotationSelected_Forward(ByVal AnnotationIdx As Integer)
    Private Sub AnnotationSelected(ByVal Idx As Integer) Handles m_AnnotationUnderLayer.AnnotationSelected
        RaiseEvent AnnotationSelected_Forward(Idx)
    End Sub

    Friend Event AnnotationAddedByUser_Forward(ByVal AnnotationIdx As Integer)
    Private Sub AnnotationAddedByUser(ByVal Idx As Integer) Handles m_AnnotationUnderLayer.AnnotationAddedByUser
        RaiseEvent AnnotationAddedByUser_Forward(Idx)
    End Sub

    Friend Event BeforeAnnotationAddedByUser_Forward(ByVal AnnotationIdx As Integer)
    Private Sub BeforeAnnotationAddedByUser(ByVal Idx As Integer) Handles m_AnnotationUnderLayer.BeforeAnnotationAddedByUser
        RaiseEvent BeforeAnnotationAddedByUser_Forward(Idx)
    End Sub

    Friend Event AnnotationRotated_Forward(ByVal AnnotationIdx As Integer)
    Private Sub AnnotationRotated(ByVal Idx As Integer) Handles m_AnnotationUnderLayer.AnnotationRotated
        RaiseEvent AnnotationRotated_Forward(Idx)
    End Sub

    Friend Event AnnotationMoved_Forward(ByVal AnnotationIdx As Integer)
    Private Sub AnnotationMoved(ByVal Idx As Integer) Handles m_AnnotationUnderLayer.AnnotationMoved
        RaiseEvent AnnotationMoved_Forward(Idx)
    End Sub

    Friend Event AnnotationClicked_Forward(ByVal AnnotationIdx As Integer)
    Private Sub AnnotationClicked(ByVal Idx As Integer) Handles m_AnnotationUnderLayer.AnnotationClicked
        RaiseEvent AnnotationClicked_Forward(Idx)
    End Sub

    Friend Event AnnotationResized_Forward(ByVal AnnotationIdx As Integer)
    Private Sub AnnotationResized(ByVal Idx As Integer) Handles m_AnnotationUnderLayer.AnnotationResized
        RaiseEvent AnnotationResized_Forward(Idx)
    End Sub

    Friend Event AnnotationStartEditingText_Forward(ByVal AnnotationIdx As Integer)
    Private Sub AnnotationStartEditingText(ByVal Idx As Integer) Handles m_AnnotationUnderLayer.AnnotationStartEditingText
        RaiseEvent AnnotationStartEditingText_Forward(Idx)
    End Sub

    Friend Event AnnotationEndEditingText_Forward(ByVal AnnotationIdx As Integer)
    Private Sub AnnotationEndEditingText(ByVal Idx As Integer) Handles m_AnnotationUnderLayer.AnnotationEndEditingText
        RaiseEvent AnnotationEndEditingText_Forward(Idx)
    End Sub

    Friend Event AnnotationDeleted_Forward(ByVal AnnotationIdx As Integer)
    Private Sub AnnotationDeleted(ByVal Idx As Integer) Handles m_AnnotationUnderLayer.AnnotationDeleted
        RaiseEvent AnnotationDeleted_Forward(Idx)
    End Sub


    Friend Event AnnotationModified_Forward(ByVal AnnotationIdx As Integer)
    Private Sub AnnotationModified(ByVal Idx As Integer) Handles m_AnnotationUnderLayer.AnnotationModified
        RaiseEvent AnnotationModified_Forward(Idx)
    End Sub

    Friend Event AllAnnotationsDeleted_Forward()
    Private Sub AllAnnotationsDeleted() Handles m_AnnotationUnderLayer.AllAnnotationsDeleted
        RaiseEvent AllAnnotationsDeleted_Forward()
    End Sub

    ''' <summary>
    ''' Raised with the page whose annotations were just replaced, so listeners can refresh that
    ''' page.
    ''' </summary>
    Friend Event AnnotationsReloaded(ByVal Page As Integer)

    ''' <summary>
    ''' Writes one page's annotations, received from the layer, directly onto that page. The (False,
    ''' False) selection saves the pending edits of the page being left and moves the native
    ''' document to PageNo, but does not reload this manager's layer. A throwaway manager bound to
    ''' the same native document then loads Data and writes it to the page now selected, so this
    ''' instance's layer is not overwritten. If PageNo cannot be selected, Data is dropped and no
    ''' event is raised.
    ''' </summary>
    Private Sub PageAnnotsRead(ByVal PageNo As Integer, ByVal Data As System.IO.MemoryStream) Handles m_AnnotationUnderLayer.PageAnnotsRead
        If SelectPage_Internal(PageNo, False, False) = TorreZoStatus.OK Then
            ' Disposing the throwaway manager runs its Close, which only clears its own fields,
            ' and then disposes its own layer. The native PDF or image stays bound to this
            ' manager.
            Using annot As New AnnotationManager
                Select Case Me.m_DocumentType
                    Case DocumentType.DocumentTypePDF
                        annot.InitFromGdPicturePDF(Me.m_NativePDF)
                    Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                        annot.InitFromGdPictureImage(Me.m_NativeImage)
                End Select
                ' In single-page mode, LoadAnnotationsFromXMP sets HasEdited. Without that flag,
                ' the SaveAnnotationsToPage call on the next line would write nothing.
                annot.LoadAnnotationsFromXMP(Data)
                annot.SaveAnnotationsToPage()
                RaiseEvent AnnotationsReloaded(PageNo)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The Annotation manager is saving the document to a file.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <param name="PageNo">The current processed page.</param>
    ''' <param name="PageCount">The number of pages to process.</param>
    Public Event SavingProgress(ByVal PageNo As Integer, ByVal PageCount As Integer)
#Region "Save"
    ''' <summary>
    ''' Gets the current processed page.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>A value of 1 represents the first page. A value of 0 means no pages are selected.</remarks>
    ''' <returns>The current 1-based processed page index.</returns>
    ''' <overloads>Property CurrentPage as Integer</overloads>
    Private ReadOnly Property CurrentPage() As Integer
        Get
            Select Case Me.m_DocumentType
                Case DocumentType.DocumentTypePDF
                    ' This reads the native document's own selection, not m_CurrentPage. The two
                    ' can differ while a page switch is in progress or after the native document
                    ' is paged directly.
                    If Me.m_NativePDF IsNot Nothing Then Return Me.m_NativePDF.GetCurrentPage()
                Case DocumentType.DocumentTypeMetaFile
                    ' A metafile is always a single page.
                    If Me.m_NativeImage <> 0 Then Return 1
                Case DocumentType.DocumentTypeBitmap
                    If Me.m_NativeImage <> 0 Then Return Globals.GdPictureBitmapManager.GetCurrentPageInMultiBitmap(Me.m_NativeImage, 1)
            End Select
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of pages contained by this document.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>A returned value of 0 means there are no valid document loaded.</remarks>
    ''' <returns>The number of pages.</returns>
    ''' <overloads>Property PageCount as Integer</overloads>
    Public Overloads ReadOnly Property PageCount() As Integer
        Get
            ' A result of 0 means nothing is loaded, so every call to SelectPage_Internal then
            ' fails its range check.
            Select Case Me.m_DocumentType
                Case DocumentType.DocumentTypePDF
                    If Me.m_NativePDF IsNot Nothing Then Return Me.m_NativePDF.GetPageCount()
                Case DocumentType.DocumentTypeMetaFile
                    If Me.m_NativeImage <> 0 Then Return 1
                Case DocumentType.DocumentTypeBitmap
                    If Me.m_NativeImage <> 0 Then Return Globals.GdPictureBitmapManager.GetPageCountInMultiBitmap(Me.m_NativeImage, 1)
            End Select
            Return 0
        End Get
    End Property


    ''' <summary>
    ''' Gets an ARGB value from Alpha, Red, Green and Blue channels.
    ''' </summary>
    ''' <param name="Alpha">Alpha channel of the color (0-255).</param>
    ''' <param name="Red">Red channel of the color (0-255).</param>
    ''' <param name="Green">Green channel of the color (0-255).</param>
    ''' <param name="Blue">Blue channel of the color (0-255).</param>
    ''' <remarks>Color values are 32 bit values composed of the white, black, and system colors. A color can also be specified using the pixel value defined by the bytes for the alpha, red, green, and blue components. ARGB color values can be used wherever a color is specified.</remarks>
    ''' <returns>The ARGB color value.</returns>
    Public Function ARGBI(ByVal Alpha As Byte, ByVal Red As Byte, ByVal Green As Byte, ByVal Blue As Byte) As Integer
        ' ToArgb packs the channels as &HAARRGGBB into a signed Integer. Alpha 255, Red 255, Green
        ' 0, Blue 0 gives &HFFFF0000, which is -65536.
        Return Color.FromArgb(Alpha, Red, Green, Blue).ToArgb()
    End Function

    ''' <summary>
    ''' Selects the current page to process.
    ''' </summary>
    ''' <param name="PageNo">A 1-based page number to select.</param>
    ''' <remarks></remarks>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function SelectPage(ByVal PageNo As Integer) As TorreZoStatus</overloads>
    Public Function SelectPage(ByVal PageNo As Integer) As TorreZoStatus
        ' Saves pending edits of the page being left, then loads the annotations of PageNo.
        Return SelectPage_Internal(PageNo, False, True)

    End Function

    ''' <summary>
    ''' Selects the current page to process.
    ''' </summary>
    ''' <param name="PageNo">A 1-based page number to select.</param>
    ''' <remarks></remarks>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function GetPageCount(ByVal PageNo As Integer) As TorreZoStatus</overloads>
    Public Function GetPageCount(ByVal PageNo As Integer) As TorreZoStatus
        Return SelectPage_Internal(PageNo, False, True)
    End Function

    ''' <summary>
    ''' Makes PageNo the working page and keeps the annotation layer in step with it. PageNo must
    ''' lie in 1 to PageCount; anything else, including any page when no document is loaded
    ''' (PageCount is 0), returns GenericError and changes nothing. Asking for the page that is
    ''' already current returns OK at once, without saving or reloading, unless initContext is set.
    ''' </summary>
    Private Function SelectPage_Internal(ByVal PageNo As Integer, ByVal initContext As Boolean, ByVal reloadAnnotations As Boolean) As TorreZoStatus
        If PageNo >= 1 AndAlso PageNo <= PageCount Then
            If PageNo <> CurrentPage Or initContext Then
                ' With initContext the caller has just bound a document whose page is already
                ' selected. There is nothing to save yet and no page to switch, so only the reload
                ' below runs.
                If Not initContext Then
                    ' Pending edits must be written before the native document moves, because
                    ' SaveAnnotationsToPage_Internal writes to CurrentPage, which is read from the
                    ' native document. Switching first would write the old page's annotations onto
                    ' the new page.
                    SaveAnnotationsToPage()
                    ' Metafiles have no case here because PageCount is 1 for them, so page 1 is
                    ' the only page that can reach this point.
                    Select Case Me.m_DocumentType
                        Case DocumentType.DocumentTypeBitmap
                            m_Stat = Globals.GdPictureBitmapManager.SelectPageInMultiBitmap(Me.m_NativeImage, PageNo)
                        Case DocumentType.DocumentTypePDF
                            m_Stat = Me.m_NativePDF.SelectPage(PageNo)
                    End Select
                End If
                ' Missing data of any kind clears the layer, so annotations from the previous page
                ' are never shown on this one. This covers an empty PDF page metadata string, an
                ' image with no XMP tag, and a metafile, which never sets ByteArray.
                If reloadAnnotations Then
                    Dim ByteArray() As Byte = Nothing
                    Select Case Me.m_DocumentType
                        Case DocumentType.DocumentTypePDF
                            Dim MetaContent As String = Me.m_NativePDF.GetPageMetadata
                            If MetaContent <> "" Then ByteArray = System.Text.Encoding.UTF8.GetBytes(MetaContent)
                        Case DocumentType.DocumentTypeBitmap
                            ByteArray = Globals.GdPictureBitmapManager.TagGetXMP(Me.m_NativeImage)
                    End Select
                    If ByteArray IsNot Nothing Then
                        Using sAnnot As New MemoryStream(ByteArray)
                            Me.m_AnnotationUnderLayer.LoadAnnotations(sAnnot)
                        End Using
                    Else
                        Me.m_AnnotationUnderLayer.clear()
                    End If
                End If
                Me.m_CurrentPage = PageNo
            Else
                m_Stat = TorreZoStatus.OK
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        ' Under initContext this method never assigns m_Stat itself, so it returns whatever status
        ' the caller stored just before the call.
        Return m_Stat
    End Function
#End Region
#Region "Init"
    ''' <summary>
    ''' This methods unload the image or the PDF document you worked on.
    ''' </summary>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function Close() As TorreZoStatus</overloads>
    Public Function Close() As TorreZoStatus
        ' The layer is cleared without saving, so edits not yet written to a page are discarded.
        ' Native documents are only dereferenced, not disposed, so the caller keeps ownership.
        If Me.m_AnnotationUnderLayer IsNot Nothing Then Me.m_AnnotationUnderLayer.clear()
        If Me.m_DocumentType = DocumentType.DocumentTypeBitmap Then
            Me.m_NativeImage = 0
        End If
        If Me.m_DocumentType = DocumentType.DocumentTypePDF Then
            Me.m_NativePDF = Nothing
        End If
        Me.m_DocumentType = DocumentType.DocumentTypeUnknown
        Me.m_CurrentPage = 0
        ' Close reports the last recorded status, not the outcome of the close itself.
        Return m_Stat
    End Function

    ''' <summary>
    ''' Loads a PDF document into the annotation manager.
    ''' </summary>
    ''' <param name="PDF">The PDF to link with the annotation manager.</param>
    ''' <remarks>Adding a PDF document to the annotation manager is an alternative to the PDF viewer. Once PDF is loaded, you have to select a page and render it.</remarks>
    ''' <returns>Returns the status of the operation.</returns>
    ''' <overloads>Function AddPDF(ByVal pdf As TorreZoPDF) As TorreZoStatus</overloads>
    Public Overloads Function InitFromGdPicturePDF(ByVal PDF As TorreZoPDF) As TorreZoStatus
        modUnlock.CheckLicenseAnnot(True)
        Close()
        Return InitFromGdPicturePDF_Internal(PDF)
    End Function

    ''' <summary>
    ''' Loads an existing GdViewer into the annotations manager.
    ''' </summary>
    ''' <param name="GdViewer">The GdViewer instance to link with the annotation manager.</param>
    ''' <remarks>Adding a GdViewer instance to the annotation manager is an alternative to the direct binding which connect both elements together.</remarks>
    ''' <returns>Returns the status of the operation.</returns>
    ''' <overloads>Function InitFromGdViewer(ByVal GdViewer as Object) As TorreZoStatus</overloads>
    Public Function InitFromGdViewer(ByVal GdViewer As Object) As TorreZoStatus
        Close()
        If GdViewer IsNot Nothing Then
            ' CType throws InvalidCastException when the object is not a GdViewer. Nothing here
            ' catches it.
            Me.m_AnnotationUnderLayer.GdViewer = CType(GdViewer, GdViewer)
            m_Stat = TorreZoStatus.OK
            ' The viewer's document type is recorded first. For images,
            ' InitFromTorreZoImage_Internal then records DocumentTypeBitmap, so metafiles from a
            ' viewer go through the bitmap paths.
            Me.m_DocumentType = Me.m_AnnotationUnderLayer.GdViewer.GetDocumentType()
            Select Case Me.m_AnnotationUnderLayer.GdViewer.GetDocumentType()
                Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                    InitFromGdPictureImage_Internal(Me.m_AnnotationUnderLayer.GdViewer.GetNativeImage())
                Case DocumentType.DocumentTypePDF
                    InitFromGdPicturePDF_Internal(Me.m_AnnotationUnderLayer.GdViewer.GetNativePDF())
            End Select
        Else
            m_Stat = TorreZoStatus.Aborted
        End If
        Return m_Stat
    End Function

    Private Function InitFromGdPicturePDF_Internal(ByVal PDF As TorreZoPDF) As TorreZoStatus
        If PDF IsNot Nothing Then
            m_Stat = TorreZoStatus.OK
            Me.m_DocumentType = DocumentType.DocumentTypePDF
            Me.m_NativePDF = PDF
            ' A PDF with no page selected is moved to page 1, so that annotations always belong to
            ' a real page.
            If PDF.GetCurrentPage() = 0 Then
                m_Stat = PDF.SelectPage(1)
            End If
            If m_Stat = TorreZoStatus.OK Then
                Me.m_CurrentPage = Me.m_NativePDF.GetCurrentPage()
                ' initContext is used because this manager has not yet saved anything and the
                ' native page is already selected. Only the annotations of that page are loaded.
                SelectPage_Internal(Me.m_CurrentPage, True, True)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Loads the native image of GdViewer into the annotations manager.
    ''' </summary>
    ''' <remarks>The GdViewer control will also be linked with the annotation manager, if you prefer to link them manually, you must use the InitFromViewer method of the annotation manager.</remarks>
    ''' <returns>Returns the status of the operation.</returns>
    ''' <overloads>Function AddImage(ByVal ImageID As Integer) As TorreZoStatus</overloads>
    Public Overloads Function InitFromGdPictureImage(ByVal ImageID As Integer) As TorreZoStatus
        modUnlock.CheckLicenseAnnot(True)
        Close()
        Return InitFromGdPictureImage_Internal(ImageID)
    End Function

    Friend Function InitFromGdPictureImage_Internal(ByVal ImageID As Integer) As TorreZoStatus
        ' An invalid handle leaves the manager closed with InvalidParameter, because the public
        ' caller has already run Close.
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Me.m_DocumentType = DocumentType.DocumentTypeBitmap
            m_Stat = TorreZoStatus.OK
            Me.m_NativeImage = ImageID
            ' The frame already selected in the image becomes the working page, so a
            ' viewer-selected frame is kept.
            Me.m_CurrentPage = Globals.GdPictureBitmapManager.GetCurrentPageInMultiBitmap(ImageID, 1)
            SelectPage_Internal(Me.m_CurrentPage, True, True)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
#End Region
#Region "Annotation Operations"
    ''' <summary>
    ''' Gets the number of annotations on the current page.
    ''' The current page is the page actually selected with SelectPage method.
    ''' </summary>
    ''' <returns>The number of annotations.</returns>
    ''' <overloads></overloads>
    Public Function GetAnnotationCount() As Integer
        modUnlock.CheckLicenseAnnot(True)
        Return GetAnnotationCount_Internal()
    End Function
    Friend Function GetAnnotationCount_Internal() As Integer
        If Me.m_AnnotationUnderLayer IsNot Nothing Then
            Return Me.m_AnnotationUnderLayer.Count()
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Gets a reference to the annotation based on the annotation index passed as parameter.
    ''' At first a check should be done before to retrieve an annotation from an unseen given index.
    ''' </summary>
    ''' <returns>Returns a reference to the annotation based on the annotation index.</returns>
    ''' <overloads>GetAnnotationFromIdx(ByVal AnnotationIdx as Integer) As Annotation</overloads>
    Public Function GetAnnotationFromIdx(ByVal AnnotationIdx As Integer) As Annotation
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return Me.m_AnnotationUnderLayer.GetAnnotFromIdx(AnnotationIdx)
    End Function

    ''' <summary>
    ''' Sets the value of a property of an annotation.
    ''' </summary>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>SetAnnotationPropertyValue(Byval AnnotationIdx as Integer, Byval Name as String, Byval Value as Object) As TorreZoStatus</overloads>
    Public Function SetAnnotationPropertyValue(ByVal AnnotationIdx As Integer, ByVal Name As String, ByVal Value As Object) As TorreZoStatus
        Dim Annot As Annotation = GetAnnotationFromIdx(AnnotationIdx)
        If Annot IsNot Nothing Then
            Dim objtype As Type
            objtype = Annot.GetType
            ' GetProperty(String) matches public properties by exact, case-sensitive name. A
            ' misspelt or wrongly cased name returns InvalidParameter.
            Dim objProperty As System.Reflection.PropertyInfo = objtype.GetProperty(Name)
            If objProperty IsNot Nothing Then
                Try
                    ' Integer values are accepted for Color properties and converted with
                    ' FromArgb, matching the values ARGBI returns. Value.GetType runs only for
                    ' Color properties. Passing Nothing there throws inside the Try and returns
                    ' GenericError, while Nothing for other property types goes straight to
                    ' SetValue.
                    If objProperty.PropertyType Is GetType(Color) AndAlso Value.GetType Is GetType(Integer) Then
                        objProperty.SetValue(Annot, System.Drawing.Color.FromArgb(CType(Value, Integer)), Nothing)
                    Else
                        objProperty.SetValue(Annot, Value, Nothing)
                    End If
                    m_Stat = TorreZoStatus.OK

                Catch ex As Exception
                    m_Stat = TorreZoStatus.GenericError
                End Try
            Else
                m_Stat = TorreZoStatus.InvalidParameter
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Gets the value of a property of an annotation.
    ''' </summary>
    ''' <returns>The value of the property, or Nothing if it cannot be found.</returns>    
    ''' <overloads>GetAnnotationPropertyValue(Byval AnnotationIdx as Integer, ByVal Name as String) As Object</overloads>
    Public Function GetAnnotationPropertyValue(ByVal AnnotationIdx As Integer, ByVal Name As String) As Object
        Dim Annot As Annotation = GetAnnotationFromIdx(AnnotationIdx)
        If Annot IsNot Nothing Then
            Dim objtype As Type
            objtype = Annot.GetType
            Dim objProperty As System.Reflection.PropertyInfo = objtype.GetProperty(Name)
            If objProperty IsNot Nothing Then
                ' Exceptions raised by the property getter propagate to the caller. Color
                ' properties come back as Color values, not as ARGB integers.
                Return objProperty.GetValue(Annot, Nothing)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Deletes an annotation.
    ''' </summary>
    ''' <returns>Returns the status of the operation.</returns>
    ''' <overloads>Function DeleteAnnotation(ByVal AnnotationIdx as Integer) As TorreZoStatus</overloads>
    Public Function DeleteAnnotation(ByVal AnnotationIdx As Integer) As TorreZoStatus
        If Me.m_AnnotationUnderLayer Is Nothing Then Return TorreZoStatus.GenericError
        Return Me.m_AnnotationUnderLayer.DeleteAnnotation(AnnotationIdx, False)
    End Function

    ''' <summary>
    ''' Inserts a rectangle annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="BackColor">The BackColor of the annotation.</param>
    ''' <param name="Left">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Top">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Width">The width of the annotation in inches.</param>
    ''' <param name="Height">The height of the annotation in inches.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationRectangle or null if an error occurs.</returns>
    ''' <overloads>Function InsertRectangleAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal BackColor As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationRectangle</overloads>
    Public Function AddRectangleAnnot(ByVal BorderColor As Integer, ByVal BackColor As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationRectangle
        Return Me.AddRectangleAnnot(Color.FromArgb(BorderColor), Color.FromArgb(BackColor), Left, Top, Width, Height)
    End Function

    ''' <summary>
    ''' Inserts a rectangle annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="BackColor">The BackColor of the annotation.</param>
    ''' <param name="Left">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Top">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Width">The width of the annotation in inches.</param>
    ''' <param name="Height">The height of the annotation in inches.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationRectangle or null if an error occurs.</returns>
    ''' <overloads>Function InsertRectangleAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal BackColor As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationRectangle</overloads>
    Public Function AddRectangleAnnot(ByVal BorderColor As Color, ByVal BackColor As Color, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationRectangle
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        ' The layer takes the centre of the box, not its corner. Left 1, Top 2, Width 3, Height 1
        ' becomes centre 2.5, 2.5 with the same size.
        Return Me.m_AnnotationUnderLayer.AddRectangleAnnot(True, True, BorderColor, BackColor, Left + Width / 2, Top + Height / 2, Width, Height)
    End Function

    ''' <summary>
    ''' Inserts a rectangle highlighter annotation.
    ''' </summary>
    ''' <param name="BackColor">The BackColor of the annotation.</param>
    ''' <param name="Left">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Top">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Width">The width of the annotation in inches.</param>
    ''' <param name="Height">The height of the annotation in inches.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationRectangleHighlighter or null if an error occurs.</returns>
    ''' <overloads>Function InsertRectangleHighlighterAddAnnot(ByVal Page As Integer, ByVal BackColor As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationRectangleHighlighter</overloads>
    Public Function AddRectangleHighlighterAnnot(ByVal BackColor As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationRectangleHighlighter
        Return AddRectangleHighlighterAnnot(Color.FromArgb(BackColor), Left, Top, Width, Height)
    End Function

    ''' <summary>
    ''' Inserts a rectangle highlighter annotation.
    ''' </summary>
    ''' <param name="BackColor">The BackColor of the annotation.</param>
    ''' <param name="Left">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Top">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Width">The width of the annotation in inches.</param>
    ''' <param name="Height">The height of the annotation in inches.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationRectangleHighlighter or null if an error occurs.</returns>
    ''' <overloads>Function InsertRectangleHighlighterAddAnnot(ByVal Page As Integer, ByVal BackColor As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationRectangleHighlighter</overloads>
    Public Function AddRectangleHighlighterAnnot(ByVal BackColor As Color, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationRectangleHighlighter
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return Me.m_AnnotationUnderLayer.AddRectangleHighlighterAnnot(True, True, BackColor, Left + Width / 2, Top + Height / 2, Width, Height)
    End Function

    ''' <summary>
    ''' Inserts an ellipse annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="Left">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Top">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Width">The width of the annotation in inches.</param>
    ''' <param name="Height">The height of the annotation in inches.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationEllipse or null if an error occurs.</returns>
    ''' <overloads>Function InsertEllipseAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationEllipse</overloads>
    Public Function AddEllipseAnnot(ByVal BorderColor As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationEllipse
        Return Me.AddEllipseAnnot(Color.FromArgb(BorderColor), Left, Top, Width, Height)
    End Function

    ''' <summary>
    ''' Inserts an ellipse annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="Left">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Top">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Width">The width of the annotation in inches.</param>
    ''' <param name="Height">The height of the annotation in inches.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationEllipse or null if an error occurs.</returns>
    ''' <overloads>Function InsertEllipseAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationEllipse</overloads>
    Public Function AddEllipseAnnot(ByVal BorderColor As Color, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationEllipse
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return Me.m_AnnotationUnderLayer.AddEllipseAnnot(True, True, BorderColor, Left + Width / 2, Top + Height / 2, Width, Height)
    End Function

    ''' <summary>
    ''' Inserts a line annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="SrcLeft">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="SrcTop">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="DstLeft">The width of the annotation in inches.</param>
    ''' <param name="DstTop">The height of the annotation in inches.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationLine or null if an error occurs.</returns>
    ''' <overloads>Function InsertLineAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal SrcLeft As Single, ByVal SrcTop As Single, ByVal DstLeft As Single, ByVal DstTop As Single) As AnnotationLine</overloads>
    Public Function AddLineAnnot(ByVal BorderColor As Integer, ByVal SrcLeft As Single, ByVal SrcTop As Single, ByVal DstLeft As Single, ByVal DstTop As Single) As AnnotationLine
        Return Me.AddLineAnnot(Color.FromArgb(BorderColor), SrcLeft, SrcTop, DstLeft, DstTop)
    End Function
    ''' <summary>
    ''' Inserts a line annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="SrcLeft">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="SrcTop">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="DstLeft">The width of the annotation in inches.</param>
    ''' <param name="DstTop">The height of the annotation in inches.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationLine or null if an error occurs.</returns>
    ''' <overloads>Function InsertLineAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal SrcLeft As Single, ByVal SrcTop As Single, ByVal DstLeft As Single, ByVal DstTop As Single) As AnnotationLine</overloads>
    Public Function AddLineAnnot(ByVal BorderColor As Color, ByVal SrcLeft As Single, ByVal SrcTop As Single, ByVal DstLeft As Single, ByVal DstTop As Single) As AnnotationLine
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return Me.m_AnnotationUnderLayer.AddLineAnnot(True, True, BorderColor, SrcLeft, SrcTop, DstLeft, DstTop)
    End Function

    ''' <summary>
    ''' Inserts a ruler annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="SrcLeft">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="SrcTop">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="DstLeft">The width of the annotation in inches.</param>
    ''' <param name="DstTop">The height of the annotation in inches.</param>
    ''' <param name="MeasurementUnit">The measurement units used by the annotation.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationLine or null if an error occurs.</returns>
    ''' <overloads>Function InsertRulerAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal SrcLeft As Single, ByVal SrcTop As Single, ByVal DstLeft As Single, ByVal DstTop As Single, Annotation.UnitMode MeasurementUnit) As AnnotationLine</overloads>
    Public Function AddRulerAnnot(ByVal BorderColor As Integer, ByVal SrcLeft As Single, ByVal SrcTop As Single, ByVal DstLeft As Single, ByVal DstTop As Single, ByVal MeasurementUnit As Annotation.UnitMode) As AnnotationLine
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return Me.AddRulerAnnot(Color.FromArgb(BorderColor), SrcLeft, SrcTop, DstLeft, DstTop, MeasurementUnit)
    End Function

    ''' <summary>
    ''' Inserts a ruler annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="SrcLeft">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="SrcTop">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="DstLeft">The width of the annotation in inches.</param>
    ''' <param name="DstTop">The height of the annotation in inches.</param>
    ''' <param name="MeasurementUnit">The measurement units used by the annotation.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationLine or null if an error occurs.</returns>
    ''' <overloads>Function InsertRulerAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal SrcLeft As Single, ByVal SrcTop As Single, ByVal DstLeft As Single, ByVal DstTop As Single, Annotation.UnitMode MeasurementUnit) As AnnotationLine</overloads>
    Public Function AddRulerAnnot(ByVal BorderColor As Color, ByVal SrcLeft As Single, ByVal SrcTop As Single, ByVal DstLeft As Single, ByVal DstTop As Single, ByVal MeasurementUnit As Annotation.UnitMode) As AnnotationLine
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return Me.m_AnnotationUnderLayer.AddRulerAnnot(True, True, BorderColor, SrcLeft, SrcTop, DstLeft, DstTop, MeasurementUnit)
    End Function

    ''' <summary>
    ''' Inserts a line arrow annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="SrcLeft">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="SrcTop">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="DstLeft">The width of the annotation in inches.</param>
    ''' <param name="DstTop">The height of the annotation in inches.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationLineArrow Or null if an error occurs.</returns>
    ''' <overloads>Function InsertLineArrowAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal SrcLeft As Single, ByVal SrcTop As Single, ByVal DstLeft As Single, ByVal DstTop As Single) As AnnotationLineArrow</overloads>
    Public Function AddLineArrowAnnot(ByVal BorderColor As Integer, ByVal SrcLeft As Single, ByVal SrcTop As Single, ByVal DstLeft As Single, ByVal DstTop As Single) As AnnotationLineArrow
        Return AddLineArrowAnnot(Color.FromArgb(BorderColor), SrcLeft, SrcTop, DstLeft, DstTop)
    End Function

    ''' <summary>
    ''' Inserts a line arrow annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="SrcLeft">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="SrcTop">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="DstLeft">The width of the annotation in inches.</param>
    ''' <param name="DstTop">The height of the annotation in inches.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationLineArrow Or null if an error occurs.</returns>
    ''' <overloads>Function InsertLineArrowAddAnnot(ByVal Page As Integer, ByVal BorderColor As Color, ByVal SrcLeft As Single, ByVal SrcTop As Single, ByVal DstLeft As Single, ByVal DstTop As Single) As AnnotationLineArrow</overloads>
    Public Function AddLineArrowAnnot(ByVal BorderColor As Color, ByVal SrcLeft As Single, ByVal SrcTop As Single, ByVal DstLeft As Single, ByVal DstTop As Single) As AnnotationLineArrow
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return Me.m_AnnotationUnderLayer.AddLineArrowAnnot(True, True, BorderColor, SrcLeft, SrcTop, DstLeft, DstTop)
    End Function

   
    ''' <summary>
    ''' Inserts a freeHand annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="Points">An array of the points that will compose the Free Hand.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationFreeHand Or null if an error occurs.</returns>
    ''' <overloads>Function InsertFreeHandAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal Points As PointF()) As AnnotationFreeHand</overloads>
    Public Function AddFreeHandAnnot(ByVal BorderColor As Integer, ByVal Points() As PointF) As AnnotationFreeHand
        Return AddFreeHandAnnot(Color.FromArgb(BorderColor), Points)
    End Function

    ''' <summary>
    ''' Inserts a freeHand annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="Points">An array of the points that will compose the Free Hand.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationFreeHand Or null if an error occurs.</returns>
    ''' <overloads>Function InsertFreeHandAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal Points As PointF()) As AnnotationFreeHand</overloads>
    Public Function AddFreeHandAnnot(ByVal BorderColor As Color, ByVal Points() As PointF) As AnnotationFreeHand
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return Me.m_AnnotationUnderLayer.AddFreeHandAnnot(True, True, BorderColor, Points)
    End Function

    ''' <summary>
    ''' Inserts a freeHand highlighter annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="Points">An array of the points that will compose the Free Hand.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationFreeHandHighlighter Or null if an error occurs.</returns>
    ''' <overloads>Function InsertFreeHandHighlighterAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal Points As PointF()) As AnnotationFreeHandHighlighter</overloads>
    Public Function AddFreeHandHighlighterAnnot(ByVal BorderColor As Integer, ByVal Points() As PointF) As AnnotationFreeHandHighlighter
        Return AddFreeHandHighlighterAnnot(Color.FromArgb(BorderColor), Points)
    End Function

    ''' <summary>
    ''' Inserts a freeHand highlighter annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="Points">An array of the points that will compose the Free Hand.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationFreeHandHighlighter Or null if an error occurs.</returns>
    ''' <overloads>Function InsertFreeHandHighlighterAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal Points As PointF()) As AnnotationFreeHandHighlighter</overloads>
    Public Function AddFreeHandHighlighterAnnot(ByVal BorderColor As Color, ByVal Points() As PointF) As AnnotationFreeHandHighlighter
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return Me.m_AnnotationUnderLayer.AddFreeHandHighlighterAnnot(True, True, BorderColor, Points)
    End Function

    ''' <summary>
    ''' Inserts a polygon annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="BackColor">The BackColor of the annotation.</param>
    ''' <param name="Points">An array of the points that will compose the polygon.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationPolygon Or null if an error occurs.</returns>
    ''' <overloads>Function InsertPolygonAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal BackColor As Integer, ByVal Points As PointF()) As AnnotationPolygon</overloads>
    Public Function AddPolygonAnnot(ByVal BorderColor As Integer, ByVal BackColor As Integer, ByVal Points() As PointF) As AnnotationPolygon
        Return AddPolygonAnnot(Color.FromArgb(BorderColor), Color.FromArgb(BackColor), Points)
    End Function

    ''' <summary>
    ''' Inserts a polygon annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="BackColor">The BackColor of the annotation.</param>
    ''' <param name="Points">An array of the points that will compose the polygon.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationPolygon Or null if an error occurs.</returns>
    ''' <overloads>Function InsertPolygonAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal BackColor As Integer, ByVal Points As PointF()) As AnnotationPolygon</overloads>
    Public Function AddPolygonAnnot(ByVal BorderColor As Color, ByVal BackColor As Color, ByVal Points() As PointF) As AnnotationPolygon
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return Me.m_AnnotationUnderLayer.AddPolygonAnnot(True, True, BorderColor, BackColor, Points)
    End Function

    ''' <summary>
    ''' Inserts a connected lines annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="Points">An array of the points that compose the annotation.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationConnectedLines or null if an error occurs.</returns>
    ''' <overloads>Function InsertConnectedLinesAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal Points As PointF()) As AnnotationConnectedLines</overloads>
    Public Function AddConnectedLinesAnnot(ByVal BorderColor As Integer, ByVal Points() As PointF) As AnnotationConnectedLines
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return AddConnectedLinesAnnot(Color.FromArgb(BorderColor), Points)
    End Function
    ''' <summary>
    ''' Inserts a connected lines annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="Points">An array of the points that compose the annotation.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationConnectedLines or null if an error occurs.</returns>
    ''' <overloads>Function InsertConnectedLinesAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal Points As PointF()) As AnnotationConnectedLines</overloads>
    Public Function AddConnectedLinesAnnot(ByVal BorderColor As Color, ByVal Points() As PointF) As AnnotationConnectedLines
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return Me.m_AnnotationUnderLayer.AddConnectedLinesAnnot(True, True, BorderColor, Points)
    End Function

    ''' <summary>
    ''' Inserts a rubber stamp annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="Left">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Top">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Width">The width of the annotation in inches.</param>
    ''' <param name="Height">The height of the annotation in inches.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationRubberStamp or null if an error occurs.</returns>
    ''' <overloads>Function InsertRubberStampAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Text As String) As AnnotationRubberStamp</overloads>
    Public Function AddRubberStampAnnot(ByVal BorderColor As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Text As String) As AnnotationRubberStamp
        Return Me.AddRubberStampAnnot(Color.FromArgb(BorderColor), Left, Top, Width, Height, Text)
    End Function

    ''' <summary>
    ''' Inserts a rubber stamp annotation.
    ''' </summary>
    ''' <param name="BorderColor">The Color of the border.</param>
    ''' <param name="Left">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Top">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Width">The width of the annotation in inches.</param>
    ''' <param name="Height">The height of the annotation in inches.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationRubberStamp or null if an error occurs.</returns>
    ''' <overloads>Function InsertRubberStampAddAnnot(ByVal Page As Integer, ByVal BorderColor As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Text As String) As AnnotationRubberStamp</overloads>
    Public Function AddRubberStampAnnot(ByVal BorderColor As Color, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Text As String) As AnnotationRubberStamp
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return Me.m_AnnotationUnderLayer.AddRubberStampAnnot(True, True, BorderColor, Left + Width / 2, Top + Height / 2, Width, Height, Text)
    End Function


    ''' <summary>
    ''' Inserts a link annotation.
    ''' </summary>
    ''' <param name="Link">The link of the annotation.</param>
    ''' <param name="Left">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Top">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Width">The width of the annotation in inches.</param>
    ''' <param name="Height">The height of the annotation in inches.</param>
    ''' <param name="Text">The text of the annotation.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationLink or null if an error occurs.</returns>
    ''' <overloads>Function InsertLinkAddAnnot(ByVal Page As Integer, ByVal Link As String, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Text As String) As AnnotationLink</overloads>
    Public Function AddLinkAnnot(ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Text As String, ByVal Link As String) As AnnotationLink
        Return Me.m_AnnotationUnderLayer.AddLinkAnnot(True, True, Left + Width / 2, Top + Height / 2, Width, Height, Text, Link)
    End Function

    ''' <summary>
    ''' Inserts a text annotation.
    ''' </summary>
    ''' <param name="Left">Distance in inches from the left margin of the page To the upper left corner of the annotation.</param>
    ''' <param name="Top">Distance in inches from the bottom margin of the page To the upper left corner of the annotation.</param>
    ''' <param name="Width">The width of the annotation in inches.</param>
    ''' <param name="Height">The height of the annotation in inches.</param>
    ''' <param name="Text">The text of the annotation.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationText or null if an error occurs.</returns>
    ''' <overloads>Function InsertTextAddAnnot(ByVal Page As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Text As String) As AnnotationText</overloads>
    Public Function AddTextAnnot(ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Text As String) As AnnotationText
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return Me.m_AnnotationUnderLayer.AddTextAnnot(True, True, Left + Width / 2, Top + Height / 2, Width, Height, Text)
    End Function

    ''' <summary>
    ''' Inserts a sticky note annotation.
    ''' </summary>
    ''' <param name="Left">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Top">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Width">The width of the annotation in inches.</param>
    ''' <param name="Height">The height of the annotation in inches.</param>
    ''' <param name="Text">The text of the annotation.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationStickyNote or null if an error occurs.</returns>
    ''' <overloads>Function InsertStickyNoteAddAnnot(ByVal Page As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Text As String) As AnnotationStickyNote</overloads>
    Public Function AddStickyNoteAnnot(ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Text As String) As AnnotationStickyNote
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return Me.m_AnnotationUnderLayer.AddStickyNoteAnnot(True, True, Left + Width / 2, Top + Height / 2, Width, Height, Text)
    End Function

    ''' <summary>
    ''' Inserts an embedded image annotation.
    ''' </summary>
    ''' <param name="Image">An (In Memory) bitmap.</param>
    ''' <param name="Left">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Top">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Width">The width of the annotation in inches.</param>
    ''' <param name="Height">The height of the annotation in inches.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationEmbeddedImage or null if an error occurs.</returns>
    ''' <overloads>Function InsertEmbeddedImageAddAnnot(ByVal Page As Integer, ByVal bitmap as Bitmap, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationEmbeddedImage</overloads>
    Public Function AddEmbeddedImageAnnot(ByVal Image As Bitmap, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationEmbeddedImage
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Return Me.m_AnnotationUnderLayer.AddEmbeddedImageAnnot(True, True, Image, Left + Width / 2, Top + Height / 2, Width, Height)
    End Function

    ''' <summary>
    ''' Inserts an embedded image annotation.
    ''' </summary>
    ''' <param name="ImagePath">The path of the image to link.</param>
    ''' <param name="Left">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Top">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Width">The width of the annotation in inches.</param>
    ''' <param name="Height">The height of the annotation in inches.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationEmbeddedImage or null if an error occurs.</returns>
    ''' <overloads>Function InsertEmbeddedImageAddAnnot(ByVal Page As Integer, ByVal ImagePath As String, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationEmbeddedImage</overloads>
    Public Function AddEmbeddedImageAnnot(ByVal ImagePath As String, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationEmbeddedImage
        If Me.m_AnnotationUnderLayer Is Nothing Then Return Nothing
        Dim NewAnnot As AnnotationEmbeddedImage = Nothing
        Dim T As Integer
        ' The file is loaded into a temporary handle T, and the annotation is built from T's
        ' bitmap by the ImageID overload.
        m_Stat = Globals.GdPictureBitmapManager.LoadFromFile(T, ImagePath, False, False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False)
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(T) Then
            NewAnnot = AddEmbeddedImageAnnot(T, Left, Top, Width, Height)
        Else
            m_Stat = TorreZoStatus.UnknownImageFormat
        End If
        ' T is released in every case where a handle was created, valid or not, after the
        ' annotation has been built. A load that yields no valid image returns Nothing with
        ' UnknownImageFormat.
        If T <> 0 Then Globals.GdPictureBitmapManager.DisposeImage(T)
        Return NewAnnot
    End Function


    ''' <summary>
    ''' Inserts an embedded image annotation.
    ''' </summary>
    ''' <param name="ImageID">An In Memory identifier of a returned TorreZoImage Object.</param>
    ''' <param name="Left">Distance in inches from the left margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Top">Distance in inches from the bottom margin of the page to the upper left corner of the annotation.</param>
    ''' <param name="Width">The width of the annotation in inches.</param>
    ''' <param name="Height">The height of the annotation in inches.</param>
    ''' <remarks></remarks>
    ''' <returns>Returns the inserted AnnotationEmbeddedImage or null if an error occurs.</returns>
    ''' <overloads>Function InsertEmbeddedImageAddAnnot(ByVal Page As Integer, ByVal ImageID As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationEmbeddedImage</overloads>
    Public Function AddEmbeddedImageAnnot(ByVal ImageID As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationEmbeddedImage
        ' The ImageID handle stays owned by the caller and is not released here.
        Return Me.AddEmbeddedImageAnnot(Globals.GdPictureBitmapManager.GetGdiplusBitmap(ImageID), Left, Top, Width, Height)
    End Function
#End Region
#Region "Save Document"
    ''' <summary>
    ''' Saves the document to PDF.
    ''' </summary>
    ''' <param name="FilePath">The destination file path of the PDF document.</param>
    ''' <remarks></remarks>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function SaveDocumentToPDF(ByVal FilePath As String) As TorreZoStatus</overloads>
    Public Function SaveDocumentToPDF(ByVal FilePath As String) As TorreZoStatus
        Return Me.SaveDocumentToPDF_Internal(FilePath, Nothing, False, Nothing)
    End Function

    ''' <summary>
    ''' Saves the document to PDF.
    ''' </summary>
    ''' <param name="Stream">The target Stream object.</param>
    ''' <remarks></remarks>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function SaveDocumentToPDF(ByVal Stream As Stream) As TorreZoStatus</overloads>
    Public Function SaveDocumentToPDF(ByVal Stream As Stream) As TorreZoStatus
        Return Me.SaveDocumentToPDF_Internal("", Stream, False, Nothing)
    End Function

    Friend Function SaveDocumentToPDF_Internal(ByRef FilePath As String, ByVal Stream As Stream, ByVal Linearize As Boolean, ByVal GdViewer As GdViewer) As TorreZoStatus
        modUnlock.CheckLicenseAnnot(True)
        ' Pending edits on the current page are written to the document first, so that the saved
        ' file includes them.
        SaveAnnotationsToPage_Internal()
        ' With neither a stream nor a path, a file dialog asks for the path. FilePath is ByRef, so
        ' the caller receives the chosen path. No dialog opens when nothing is loaded, and the
        ' Case Else then returns Aborted.
        If Stream Is Nothing AndAlso FilePath = "" AndAlso Me.m_DocumentType <> DocumentType.DocumentTypeUnknown Then FilePath = SaveOneFileOpenDialog(GdViewer, "PDF|*.pdf")
        Select Case Me.m_DocumentType
            Case DocumentType.DocumentTypePDF
                Dim encScheme As PdfEncryption = Me.m_NativePDF.GetEncryptionScheme
                Dim r As Integer
                If Stream IsNot Nothing Then
                    ' Incremental save is used only for unencrypted documents. Encrypted ones
                    ' always take the full-save path.
                    If encScheme = PdfEncryption.PdfEncryptionNone Then
                        r = Me.m_NativePDF.SaveToStreamInc_Internal(Stream)
                    Else
                        r = Me.m_NativePDF.SaveToStream_Internal(Stream, PdfEncryption.PdfEncryptionNone, "", "", False, False, False, False, False, False, False, False, False)
                    End If
                Else
                    If encScheme = PdfEncryption.PdfEncryptionNone Then
                        r = Me.m_NativePDF.SaveToFileInc_Internal(FilePath)
                    Else
                        r = Me.m_NativePDF.SaveToFile_Internal(FilePath, False, False)
                    End If
                End If
                ' Any failure from the native save is reported as CanNotCreateFile, so the
                ' specific native status is lost here.
                If r = TorreZoStatus.OK Then
                    m_Stat = TorreZoStatus.OK
                Else
                    m_Stat = TorreZoStatus.CanNotCreateFile
                End If
            Case DocumentType.DocumentTypeMetaFile, DocumentType.DocumentTypeBitmap
                Dim CurID As Integer = CurrentPage
                ' Image documents become a new PDF with one page per frame. Each frame's XMP is
                ' copied into its page metadata, so annotations are carried as metadata and not
                ' drawn.
                Using p As New TorreZoPDF
                    m_Stat = p.NewPDF_Internal(False, True)
                    If m_Stat = TorreZoStatus.OK Then
                        If GdViewer IsNot Nothing Then GdViewer.ActivateProgressBar(PageCount, True)
                        For I As Integer = 1 To PageCount
                            ' A single-frame picture or a metafile is its one page: nothing to select.
                            If PageCount > 1 Then m_Stat = Globals.GdPictureBitmapManager.SelectPageInMultiBitmap(Me.m_NativeImage, I)
                            ' The first frame that cannot be selected ends the loop, and the PDF
                            ' is then not saved.
                            If Not m_Stat = TorreZoStatus.OK Then Exit For
                            p.AddImageFromGdPictureImage(Me.m_NativeImage, False, True)
                            Dim ByteArray() As Byte = Globals.GdPictureBitmapManager.TagGetXMP(Me.m_NativeImage)
                            If ByteArray IsNot Nothing Then
                                Dim MetaContent As String = System.Text.Encoding.UTF8.GetString(Globals.GdPictureBitmapManager.TagGetXMP(Me.m_NativeImage))
                                p.SetPageMetadata(MetaContent)
                            End If
                            If GdViewer IsNot Nothing Then GdViewer.SetProgressBarValue(I, True)
                            RaiseEvent SavingProgress(I, PageCount)
                            If GdViewer IsNot Nothing Then GdViewer.onSavingProgress(I, PageCount)
                        Next
                        If m_Stat = TorreZoStatus.OK Then
                            If Stream IsNot Nothing Then
                                m_Stat = p.SaveToStream_Internal(Stream, PdfEncryption.PdfEncryptionNone, "", "", False, False, False, False, False, False, False, False, False)
                            Else
                                m_Stat = p.SaveToFile_Internal(FilePath, False, Linearize)
                            End If
                        End If
                        If GdViewer IsNot Nothing Then GdViewer.HideProgressBar(True)
                    End If
                End Using
                ' Multi-frame images are left on their last frame by the loop, so the frame
                ' recorded in CurID is selected again.
                If Me.PageCount > 1 Then
                    Globals.GdPictureBitmapManager.SelectPageInMultiBitmap(Me.m_NativeImage, CurID)
                End If
            Case Else
                m_Stat = TorreZoStatus.Aborted
        End Select
        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves the document to TIFF.
    ''' </summary>
    ''' <param name="FilePath">The destination file path of the TIFF document.</param>
    ''' <param name="Compression">The value that represents the compression format to use.</param>
    ''' <remarks></remarks>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function SaveDocumentToTIFF(ByVal FilePath As String, ByVal Compression As TiffCompression) As TorreZoStatus</overloads>
    Public Function SaveDocumentToTIFF(ByVal FilePath As String, ByVal Compression As TiffCompression) As TorreZoStatus
        Return Me.SaveDocumentToTIFF_Internal(FilePath, Nothing, Compression, Nothing)
    End Function

    ''' <summary>
    ''' Saves the document to TIFF.
    ''' </summary>
    ''' <param name="Stream">The target Stream object.</param>
    ''' <param name="Compression">The value that represents the compression format to use.</param>
    ''' <remarks></remarks>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function SaveDocumentToTIFF(ByVal Stream As Stream, ByVal Compression As TiffCompression) As TorreZoStatus</overloads>
    Public Function SaveDocumentToTIFF(ByVal Stream As Stream, ByVal Compression As TiffCompression) As TorreZoStatus
        Return Me.SaveDocumentToTIFF_Internal("", Stream, Compression, Nothing)
    End Function

    Friend Function SaveDocumentToTIFF_Internal(ByRef FilePath As String, ByVal Stream As Stream, ByVal Compression As TiffCompression, ByVal GdViewer As GdViewer) As TorreZoStatus
        modUnlock.CheckLicenseAnnot(True)
        SaveAnnotationsToPage_Internal()
        If Stream Is Nothing AndAlso FilePath = "" AndAlso Me.m_DocumentType <> DocumentType.DocumentTypeUnknown Then FilePath = SaveOneFileOpenDialog(GdViewer, "TIF|*.tif")
        Dim isMultiPage As Boolean = Me.PageCount > 1
        Select Case Me.m_DocumentType
            Case DocumentType.DocumentTypePDF
                If isMultiPage Then
                    If Stream IsNot Nothing Then
                        ' A multi-page TIFF can only be built as a file, so output to a stream
                        ' goes through a temporary file that is copied into Stream afterwards.
                        FilePath = GetNewTmpFile(False)
                    End If
                    Dim curID As Integer = CurrentPage()
                    Using g As New TorreZoImaging
                        Dim doc As Integer = 0
                        If GdViewer IsNot Nothing Then GdViewer.ActivateProgressBar(PageCount, True)
                        For i As Integer = 1 To PageCount
                            ' The native PDF is paged directly, not through SelectPage_Internal,
                            ' so this manager's layer and m_CurrentPage stay as they were. Pending
                            ' edits were already flushed at the start of this method, and each
                            ' page's annotations are read from its metadata.
                            Me.m_NativePDF.SelectPage(i)
                            ' The first page creates the multi-page TIFF from its raster. Later
                            ' pages are appended to that same handle, and doc is released only
                            ' after the file has been closed.
                            If i = 1 Then
                                Me.m_NativePDF.GDPDFPLUGRenderPageToGdPictureImageEx(doc, False, 1.0, 200.0F, True, True, RotateFlipType.RotateNoneFlipNone, TorreZoPDFGlobals.PdfRasterDestinationDev.PRDScreen, 0, 0, System.Drawing.Imaging.PixelFormat.Format24bppRgb, False)
                                If doc <> 0 Then
                                    Dim MetaContent As String = Me.m_NativePDF.GetPageMetadata
                                    If MetaContent <> "" Then
                                        Dim ByteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(MetaContent)
                                        ' The page's XMP metadata is copied into the frame's XMP
                                        ' tag, so the annotations travel with every frame as
                                        ' metadata rather than being drawn into it.
                                        Globals.GdPictureBitmapManager.TagSetXMP(doc, ByteArray, True)
                                    End If
                                    m_Stat = g.TiffSaveAsMultiPageFile(doc, FilePath, Compression)
                                Else
                                    m_Stat = TorreZoStatus.PdfGenericError
                                End If
                            Else
                                ' After the first failure no further pages are appended, but the
                                ' loop still runs to the end and keeps reporting progress.
                                If m_Stat = TorreZoStatus.OK Then
                                    Dim img As Integer
                                    Me.m_NativePDF.GDPDFPLUGRenderPageToGdPictureImageEx(img, False, 1.0, 200.0F, True, True, RotateFlipType.RotateNoneFlipNone, TorreZoPDFGlobals.PdfRasterDestinationDev.PRDScreen, 0, 0, System.Drawing.Imaging.PixelFormat.Format24bppRgb, False)
                                    If Globals.GdPictureBitmapManager.IsValidGdPictureImage(img) Then
                                        Dim MetaContent As String = Me.m_NativePDF.GetPageMetadata
                                        If MetaContent <> "" Then
                                            Dim ByteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(MetaContent)
                                            Globals.GdPictureBitmapManager.TagSetXMP(img, ByteArray, True)
                                        End If
                                        m_Stat = g.TiffAddToMultiPageFile(doc, img)
                                        g.ReleaseGdPictureImage(img)
                                    Else
                                        m_Stat = TorreZoStatus.PdfGenericError
                                    End If
                                End If
                            End If
                            If GdViewer IsNot Nothing Then GdViewer.SetProgressBarValue(i, True)
                            RaiseEvent SavingProgress(i, PageCount)
                            If GdViewer IsNot Nothing Then GdViewer.onSavingProgress(i, PageCount)
                        Next
                        g.TiffCloseMultiPageFile(doc)
                        g.ReleaseGdPictureImage(doc)
                    End Using
                    ' The native PDF is put back on the page that was current before the export.
                    Me.m_NativePDF.SelectPage(curID)
                    If Stream IsNot Nothing AndAlso m_Stat = TorreZoStatus.OK Then
                        m_Stat = modHelper.FileToStream(FilePath, Stream)
                        Try
                            ' Failure to delete the temporary file is ignored. The save still
                            ' counts as successful, and the file remains on disk.
                            System.IO.File.Delete(FilePath)
                        Catch ex As Exception

                        End Try
                    End If
                    If GdViewer IsNot Nothing Then GdViewer.HideProgressBar(True)
                Else
                    Dim doc As Integer = 0
                    Me.m_NativePDF.GDPDFPLUGRenderPageToGdPictureImageEx(doc, False, 1.0, 200.0F, True, True, RotateFlipType.RotateNoneFlipNone, TorreZoPDFGlobals.PdfRasterDestinationDev.PRDScreen, 0, 0, System.Drawing.Imaging.PixelFormat.Format24bppRgb, False)
                    If Globals.GdPictureBitmapManager.IsValidGdPictureImage(doc) Then
                        ' A single page is written from the live layer in its AsXML(True) form,
                        ' the same form the JPEG export embeds.
                        Globals.GdPictureBitmapManager.TagSetXMP(doc, Me.m_AnnotationUnderLayer.AsXML(True), True)
                        Using g As New TorreZoImaging
                            If Stream IsNot Nothing Then
                                m_Stat = g.SaveAsStream(doc, Stream, DocumentFormat.DocumentFormatTIFF, 65536)
                            Else
                                m_Stat = g.SaveAsTIFF(doc, FilePath, Compression, 90)
                            End If
                        End Using
                        Globals.GdPictureBitmapManager.DisposeImage(doc)
                    Else
                        m_Stat = TorreZoStatus.PdfGenericError
                    End If
                End If
            Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                If isMultiPage Then
                    Dim curID As Integer = CurrentPage()
                    Using g As New TorreZoImaging
                        Dim doc As Integer = 0
                        If Stream IsNot Nothing Then
                            FilePath = GetNewTmpFile(False)
                        End If
                        If GdViewer IsNot Nothing Then GdViewer.ActivateProgressBar(PageCount, True)
                        For i As Integer = 1 To PageCount
                            m_Stat = Globals.GdPictureBitmapManager.SelectPageInMultiBitmap(Me.m_NativeImage, i)
                            If m_Stat = TorreZoStatus.OK Then
                                Dim page As Integer
                                If i = 1 Then
                                    ' Each frame is cloned after its page has been selected, so
                                    ' the saved frames are copies and the source image is not
                                    ' altered. The source frame's XMP tag is copied onto each
                                    ' clone.
                                    doc = g.CreateClonedGdPictureImageI(Me.m_NativeImage)
                                    m_Stat = g.GetStat()
                                    If m_Stat = TorreZoStatus.OK Then
                                        Globals.GdPictureBitmapManager.TagSetXMP(doc, Globals.GdPictureBitmapManager.TagGetXMP(Me.m_NativeImage), True)
                                        m_Stat = g.TiffSaveAsMultiPageFile(doc, FilePath, Compression)
                                    End If
                                Else
                                    page = g.CreateClonedGdPictureImageI(Me.m_NativeImage)
                                    m_Stat = g.GetStat()
                                    If m_Stat = TorreZoStatus.OK Then
                                        Globals.GdPictureBitmapManager.TagSetXMP(page, Globals.GdPictureBitmapManager.TagGetXMP(Me.m_NativeImage), True)
                                        m_Stat = g.TiffAddToMultiPageFile(doc, page)
                                        g.ReleaseGdPictureImage(page)
                                    End If
                                End If
                                If m_Stat = TorreZoStatus.OK Then
                                    If GdViewer IsNot Nothing Then GdViewer.SetProgressBarValue(i, True)
                                    RaiseEvent SavingProgress(i, PageCount)
                                    If GdViewer IsNot Nothing Then GdViewer.onSavingProgress(i, PageCount)
                                End If
                            End If
                            ' Any failure, whether in selecting, cloning or writing, ends the
                            ' loop. The partly written file is still closed and its handle
                            ' released.
                            If m_Stat <> TorreZoStatus.OK Then Exit For
                        Next
                        g.TiffCloseMultiPageFile(doc)
                        g.ReleaseGdPictureImage(doc)
                    End Using
                    ' Only a complete multi-page file is copied into Stream. On failure the
                    ' temporary file is left in place.
                    If m_Stat = TorreZoStatus.OK AndAlso Stream IsNot Nothing Then
                        If m_Stat = TorreZoStatus.OK Then
                            m_Stat = modHelper.FileToStream(FilePath, Stream)
                            Try
                                System.IO.File.Delete(FilePath)
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                    ' After the loop the last frame is selected, so the frame that was current
                    ' before the export is selected again.
                    If Me.PageCount > 1 Then
                        Globals.GdPictureBitmapManager.SelectPageInMultiBitmap(Me.m_NativeImage, curID)
                    End If
                    If GdViewer IsNot Nothing Then GdViewer.HideProgressBar(True)
                Else
                    ' A single-frame image is written as it stands. Its annotations are in its XMP
                    ' tag, written by the flush at the top of this method.
                    Using g As New TorreZoImaging
                        If Stream IsNot Nothing Then
                            m_Stat = g.SaveAsStream(Me.m_NativeImage, Stream, DocumentFormat.DocumentFormatTIFF, 65536)
                        Else
                            m_Stat = g.SaveAsTIFF(Me.m_NativeImage, FilePath, Compression, 90)
                        End If
                    End Using
                End If
            Case Else
                m_Stat = TorreZoStatus.Aborted
        End Select
        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves the document to Jpeg.
    ''' </summary>
    ''' <param name="FilePath">The destination file path of the Jpeg document.</param>
    ''' <param name="Quality">The quality level used to save the image. <example>myAnnot.SaveDocumentToJPEG(myfilePath, 75)</example></param>
    ''' <remarks></remarks>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function SaveDocumentToJPEG(ByVal FilePath As String, ByVal Quality As Integer) As TorreZoStatus</overloads>
    Public Function SaveDocumentToJPEG(ByVal FilePath As String, ByVal Quality As Integer) As TorreZoStatus
        Return Me.SaveDocumentToJPEG_Internal(FilePath, Nothing, Quality, Nothing)
    End Function

    ''' <summary>
    ''' Saves the document to Jpeg.
    ''' </summary>
    ''' <param name="Stream">The target Stream object.</param>
    ''' <param name="Quality">The quality level used to save the image. <example>myAnnot.SaveDocumentToJPEG(myfilePath, 75)</example></param>
    ''' <remarks></remarks>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function SaveDocumentToJPEG(ByVal Stream As Stream, ByVal Quality As Integer) As TorreZoStatus</overloads>
    Public Function SaveDocumentToJPEG(ByVal Stream As Stream, ByVal Quality As Integer) As TorreZoStatus
        Return Me.SaveDocumentToJPEG_Internal("", Stream, Quality, Nothing)
    End Function

    Friend Function SaveDocumentToJPEG_Internal(ByRef FilePath As String, ByVal Stream As Stream, ByVal Quality As Integer, ByVal GdViewer As GdViewer) As TorreZoStatus
        modUnlock.CheckLicenseAnnot(True)
        SaveAnnotationsToPage_Internal()
        If Stream Is Nothing AndAlso FilePath = "" AndAlso Me.m_DocumentType <> DocumentType.DocumentTypeUnknown Then FilePath = SaveOneFileOpenDialog(GdViewer, "JPEG|*.jpg")
        Select Case Me.m_DocumentType
            Case DocumentType.DocumentTypePDF
                Dim image As Integer = 0
                ' JPEG holds one image, so only the current page is exported. For PDF it is
                ' rasterised, and the live layer's XML is embedded as the image's XMP.
                Me.m_NativePDF.GDPDFPLUGRenderPageToGdPictureImageEx(image, False, 1.0, 200.0F, True, True, RotateFlipType.RotateNoneFlipNone, TorreZoPDFGlobals.PdfRasterDestinationDev.PRDScreen, 0, 0, System.Drawing.Imaging.PixelFormat.Format24bppRgb, False)
                If Globals.GdPictureBitmapManager.IsValidGdPictureImage(image) Then
                    Globals.GdPictureBitmapManager.TagSetXMP(image, Me.m_AnnotationUnderLayer.AsXML(True), True)
                    Using g As New TorreZoImaging
                        If Stream IsNot Nothing Then
                            m_Stat = g.SaveAsStream(image, Stream, DocumentFormat.DocumentFormatJPEG, 65536)
                        Else
                            m_Stat = g.SaveAsJPEG(image, FilePath, Quality)
                        End If
                    End Using
                    Globals.GdPictureBitmapManager.DisposeImage(image)
                Else
                    m_Stat = TorreZoStatus.PdfGenericError
                End If
            Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                ' For images, only the frame currently selected in the native image is written.
                Using g As New TorreZoImaging
                    If Stream IsNot Nothing Then
                        m_Stat = g.SaveAsStream(Me.m_NativeImage, Stream, DocumentFormat.DocumentFormatJPEG, 65536)
                    Else
                        m_Stat = g.SaveAsJPEG(Me.m_NativeImage, FilePath, Quality)
                    End If
                End Using
            Case Else
                m_Stat = TorreZoStatus.Aborted
        End Select
        Return m_Stat
    End Function
#End Region
#Region "Save Annotations to Metadata"
    ''' <summary>
    ''' Saves the current annotations into a Stream object.
    ''' </summary>
    ''' <param name="FilePath">The file path where the annotations will be saved.</param>
    ''' <returns>The status of the method.</returns>
    Public Function SaveAnnotationsToXMP(ByVal FilePath As String) As TorreZoStatus
        Dim MyFile As System.IO.FileStream = Nothing
        ' The file stream is disposed here only when it was opened. The returned status is the
        ' open status unless the write sets m_Stat.
        m_Stat = NewFileStream(FilePath, MyFile, True)
        If m_Stat = TorreZoStatus.OK Then
            SaveAnnotationsToXMP(MyFile)
            MyFile.Dispose()
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves the current annotations into a Stream object.
    ''' </summary>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function SaveAnnotationsToXMPBase64() As String</overloads>
    Public Function SaveAnnotationsToXMPBase64() As String
        Dim Result As String = ""
        Using MyStream As New MemoryStream
            ' On failure the result is an empty string and the status is GenericError.
            If SaveAnnotationsToXMP(MyStream) = TorreZoStatus.OK Then
                Dim ThisArray() As Byte = MyStream.ToArray
                If ThisArray IsNot Nothing Then
                    Result = Convert.ToBase64String(ThisArray)
                End If
            Else
                m_Stat = TorreZoStatus.GenericError
            End If
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Saves the current annotations into a Stream object.
    ''' </summary>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function SaveAnnotationsToXMPBase64Ex() As String</overloads>
    Public Function SaveAnnotationsToXMPBase64Ex() As String
        Dim Result As String = ""
        Using MyStream As New MemoryStream
            If SaveAnnotationsToXMPEx(MyStream) = TorreZoStatus.OK Then
                Dim ThisArray() As Byte = MyStream.ToArray
                If ThisArray IsNot Nothing Then
                    Result = Convert.ToBase64String(ThisArray)
                End If
            Else
                m_Stat = TorreZoStatus.GenericError
            End If
        End Using
        Return Result
    End Function
    ''' <summary>
    ''' Saves the current annotations into a Stream object.
    ''' </summary>
    ''' <param name="Stream">The Stream where annotations are saved.</param>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function SaveAnnotationsToXMP(ByVal Stream As Stream) As TorreZoStatus</overloads>
    Public Function SaveAnnotationsToXMP(ByVal Stream As Stream) As TorreZoStatus
        modUnlock.CheckLicenseAnnot(True)
        If Me.m_AnnotationUnderLayer IsNot Nothing Then
            ' Only the current page's annotations are written, in the single-page form.
            ' SaveAnnotationsToXMPEx writes all pages.
            Dim ByteArray() As Byte = Me.m_AnnotationUnderLayer.AsXML(False)
            ' Stream is neither rewound nor closed. The caller owns it and its position after the
            ' write.
            Stream.Write(ByteArray, 0, ByteArray.Length)
            m_Stat = TorreZoStatus.OK
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves the current annotations into a Stream object.
    ''' </summary>
    ''' <param name="FilePath">The file path where the annotations will be saved.</param>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function SaveAnnotationsToXMPEX(ByVal FilePath As String) As TorreZoStatus</overloads>
    Public Function SaveAnnotationsToXMPEx(ByVal FilePath As String) As TorreZoStatus
        Dim MyFile As System.IO.FileStream = Nothing
        m_Stat = NewFileStream(FilePath, MyFile, True)
        If m_Stat = TorreZoStatus.OK Then
            SaveAnnotationsToXMPEx(MyFile)
            MyFile.Dispose()
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves the current annotations into a Stream object.
    ''' </summary>
    ''' <param name="Stream">The Stream where annotations are saved.</param>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function SaveAnnotationsToXMPEX(ByVal Stream As Stream) As TorreZoStatus</overloads>
    Public Function SaveAnnotationsToXMPEx(ByVal Stream As Stream) As TorreZoStatus
        modUnlock.CheckLicenseAnnot(True)
        If Me.m_AnnotationUnderLayer IsNot Nothing Then
            Dim ByteArray() As Byte
            Dim XMPHead As String = ""
            ' The begin attribute holds U+FEFF. UTF8.GetBytes writes it as the three bytes EF BB
            ' BF and adds no preamble of its own, so this is the only byte order mark in the
            ' output.
            XMPHead &= "<?xpacket begin='" & ChrW(&HFEFF) & "' id='W5M0MpCehiHzreSzNTczkc9d'?>" & vbCrLf
            ' The page is recorded before the loop, because the loop leaves the last page
            ' selected, and SelectPage(c) restores it at the end.
            Dim c As Integer = Me.m_CurrentPage
            XMPHead &= "<x:xmpmeta xmlns:x=""adobe:ns:meta/"">" & Chr(13) & Chr(10)
            XMPHead &= "   <rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#"">" & Chr(13) & Chr(10)
            XMPHead &= "      <rdf:Description rdf:about="""" xmlns:xmp=""http://ns.adobe.com/xap/1.0/"">" & Chr(13) & Chr(10)
            XMPHead &= "         <xmp:CreatorTool>TorreZo Annotations Plug-in [VERSION]</xmp:CreatorTool>" & Chr(13) & Chr(10)
            XMPHead &= "         <xmp:CreateDate><![CDATA[AAAA-MM-DDTHH:MM:SS]]></xmp:CreateDate>" & Chr(13) & Chr(10)
            XMPHead &= "      </rdf:Description>" & Chr(13) & Chr(10)
            XMPHead &= "      <rdf:Description rdf:about=""TorreZo Annotations"" xmlns:xmp=""http://ns.adobe.com/xap/4.0/"">" & vbCrLf
            XMPHead &= "         <AnnotationPageArray>" & Chr(13) & Chr(10)

            Dim d As DateTime = Now
            Dim s = Format(d, "yyyy-MM-ddTHH:mm:ss")
            ' Replace is case-sensitive, so the upper-case placeholders in the header are matched
            ' exactly.
            XMPHead = Replace(XMPHead, "[VERSION]", "1.03")
            ' The brackets in the placeholder are the CDATA section's own inner brackets. The
            ' replacement puts them back around the timestamp, so
            ' "<![CDATA[AAAA-MM-DDTHH:MM:SS]]>" stays a well-formed CDATA section that now holds
            ' the local creation time.
            XMPHead = Replace(XMPHead, "[AAAA-MM-DDTHH:MM:SS]", "[" & s & "]")
            ByteArray = System.Text.Encoding.UTF8.GetBytes(XMPHead)
            Stream.Write(ByteArray, 0, ByteArray.Length)

            ' Each page is visited through SelectPage, which saves the pending edits of the page
            ' being left and loads the next page's annotations. The packet therefore reflects
            ' every page as stored, including edits not yet saved.
            For I As Integer = 1 To PageCount
                ' A page that cannot be selected gets no PageAnnots entry at all, rather than an
                ' empty one.
                If SelectPage(I) = TorreZoStatus.OK Then
                    Dim PageContents As String = "            <PageAnnots>" & Chr(13) & Chr(10)
                    PageContents &= "               <PageNo>" & I.ToString.Trim & "</PageNo>" & Chr(13) & Chr(10)
                    PageContents &= "               <Contents>"
                    ' A page without annotations still gets an entry, with an empty Contents
                    ' element. Otherwise Contents holds the page's own single-page XML in Base64.
                    If Me.GetAnnotationCount > 0 Then
                        PageContents &= Convert.ToBase64String(Me.m_AnnotationUnderLayer.AsXML(False))
                    End If
                    PageContents &= "</Contents>" & Chr(13) & Chr(10)
                    PageContents &= "            </PageAnnots>" & Chr(13) & Chr(10)
                    ByteArray = System.Text.Encoding.UTF8.GetBytes(PageContents)
                    Stream.Write(ByteArray, 0, ByteArray.Length)
                End If
            Next
            ByteArray = System.Text.Encoding.UTF8.GetBytes("         </AnnotationPageArray>" & Chr(13) & Chr(10) &
            "      </rdf:Description>" & Chr(13) & Chr(10) &
            "   </rdf:RDF>" & Chr(13) & Chr(10) &
            "</x:xmpmeta>" & vbCrLf & "<?xpacket end='r'?>")
            Stream.Write(ByteArray, 0, ByteArray.Length)

            ' If c is 0 (nothing loaded), this call fails the range check and nothing is selected.
            SelectPage(c)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Loads the current annotations from a string.
    ''' </summary>
    ''' <param name="Content">The string contains the XMP data string encoded with Base64 method.</param>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function LoadAnnotationsFromXMPBase64(ByVal Content As String) As TorreZoStatus</overloads>
    Public Function LoadAnnotationsFromXMPBase64(ByVal Content As String) As TorreZoStatus
        ' Content must be valid Base64. FromBase64String throws on malformed text and on Nothing,
        ' and nothing here catches it. An empty string gives an empty stream.
        Using MyStream As New MemoryStream(Convert.FromBase64String(Content))
            m_Stat = LoadAnnotationsFromXMP(MyStream)
        End Using
        Return m_Stat
    End Function

    ''' <summary>
    ''' Loads the current annotations from a Stream object.
    ''' </summary>
    ''' <param name="FilePath">The file path where the annotations will be saved.</param>
    ''' <returns>The status of the method.</returns>
    Public Function LoadAnnotationsFromXMP(ByVal FilePath As String) As TorreZoStatus
        Dim MyFile As System.IO.FileStream = Nothing
        ' A file that cannot be opened leaves the annotations untouched and returns the open
        ' status.
        m_Stat = NewFileStream(FilePath, MyFile, False)
        If m_Stat = TorreZoStatus.OK Then
            LoadAnnotationsFromXMP(MyFile)
            MyFile.Dispose()
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Loads the current annotations from a Stream object.
    ''' </summary>
    ''' <param name="Stream">The Stream where annotations are stored.</param>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function LoadAnnotationsFromXMP(ByVal Stream As Stream) As TorreZoStatus</overloads>
    Public Function LoadAnnotationsFromXMP(ByVal Stream As Stream) As TorreZoStatus
        modUnlock.CheckLicenseAnnot(True)
        ' The page is recorded before loading because the layer may hand per-page data back
        ' through PageAnnotsRead, and that handler selects each page it writes. Loading can
        ' therefore leave a different page selected.
        Dim CurrentPage As Integer = Me.m_CurrentPage
        Dim Res As cAnnotationUnderLayer.AnnotationParsingMode = Me.m_AnnotationUnderLayer.LoadAnnotations(Stream)
        Select Case Res
            Case cAnnotationUnderLayer.AnnotationParsingMode.ParsingModeSinglePage
                ' Single-page data replaces only the layer in memory. Setting HasEdited makes the
                ' next SaveAnnotationsToPage_Internal, or the next page switch, write it to the
                ' current page.
                Me.m_AnnotationUnderLayer.HasEdited = True
            Case cAnnotationUnderLayer.AnnotationParsingMode.ParsingModeMultiplePage
                ' Multi-page data has already been written page by page. If the selection moved,
                ' SelectPage goes back to the recorded page, saving the page being left first. If
                ' it did not move, a forced reload with initContext replaces the layer with what
                ' is now stored on that page.
                If CurrentPage <> Me.m_CurrentPage Then
                    SelectPage(CurrentPage)
                Else
                    SelectPage_Internal(Me.m_CurrentPage, True, True)
                End If
            Case Else
                ' For unrecognised data the status is InvalidParameter, but AnnotationsReloaded is
                ' still raised below.
                m_Stat = TorreZoStatus.InvalidParameter
        End Select
        ' Raised on every path, including invalid data, with the page that is current after
        ' loading.
        RaiseEvent AnnotationsReloaded(Me.m_CurrentPage)
        Return m_Stat
    End Function
#End Region
#Region "Burn Annotations"
    ''' <summary>
    ''' Rotates the annotations of the current page.
    ''' </summary>
    ''' <param name="Angle">The rotation value to apply.</param>
    ''' <remarks></remarks>
    ''' <returns>The status of the method.</returns>
    Public Function RotateAnnotations(ByVal Angle As Integer) As TorreZoStatus
        modUnlock.CheckLicenseAnnot(True)
        ' Only quarter turns are accepted. Any other value, including 0 and negative angles,
        ' returns InvalidParameter without touching an annotation.
        If Angle = 90 Or Angle = 180 Or Angle = 270 Then

            m_Stat = TorreZoStatus.OK
            ' Only the annotations of the current page, those loaded in the layer, are rotated.
            If Me.m_AnnotationUnderLayer IsNot Nothing Then
                For I As Integer = 0 To Me.m_AnnotationUnderLayer.Count - 1
                    Dim Annot As Annotation = Me.m_AnnotationUnderLayer.GetAnnotFromIdx(I)
                    If Annot IsNot Nothing Then
                        ' Angles only add up, and sums above 360 wrap by one full turn: 270 + 180
                        ' = 450 becomes 90. A sum of exactly 360 is stored as 360, not 0. One
                        ' subtraction is enough while stored rotations stay at or below 360.
                        Dim NewAngle As Integer = Annot.CanvasRotation + Angle
                        If NewAngle > 360 Then NewAngle -= 360
                        Annot.CanvasRotation = NewAngle
                    End If
                Next

            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Burns annotations into the current page.
    ''' </summary>
    ''' <param name="RemoveInitialAnnots">A Boolean value indicating whether all initial annotations should be removed or not.</param>
    ''' <remarks>This method is trying to clone PDF Annot and Bitmap Tags to keep the original object in their state after burning.<br/><b>Warning!</b> Because of the format of the document, this may apply several changes (remove of unknow objects,annotations,thumbnail...) to the document output if a &quot;SaveToFile&quot; or &quot;SaveToStream&quot; is performed after burning.</remarks>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function BurnAnnotationsToPage(ByVal RemoveInitialAnnots as Boolean, Byval Intent as TorreZoOutputIntent) As TorreZoStatus</overloads>
    Public Function BurnAnnotationsToPage(ByVal RemoveInitialAnnots As Boolean) As TorreZoStatus
        Return BurnAnnotationsToPage(RemoveInitialAnnots, TorreZoOutputIntent.IntentColor)
    End Function

    ''' <summary>
    ''' Burns annotations into the current page.
    ''' </summary>
    ''' <param name="RemoveInitialAnnots">A Boolean value indicating whether all initial annotations should be removed or not.</param>
    ''' <param name="Intent">The Rendering Output Intent.</param>
    ''' <remarks>This method is trying to clone PDF Annot and Bitmap Tags to keep the original object in their state after burning.<br/><b>Warning!</b> Because of the format of the document, this may apply several changes (remove of unknow objects,annotations,thumbnail...) to the document output if a &quot;SaveToFile&quot; or &quot;SaveToStream&quot; is performed after burning.</remarks>
    ''' <returns>The status of the method.</returns>
    ''' <overloads>Function BurnAnnotationsToPage(ByVal RemoveInitialAnnots as Boolean, Byval Intent as TorreZoOutputIntent) As TorreZoStatus</overloads>
    Public Function BurnAnnotationsToPage(ByVal RemoveInitialAnnots As Boolean, ByVal Intent As TorreZoOutputIntent) As TorreZoStatus
        Return BurnAnnotationsToPage_Internal(RemoveInitialAnnots, Intent, Nothing)
    End Function

    Friend Function BurnAnnotationsToPage_Internal(ByVal RemoveInitialAnnots As Boolean, ByVal Intent As TorreZoOutputIntent, ByVal GdViewer As GdViewer) As TorreZoStatus
        modUnlock.CheckLicenseAnnot(True)
        If Me.m_AnnotationUnderLayer IsNot Nothing Then
            ' With no annotations there is nothing to burn, and the page is left untouched with
            ' status OK.
            If Me.m_AnnotationUnderLayer.Count = 0 Then Return TorreZoStatus.OK
            ' The annotations are serialised once, up front. Rendering uses a separate layer
            ' loaded from this copy, so clearing the live layer later (RemoveInitialAnnots) cannot
            ' affect what is drawn.
            Dim ByteArray() As Byte = Me.m_AnnotationUnderLayer.AsXML(False)
            If ByteArray IsNot Nothing AndAlso ByteArray.Length > 0 Then
                Select Case Me.m_DocumentType
                    Case DocumentType.DocumentTypePDF
                        Dim image As Integer
                        Dim isTransparent As Boolean
                        m_Stat = Me.m_NativePDF.GDPDFPLUGRenderPageToGdPictureImageEx(image, isTransparent, 1.0, 200.0F, True, True, RotateFlipType.RotateNoneFlipNone, TorreZoPDFGlobals.PdfRasterDestinationDev.PRDScreen, 0, 0, System.Drawing.Imaging.PixelFormat.Format24bppRgb, False)
                        If m_Stat = TorreZoStatus.OK Then
                            Using img As New TorreZoImaging
                                ' Rasters of 8 bits or fewer are widened to 24 bpp before drawing.
                                ' If the conversion fails, the burn stops here, before any
                                ' annotation or page content has been removed.
                                If img.GetBitDepth(image) <= 8 Then
                                    m_Stat = img.ConvertTo24BppRGB(image)
                                End If
                                If m_Stat = TorreZoStatus.OK Then
                                    Using m As New IO.MemoryStream(ByteArray)
                                        ' The temporary layer has no viewer, and its canvas is set
                                        ' to the raster itself: zoom 1, no offset, no rotation.
                                        ' Annotation positions in inches therefore map straight
                                        ' onto these pixels through the raster's own resolution.
                                        Using annot As New cAnnotationUnderLayer(Nothing, False)
                                            annot.LoadAnnotations(m)
                                            annot.SetCanvasState(1, 1, img.GetHorizontalResolution(image), img.GetVerticalResolution(image), 0, 0, img.GetWidth(image), img.GetHeight(image), False, RotateFlipType.RotateNoneFlipNone)
                                            annot.PhysicalResolution = img.GetVerticalResolution(image)
                                            annot.Render(image, True, Intent, False)
                                        End Using
                                    End Using
                                    ' The live annotations are deleted and the now-empty set is
                                    ' written to the page before the native PDF annotations are
                                    ' stripped. Once they have been drawn into the raster, they
                                    ' would otherwise appear twice.
                                    If RemoveInitialAnnots Then
                                        Me.m_AnnotationUnderLayer.DeleteAllAnnotation()
                                        SaveAnnotationsToPage_Internal()
                                        Dim annotCount As Integer = Me.m_NativePDF.GetAnnotationCount_Internal()
                                        ' Every pass removes index 0, and the count is taken once
                                        ' before the loop. Removing shifts the remaining
                                        ' annotations down, so with 3 annotations index 0 is
                                        ' removed three times and no index ever points past the
                                        ' end.
                                        For i As Integer = 1 To annotCount
                                            Me.m_NativePDF.RemoveAnnotation_Internal(0)
                                        Next i
                                    End If
                                    ' An opaque page is fully covered by the new raster. A page
                                    ' image that an earlier burn added, marked with the
                                    ' TorreZoPageImage flag set below, is dropped from the page
                                    ' resources so that repeated burns do not pile up unused
                                    ' images. A zero return from the flag query is taken as a
                                    ' successful lookup.
                                    If Not isTransparent Then
                                        Dim PageImageResName As String = Me.m_NativePDF.GetPageImageResName(0)
                                        If PageImageResName <> "" Then
                                            Dim isGPP As Boolean
                                            If Me.m_NativePDF.GetNativePDF().GetCurrentPageResourceStreamBoolFlag(PageImageResName, "XObject", "TorreZoPageImage", isGPP) = 0 Then
                                                If isGPP Then Me.m_NativePDF.GetNativePDF().RemoveCurrentPageResource(PageImageResName, "XObject")
                                            End If
                                        End If
                                    End If
                                    Dim Bmp As Bitmap = Globals.GdPictureBitmapManager.GetGdiplusBitmap(image)
                                    ' The page raster is added at JPEG quality 100 so that burning
                                    ' does not add a visible loss on top of the rasterisation.
                                    Me.m_NativePDF.SetJpegQuality(100)
                                    Dim res As String = Me.m_NativePDF.AddImageFromBitmap(Bmp, False, False)
                                    If Not res = "" Then
                                        ' Units are switched to inches only while the image is
                                        ' placed, then restored on the next lines, so that W and H
                                        ' can be given in inches.
                                        Dim currentUnit As Internal.PDF.PdfUnitMode = Me.m_NativePDF.GetNativePDF().GetUnits
                                        Me.m_NativePDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitInch)
                                        ' The page content is cleared and replaced by the single
                                        ' raster, so all text and vector content on the page
                                        ' becomes pixels from here on.
                                        Me.m_NativePDF.GetNativePDF().ClearPageContent()
                                        ' Size in inches is pixels divided by resolution. For
                                        ' example, 1700 × 2200 pixels at 200 by 200 gives 8.5 × 11
                                        ' inches, which the image fills from the page origin.
                                        Dim W As Single = img.GetWidth(image) / img.GetHorizontalResolution(image)
                                        Dim H As Single = img.GetHeight(image) / img.GetVerticalResolution(image)
                                        m_Stat = Me.m_NativePDF.GetNativePDF().DrawImageEx(res, 0, 0, W, H)
                                        If m_Stat = TorreZoStatus.OK Then
                                            ' The flag marks the resource as a burned page image,
                                            ' so a later burn can find it and remove it through
                                            ' the check above.
                                            Me.m_NativePDF.GetNativePDF().SetCurrentPageResourceStreamBoolFlag(res, "XObject", "TorreZoPageImage", True)
                                        End If
                                        Me.m_NativePDF.GetNativePDF().SetUnitMode(currentUnit)
                                        If GdViewer IsNot Nothing Then
                                            GdViewer.Redraw_Internal(True)
                                        End If
                                    Else
                                        m_Stat = TorreZoStatus.GenericError
                                    End If
                                End If
                            End Using
                            ' The raster handle is released whether or not the page was rewritten.
                            ' Rendering failures skip this because no raster was produced.
                            Globals.GdPictureBitmapManager.DisposeImage(image)
                        End If
                    Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                        Dim oldRotate As System.Drawing.RotateFlipType = RotateFlipType.RotateNoneFlipNone
                        If GdViewer IsNot Nothing Then
                            oldRotate = GdViewer.PageRotation()
                            ' Annotations are burned into unrotated pixel data. A viewer-side
                            ' cloned image is closed. Otherwise the native image is turned back by
                            ' the complementary angle: 90 undone by 270, 270 by 90, 180 by 180.
                            ' Flip variants match no case and leave the pixels as they are.
                            If oldRotate <> RotateFlipType.RotateNoneFlipNone Then
                                If GdViewer.ClonedNativeImage <> 0 Then
                                    GdViewer.CloseClonedNativeImage()
                                Else
                                    Select Case oldRotate
                                        Case RotateFlipType.Rotate90FlipNone
                                            Globals.GdPictureBitmapManager.Rotate(Me.m_NativeImage, RotateFlipType.Rotate270FlipNone, False)
                                        Case RotateFlipType.Rotate180FlipNone
                                            Globals.GdPictureBitmapManager.Rotate(Me.m_NativeImage, RotateFlipType.Rotate180FlipNone, False)
                                        Case RotateFlipType.Rotate270FlipNone
                                            Globals.GdPictureBitmapManager.Rotate(Me.m_NativeImage, RotateFlipType.Rotate90FlipNone, False)
                                    End Select

                                End If
                                ' The viewer's rotation is reset here and restored after the burn,
                                ' so the burned pixels and the display stay aligned.
                                GdViewer.PageRotation = RotateFlipType.RotateNoneFlipNone
                            End If
                        End If
                        m_Stat = TorreZoStatus.OK
                        ' A read-only multi-page bitmap is converted to an editable multi-page
                        ' TIFF first, because the burn draws into the pixels in place.
                        If Globals.GdPictureBitmapManager.IsReadOnlyMultiBitmap(Me.m_NativeImage) Then
                            m_Stat = Globals.GdPictureBitmapManager.ToEditableMultiTiffBitmap(Me.m_NativeImage)
                        End If
                        If m_Stat = TorreZoStatus.OK AndAlso m_Stat = TorreZoStatus.OK Then
                            Using img As New TorreZoImaging
                                ' Indexed formats are converted to 24 bpp before drawing. If that
                                ' fails, the annotations are neither drawn nor deleted.
                                If img.IsPixelFormatIndexed(Me.m_NativeImage) Then
                                    m_Stat = img.ConvertTo24BppRGB(Me.m_NativeImage)
                                End If
                                If m_Stat = TorreZoStatus.OK Then
                                    Using m As New IO.MemoryStream(ByteArray)
                                        Using annot As New cAnnotationUnderLayer(Nothing, False)
                                            annot.LoadAnnotations(m)
                                            annot.SetCanvasState(1, 1, img.GetHorizontalResolution(Me.m_NativeImage), img.GetVerticalResolution(Me.m_NativeImage), 0, 0, img.GetWidth(Me.m_NativeImage), img.GetHeight(Me.m_NativeImage), False, RotateFlipType.RotateNoneFlipNone)
                                            annot.PhysicalResolution = img.GetHorizontalResolution(Me.m_NativeImage)
                                            annot.Render(Me.m_NativeImage, True, Intent, False)
                                        End Using
                                    End Using
                                    If RemoveInitialAnnots Then
                                        Me.m_AnnotationUnderLayer.DeleteAllAnnotation()
                                        SaveAnnotationsToPage_Internal()
                                    End If
                                    ' A redraw is only needed when no rotation is restored
                                    ' afterwards. Otherwise the Rotate_Internal call below
                                    ' follows.
                                    If GdViewer IsNot Nothing AndAlso oldRotate = RotateFlipType.RotateNoneFlipNone Then GdViewer.Redraw_Internal(False)
                                End If
                            End Using
                        End If
                        ' oldRotate can differ from RotateNoneFlipNone only when a viewer was
                        ' supplied, so GdViewer is never Nothing on this line.
                        If oldRotate <> RotateFlipType.RotateNoneFlipNone Then
                            GdViewer.Rotate_Internal(oldRotate, True)
                        End If
                End Select
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function
#End Region
    ''' <summary>
    ''' Saves all annotations.
    ''' </summary>
    ''' <returns>The status of the method.</returns>
    ''' <overloads></overloads>
    Public Function SaveAnnotationsToPage() As TorreZoStatus
        modUnlock.CheckLicenseAnnot(True)
        Return SaveAnnotationsToPage_Internal()
    End Function

    Friend Function SaveAnnotationsToPage_Internal() As TorreZoStatus
        m_Stat = TorreZoStatus.OK
        ' Nothing is written unless the layer reports edits, so an unchanged page returns OK
        ' without touching the document. The flag is cleared after each write.
        If Me.m_AnnotationUnderLayer IsNot Nothing AndAlso Me.m_AnnotationUnderLayer.HasEdited Then
            Select Case Me.m_DocumentType
                Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                    ' The target page comes from CurrentPage, the native document's selection.
                    ' That is why SelectPage_Internal must call this before it moves the document.
                    m_Stat = Me.m_AnnotationUnderLayer.WriteToGdPictureImage(m_NativeImage, CurrentPage)
                    Me.m_AnnotationUnderLayer.HasEdited = False
                Case DocumentType.DocumentTypePDF
                    m_Stat = Me.m_AnnotationUnderLayer.WriteToPDF(Me.m_NativePDF, CurrentPage)
                    Me.m_AnnotationUnderLayer.HasEdited = False
                Case Else
                    ' An edited layer with no document type loaded returns Aborted.
                    m_Stat = TorreZoStatus.Aborted
            End Select
        End If
        Return m_Stat
    End Function


#Region "  IDisposable Support "
    Private Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Dispose runs Close first, so unsaved edits are discarded and native documents are
        ' released but not disposed. Later calls do nothing.
        If Not Me.m_Disposed Then
            Me.Close()
            If Me.m_AnnotationUnderLayer IsNot Nothing Then
                'dispose the under layer
                Me.m_AnnotationUnderLayer.Dispose()
                Me.m_AnnotationUnderLayer = Nothing
            End If
        End If
        Me.m_Disposed = True
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
