' Wraps a native PDF document in a COM-visible class that loads, creates and closes documents, and
' reads or edits bookmarks, link actions, document information, XMP metadata, access rights and
' viewer settings. Public operations share one path: an optional licence check, then HasNativePDF
' to confirm a document is open, usually CheckEncryption, and only then the native call, with the
' outcome stored in m_Stat. Bookmarks are addressed by integer handles that CollectObject issues
' for native string IDs. The load and create paths call CloseDocument first, which empties the
' collector. Getters signal failure with a sentinel (0, -1, empty string, False) and leave the
' reason in m_Stat.
Option Strict Off
Option Explicit On
Imports System.IO

<ComClass(GdPicturePDF.ClassId, GdPicturePDF.InterfaceId, GdPicturePDF.EventsId)>
Partial Public NotInheritable Class GdPicturePDF
    Implements IDisposable

    ''' <summary>
    ''' The three GUIDs given to ComClass fix the COM identity of the class, its interface and its
    ''' events interface; changing any of them breaks COM clients registered against the old values.
    ''' </summary>
    Public Const ClassId As String = "2FEE6E7D-9C6C-4AAD-A0A4-4307CA7726CB"
    Public Const InterfaceId As String = "540C0887-C849-4A27-83C8-CD1143D24B27"
    Public Const EventsId As String = "6B3F1A13-9189-4D99-A354-0FF5FE8D5494"

    ''' <summary>
    ''' The native document object does the PDF work. Public members check HasNativePDF before
    ''' touching it and report their outcome through m_Stat.
    ''' </summary>
    ''' <summary>
    ''' True for a document created by NewPDF, False for one loaded from a file or stream. It is
    ''' only set after the licence check passes.
    ''' </summary>
    ''' <summary>
    ''' Backs the integer IDs returned by CollectObject and resolved by GetObjectFromCollector.
    ''' CloseDocument clears it, so IDs from one document must not be used after another is loaded
    ''' or created.
    ''' </summary>

    Public Function LoadFromFile(ByVal FilePath As String, ByVal LoadInMemory As Boolean) As GdPictureStatus

        ' The licence check comes before anything else, so a failed check returns InvalidLicense
        ' without closing the open document or clearing its bookmark handles. m_ScratchPDF is
        ' cleared before the load itself, so it reads False even when the load then fails.
        If CheckLicensePDF(True, True) = False Then
            m_Stat = GdPictureStatus.InvalidLicense
            LoadFromFile = m_Stat
            Exit Function
        End If
        m_ScratchPDF = False
        Return LoadFromFile_internal(FilePath, LoadInMemory)

    End Function

    ''' <summary>
    ''' Friend load path that LoadFromFile uses once its licence check has passed. The status from
    ''' the native LoadFromFile is overwritten: success is judged only by HasNativePDF afterwards,
    ''' giving OK or PdfCanNotOpenFile.
    ''' </summary>
    Friend Function LoadFromFile_internal(ByVal FilePath As String, ByVal LoadInMemory As Boolean) As GdPictureStatus

        LoadFromFile_internal = GdPictureStatus.OK

        FilePath = GetFullPath(FilePath)
        ' Closing first releases the previous native document and empties the object collector, so
        ' bookmark handles from the old document cannot resolve against the new one.
        CloseDocument()
        m_Stat = m_NativePDF.LoadFromFile(FilePath, LoadInMemory)
        If HasNativePDF() Then
            ' Each opened document gets lossless best-result compression, and JBIG2 for bitonal
            ' images only when the JBIG2 licence check passes; LoadFromStream_Internal and
            ' NewPDF_Internal apply the same two settings, so keep the three in step.
            m_NativePDF.SetCompressionMode(Internal.PDF.PdfCompressionOption.PdfLosslessBestResult)
            If CheckLicenseJbig2(False) Then m_NativePDF.BitonalImageCompression = Internal.PDF.ImageCompression.ImageCompressionJBig2
            ' The Boolean result of CheckEncryption is ignored here, so an encrypted document
            ' still loads with status OK; the encryption gate is applied per call by the bookmark,
            ' metadata and preference methods instead.
            CheckEncryption()
            m_Stat = GdPictureStatus.OK
        Else
            m_Stat = GdPictureStatus.PdfCanNotOpenFile
        End If
        LoadFromFile_internal = m_Stat

    End Function

    ''' <summary>
    ''' Same licence gate and m_ScratchPDF handling as LoadFromFile, but reading from a .NET Stream.
    ''' </summary>
    Public Function LoadFromStream(ByVal Stream As Stream) As GdPictureStatus

        If CheckLicensePDF(True, True) = False Then
            m_Stat = GdPictureStatus.InvalidLicense
            LoadFromStream = m_Stat
            Exit Function
        End If
        m_ScratchPDF = False
        Return LoadFromStream_Internal(Stream)

    End Function

    ''' <summary>
    ''' Wraps the COM IStream in ComStream so COM callers go through LoadFromStream's licence check
    ''' and load path unchanged.
    ''' </summary>
    Public Function LoadFromIStream(ByVal Stream As System.Runtime.InteropServices.ComTypes.IStream) As GdPictureStatus

        Return LoadFromStream(New ComStream(Stream))

    End Function

    ''' <summary>
    ''' The native LoadFromStream return value is discarded entirely; success is again decided by
    ''' HasNativePDF, yielding OK or PdfCanNotOpenFile.
    ''' </summary>
    Friend Function LoadFromStream_Internal(ByVal Stream As Stream) As GdPictureStatus

        CloseDocument()
        m_NativePDF.LoadFromStream(Stream)
        If HasNativePDF() Then
            m_NativePDF.SetCompressionMode(Internal.PDF.PdfCompressionOption.PdfLosslessBestResult)
            If CheckLicenseJbig2(False) Then m_NativePDF.BitonalImageCompression = Internal.PDF.ImageCompression.ImageCompressionJBig2

            CheckEncryption()
            m_Stat = GdPictureStatus.OK
        Else
            m_Stat = GdPictureStatus.PdfCanNotOpenFile
        End If
        LoadFromStream_Internal = m_Stat

    End Function

    ''' <summary>
    ''' Shorthand for NewPDF(False): a plain, non-PDF/A document, with the licence check on.
    ''' </summary>
    Public Function NewPDF() As GdPictureStatus
        Return NewPDF(False)
    End Function

    ''' <summary>
    ''' Public creation passes True for check_licence, so callers of either NewPDF overload cannot
    ''' skip the licence check.
    ''' </summary>
    Public Function NewPDF(ByVal PDFA As Boolean) As GdPictureStatus
        Return NewPDF_Internal(PDFA, True)
    End Function

    ''' <summary>
    ''' Friend creation path; callers that have already checked the licence can pass check_licence
    ''' False to skip it.
    ''' </summary>
    Friend Function NewPDF_Internal(ByVal pdfa As Boolean, ByVal check_licence As Boolean) As GdPictureStatus

        ' CloseDocument runs before the licence check, so with check_licence True and an invalid
        ' licence the caller ends up with no open document and InvalidLicense.
        CloseDocument()
        If check_licence AndAlso CheckLicensePDF(True, True) = False Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        ' Set before the native document exists, so m_ScratchPDF is True even when creation then
        ' fails.
        m_ScratchPDF = True

        If pdfa Then
            m_NativePDF.NewPDFA()
        Else
            m_NativePDF.NewPDF()
        End If

        ' A creation failure maps to GenericError, whereas the load paths report
        ' PdfCanNotOpenFile.
        If HasNativePDF() Then
            m_Stat = GdPictureStatus.OK
            m_NativePDF.SetCompressionMode(Internal.PDF.PdfCompressionOption.PdfLosslessBestResult)
            If CheckLicenseJbig2(False) Then m_NativePDF.BitonalImageCompression = Internal.PDF.ImageCompression.ImageCompressionJBig2

        Else
            m_Stat = GdPictureStatus.GenericError
        End If

        NewPDF_Internal = m_Stat

    End Function

    ''' <summary>
    ''' Releases the native document if one is open and clears the object collector in both
    ''' branches, so every integer bookmark handle is invalid afterwards. Without a document it sets
    ''' GenericError; with one, m_Stat is left alone, so the returned value is the status the
    ''' previous operation left.
    ''' </summary>
    Public Function CloseDocument() As GdPictureStatus
        If HasNativePDF() Then
            m_NativePDF.Close()
        Else
            m_Stat = GdPictureStatus.GenericError
        End If

        ClearObjectCollector()

        CloseDocument = m_Stat

    End Function

    ''' <summary>
    ''' The licence, document and encryption checks run in that order, so a missing licence is
    ''' reported before a missing document; after them the native status is returned.
    ''' </summary>
    Public Function RemoveBookMarks() As GdPictureStatus
        If CheckLicensePDF(True, False) = False Then
            m_Stat = GdPictureStatus.InvalidLicense
            RemoveBookMarks = m_Stat
            Exit Function
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.RemoveBookMarks()
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        RemoveBookMarks = m_Stat
    End Function

    ''' <summary>
    ''' CStr turns the value the collector holds for the handle into the string ID the native call
    ''' expects. The status comes back as Integer here, unlike the other mutators, which return the
    ''' status enum.
    ''' </summary>
    Public Function RemoveBookMark(ByVal BookMarkID As Integer) As Integer
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.RemoveBookMark(CStr(GetObjectFromCollector(BookMarkID)))
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        RemoveBookMark = m_Stat
    End Function

    ''' <summary>
    ''' Returns the native count on success and -1 when no document is open or the encryption gate
    ''' fails, keeping failure apart from a real count of zero.
    ''' </summary>
    Public Function GetBookMarkCount() As Integer
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = GdPictureStatus.OK
                GetBookMarkCount = m_NativePDF.GetBookMarkCount()
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
                GetBookMarkCount = -1
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
            GetBookMarkCount = -1
        End If
    End Function

    ''' <summary>
    ''' On a failed licence check this returns the numeric value of InvalidLicense rather than 0, so
    ''' callers should read the status, not just test the handle against 0.
    ''' </summary>
    Public Function GetBookMarkRootID() As Integer
        If CheckLicensePDF(True, False) = False Then
            m_Stat = GdPictureStatus.InvalidLicense
            GetBookMarkRootID = CInt(m_Stat)
            Exit Function
        End If
        Return GetBookMarkRootID_Internal()
    End Function

    ''' <summary>
    ''' Asks the native document for the outline root's string ID and registers it through
    ''' CollectObject, returning the integer handle that the child, sibling and parent methods take;
    ''' any failure gives 0 with the reason in m_Stat.
    ''' </summary>
    Friend Function GetBookMarkRootID_Internal() As Integer
        If HasNativePDF() Then
            If CheckEncryption() = False Then
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
                GetBookMarkRootID_Internal = 0
                Exit Function
            End If
            Dim objID As String = ""
            ' m_Stat holds the native status; when it is not OK the code falls through to return 0
            ' and keeps that status.
            m_Stat = m_NativePDF.GetBookMarkRoot(objID)
            If m_Stat = GdPictureStatus.OK Then
                GetBookMarkRootID_Internal = CollectObject(objID)
                Exit Function
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        GetBookMarkRootID_Internal = 0
    End Function

    ''' <summary>
    ''' Reads the child count through a ByRef out value; every failure path returns -1, so it stays
    ''' distinct from a bookmark with no children.
    ''' </summary>
    Public Function GetBookMarkChildCount(ByVal BookMarkID As Integer) As Integer
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim kidcount As Integer = 0
                m_Stat = m_NativePDF.GetBookMarkChildCount(CStr(GetObjectFromCollector(BookMarkID)), kidcount)
                If m_Stat = GdPictureStatus.OK Then
                    GetBookMarkChildCount = kidcount
                    Exit Function
                End If
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        GetBookMarkChildCount = -1
    End Function

    ''' <summary>
    ''' The navigation methods (first child, next, previous, parent) share one shape: resolve the
    ''' handle, ask the native document for the related node's string ID, then register that ID for
    ''' a new handle. 0 is returned whenever the native call is not OK, so a loop like id =
    ''' GetBookMarkFirstChildID(root), then id = GetBookMarkNextID(id) while id &lt;&gt; 0, stops at
    ''' the first native call that does not return OK.
    ''' </summary>
    Public Function GetBookMarkFirstChildID(ByVal BookMarkID As Integer) As Integer
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim objID As String = ""
                m_Stat = m_NativePDF.GetBookMarkFirst(CStr(GetObjectFromCollector(BookMarkID)), objID)
                If m_Stat = GdPictureStatus.OK Then
                    GetBookMarkFirstChildID = CollectObject(objID)
                    Exit Function
                End If
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        GetBookMarkFirstChildID = 0
    End Function

    ''' <summary>
    ''' Sibling after the given bookmark; follows the 0-on-failure rule that ends a sibling walk.
    ''' </summary>
    Public Function GetBookMarkNextID(ByVal BookMarkID As Integer) As Integer
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim objID As String = ""
                m_Stat = m_NativePDF.GetBookMarkNext(CStr(GetObjectFromCollector(BookMarkID)), objID)
                If m_Stat = GdPictureStatus.OK Then
                    GetBookMarkNextID = CollectObject(objID)
                    Exit Function
                End If
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        GetBookMarkNextID = 0
    End Function

    ''' <summary>
    ''' Sibling before the given bookmark, mirroring GetBookMarkNextID.
    ''' </summary>
    Public Function GetBookMarkPrevID(ByVal BookMarkID As Integer) As Integer
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim objID As String = ""
                m_Stat = m_NativePDF.GetBookMarkPrev(CStr(GetObjectFromCollector(BookMarkID)), objID)
                If m_Stat = GdPictureStatus.OK Then
                    GetBookMarkPrevID = CollectObject(objID)
                    Exit Function
                End If
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        GetBookMarkPrevID = 0
    End Function

    ''' <summary>
    ''' Parent of the given bookmark; 0 means the native lookup did not return OK, and m_Stat holds
    ''' the reason.
    ''' </summary>
    Public Function GetBookMarkParentID(ByVal BookMarkID As Integer) As Integer
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim objID As String = ""
                m_Stat = m_NativePDF.GetBookMarkParent(CStr(GetObjectFromCollector(BookMarkID)), objID)
                If m_Stat = GdPictureStatus.OK Then
                    GetBookMarkParentID = CollectObject(objID)
                    Exit Function
                End If
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        GetBookMarkParentID = 0
    End Function

    ''' <summary>
    ''' Returns the title text, or "" on failure; a bookmark can have an empty title, so only m_Stat
    ''' tells the two apart.
    ''' </summary>
    Public Function GetBookMarkTitle(ByVal BookMarkID As Integer) As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim title As String = ""
                m_Stat = m_NativePDF.GetBookMarkTitle(CStr(GetObjectFromCollector(BookMarkID)), title)
                If m_Stat = GdPictureStatus.OK Then
                    GetBookMarkTitle = title
                    Exit Function
                End If
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        GetBookMarkTitle = ""
    End Function

    ''' <summary>
    ''' Moves the bookmark one place among its siblings through the native call; only the status
    ''' comes back, and the integer handle is unchanged.
    ''' </summary>
    Public Function MoveBookMarkUp(ByVal BookMarkID As Integer) As GdPictureStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.MoveBookMarkUp(CStr(GetObjectFromCollector(BookMarkID)))
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        MoveBookMarkUp = m_Stat
    End Function

    ''' <summary>
    ''' Counterpart of MoveBookMarkUp in the other direction, with the same checks and status
    ''' handling.
    ''' </summary>
    Public Function MoveBookMarkDown(ByVal BookMarkID As Integer) As GdPictureStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.MoveBookMarkDown(CStr(GetObjectFromCollector(BookMarkID)))
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        MoveBookMarkDown = m_Stat
    End Function

    ''' <summary>
    ''' Before picks the native setter: False calls SetBookMarkNext(moved, destination), True calls
    ''' SetBookMarkPrev(moved, destination). Both handles are resolved through the collector before
    ''' the call.
    ''' </summary>
    Public Function MoveBookMark(ByVal BookMarkID As Integer, ByVal BookMarkDestID As Integer, ByVal Before As Boolean) As GdPictureStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                If Not Before Then
                    m_Stat = m_NativePDF.SetBookMarkNext(CStr(GetObjectFromCollector(BookMarkID)), CStr(GetObjectFromCollector(BookMarkDestID)))
                Else
                    m_Stat = m_NativePDF.SetBookMarkPrev(CStr(GetObjectFromCollector(BookMarkID)), CStr(GetObjectFromCollector(BookMarkDestID)))
                End If
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        MoveBookMark = m_Stat
    End Function

    ''' <summary>
    ''' Replaces the bookmark title; Title goes to the native call unchanged.
    ''' </summary>
    Public Function SetBookMarkTitle(ByVal BookMarkID As Integer, ByVal Title As String) As GdPictureStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SetBookMarkTitle(CStr(GetObjectFromCollector(BookMarkID)), Title)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        SetBookMarkTitle = m_Stat
    End Function

    ''' <summary>
    ''' Returns the native text attribute value, or 0 on failure; check m_Stat to tell a failure
    ''' from a real value of 0.
    ''' </summary>
    Public Function GetBookMarkTextAttribute(ByVal BookMarkID As Integer) As Integer
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim att As Integer = 0
                m_Stat = m_NativePDF.GetBookMarkTextAttribute(CStr(GetObjectFromCollector(BookMarkID)), att)
                If m_Stat = GdPictureStatus.OK Then GetBookMarkTextAttribute = att : Exit Function
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        GetBookMarkTextAttribute = 0
    End Function


    ''' <summary>
    ''' Passes the Integer attribute straight to the native call; no range check is done here.
    ''' </summary>
    Public Function SetBookMarkTextAttribute(ByVal BookMarkID As Integer, ByVal Attribute As Integer) As GdPictureStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SetBookMarkTextAttribute(CStr(GetObjectFromCollector(BookMarkID)), Attribute)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        SetBookMarkTextAttribute = m_Stat
    End Function


    ''' <summary>
    ''' On success returns the native colour integer; on any failure it returns
    ''' Color.Black.ToArgb(), which is -16777216 (alpha 255, RGB 0,0,0), so a black bookmark and a
    ''' failed read look alike without m_Stat.
    ''' </summary>
    Public Function GetBookMarkColor(ByVal BookMarkID As Integer) As Integer
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim color As Integer = 0
                m_Stat = m_NativePDF.GetBookMarkColor(CStr(GetObjectFromCollector(BookMarkID)), color)
                If m_Stat = GdPictureStatus.OK Then GetBookMarkColor = color : Exit Function
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        GetBookMarkColor = System.Drawing.Color.Black.ToArgb()
    End Function

    ''' <summary>
    ''' Licence-checked colour setter: the licence is checked before the document and encryption
    ''' checks.
    ''' </summary>
    Public Function SetBookMarkColor(ByVal BookMarkID As Integer, ByVal Red As Byte, ByVal Green As Byte, ByVal Blue As Byte) As GdPictureStatus
        If CheckLicensePDF(True, False) = False Then
            m_Stat = GdPictureStatus.InvalidLicense
            SetBookMarkColor = m_Stat
            Exit Function
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' Each byte channel is scaled to a 0..1 Single before the native call: Red 255
                ' gives 1.0, Green 128 gives 128/255 ≈ 0.502, Blue 0 gives 0.0. The / operator
                ' yields a Double, which CSng narrows.
                m_Stat = m_NativePDF.SetBookMarkColor(CStr(GetObjectFromCollector(BookMarkID)), CSng(Red / 255), CSng(Green / 255), CSng(Blue / 255))
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        SetBookMarkColor = m_Stat
    End Function

    ''' <summary>
    ''' Returns the integer action ID attached to the bookmark, or 0 on failure. That ID is a native
    ''' value, not a collector handle, and it is what GetActionType, GetActionURI and
    ''' GetActionPageDestination take.
    ''' </summary>
    Public Function GetBookMarkActionID(ByVal BookMarkID As Integer) As Integer
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim actID As Integer = 0
                m_Stat = m_NativePDF.GetBookMarkActionID(CStr(GetObjectFromCollector(BookMarkID)), actID)
                If m_Stat = GdPictureStatus.OK Then GetBookMarkActionID = actID : Exit Function
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        GetBookMarkActionID = 0
    End Function

    ''' <summary>
    ''' ActionID goes to the native document as is, without the collector. Once both checks pass,
    ''' the native result is returned whatever status the call produced, so m_Stat must be read to
    ''' know if the type is meaningful; otherwise ActionTypeUnknown is returned.
    ''' </summary>
    Public Function GetActionType(ByVal ActionID As Integer) As PdfActionType
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim t As Internal.PDF.ActionType
                m_Stat = m_NativePDF.GetActionType(ActionID, t)
                ' The internal enum is assigned to PdfActionType by implicit conversion under
                ' Option Strict Off, so the two enums must keep matching numeric values.
                GetActionType = t
                Exit Function
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        GetActionType = PdfActionType.ActionTypeUnknown
    End Function

    ''' <summary>
    ''' Like GetActionType, the native out string is returned even if the call did not report OK; ""
    ''' is returned when no document is open or the encryption gate fails.
    ''' </summary>
    Public Function GetActionURI(ByVal ActionID As Integer) As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim acturi As String = ""
                m_Stat = m_NativePDF.GetActionURI(ActionID, acturi)
                GetActionURI = acturi
                Exit Function
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        GetActionURI = ""
    End Function

    ''' <summary>
    ''' All outputs are ByRef and filled directly by the native call; on the early failure paths
    ''' they keep the caller's values. DestinationType is converted from the internal enum by CType,
    ''' which depends on matching numeric values.
    ''' </summary>
    Public Function GetActionPageDestination(ByVal ActionID As Integer, ByRef DestinationType As PdfDestinationType, ByRef Page As Integer, ByRef Left As Single, ByRef Bottom As Single, ByRef Right As Single, ByRef Top As Single, ByRef Zoom As Single) As GdPictureStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim [goTo] As String = ""
                Dim dt As Internal.PDF.DestinationType
                m_Stat = m_NativePDF.GetActionPageDestination(ActionID, dt, Page, Left, Bottom, Right, Top, Zoom, False)
                DestinationType = CType(dt, PdfDestinationType)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        GetActionPageDestination = m_Stat
    End Function

    ''' <summary>
    ''' Sets a page-link action on the bookmark through the native SetBookMarkPageLink, forwarding
    ''' the page, rectangle and zoom values unchanged.
    ''' </summary>
    Public Function SetBookMarkActionPageDestination(ByVal BookMarkID As Integer, ByVal DestinationType As PdfDestinationType, ByVal Page As Integer, ByVal Left As Single, ByVal Bottom As Single, ByVal Right As Single, ByVal Top As Single, ByVal Zoom As Single) As GdPictureStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SetBookMarkPageLink(CStr(GetObjectFromCollector(BookMarkID)), DestinationType, Page, Left, Bottom, Right, Top, Zoom)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        SetBookMarkActionPageDestination = m_Stat
    End Function

    ''' <summary>
    ''' Sets a URI action on the bookmark; the URI text is forwarded unchanged.
    ''' </summary>
    Public Function SetBookMarkActionURI(ByVal BookMarkID As Integer, ByVal URI As String) As GdPictureStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SetBookMarkURI(CStr(GetObjectFromCollector(BookMarkID)), URI)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        SetBookMarkActionURI = m_Stat
    End Function

    ''' <summary>
    ''' Creates a child under the parent handle and returns the new child's handle. It returns 0 on
    ''' any failure, including a failed licence check, with the reason in m_Stat.
    ''' </summary>
    Public Function NewBookMark(ByVal ParentBookmarkID As Integer, ByVal Title As String) As Integer
        If CheckLicensePDF(True, False) = False Then
            m_Stat = GdPictureStatus.InvalidLicense
            NewBookMark = 0
            Exit Function
        End If

        Dim kidID As Integer = 0
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim objID As String = ""
                m_Stat = m_NativePDF.NewBookMark(CStr(GetObjectFromCollector(ParentBookmarkID)), Title, objID)
                ' Only a successful native call registers the new object ID; otherwise kidID keeps
                ' its initial 0.
                If m_Stat = GdPictureStatus.OK Then kidID = CollectObject(objID)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        NewBookMark = kidID
    End Function

    ''' <summary>
    ''' Turns a bookmark index into a collector handle through the native GetBookMark; 0 on failure.
    ''' </summary>
    Private Function GetBookMarkID(ByVal BookmarkIdx As Integer) As Integer
        If HasNativePDF() Then
            If CheckEncryption() Then
                Dim objID As String = ""
                m_Stat = m_NativePDF.GetBookMark(BookmarkIdx, objID)
                If m_Stat = GdPictureStatus.OK Then
                    GetBookMarkID = CollectObject(objID)
                    Exit Function
                End If
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Neither the encryption gate nor m_Stat is involved, so this works on an encrypted document.
    ''' CType maps the native scheme to PdfEncryption by numeric value; with no document it returns
    ''' PdfEncryptionUnknown.
    ''' </summary>
    Public Function GetEncryptionScheme() As PdfEncryption
        If HasNativePDF() Then
            Return CType(m_NativePDF.GetEncryptionScheme(), PdfEncryption)
        Else
            Return PdfEncryption.PdfEncryptionUnknown
        End If
    End Function

    ''' <summary>
    ''' Also bypasses CheckEncryption and leaves m_Stat unchanged; with no document it returns
    ''' False, the same as for an unencrypted one, so False alone does not prove a document is open.
    ''' </summary>
    Public Function IsEncrypted() As Boolean
        If HasNativePDF() Then
            IsEncrypted = m_NativePDF.HasEncryption()
        Else
            IsEncrypted = False
        End If
    End Function

    ''' <summary>
    ''' Hands the password to the native document and returns its Boolean result, or False without a
    ''' document; m_Stat is not changed.
    ''' </summary>
    Public Function SetPassword(ByVal PassWord As String) As Boolean
        If HasNativePDF() Then
            SetPassword = m_NativePDF.SetPassword(PassWord)
        Else
            SetPassword = False
        End If
    End Function

    ''' <summary>
    ''' Maps each public PdfRight member to the internal enum one case at a time, so a new right
    ''' needs its own Case; an unlisted value leaves the result at its default False while m_Stat is
    ''' already OK. With no document the status is PdfGenericError rather than GenericError.
    ''' </summary>
    Public Function GetRight(ByVal Right As PdfRight) As Boolean
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = GdPictureStatus.OK
                Select Case Right
                    Case PdfRight.PdfRightCanAddNotes
                        GetRight = m_NativePDF.GetRight(Internal.PDF.PdfRight.PdfRightCanAddNotes)
                    Case PdfRight.PdfRightCanAssemble
                        GetRight = m_NativePDF.GetRight(Internal.PDF.PdfRight.PdfRightCanAssemble)
                    Case PdfRight.PdfRightCanCopy
                        GetRight = m_NativePDF.GetRight(Internal.PDF.PdfRight.PdfRightCanCopy)
                    Case PdfRight.PdfRightCanCopyAccess
                        GetRight = m_NativePDF.GetRight(Internal.PDF.PdfRight.PdfRightCanCopyAccess)
                    Case PdfRight.PdfRightCanFillFields
                        GetRight = m_NativePDF.GetRight(Internal.PDF.PdfRight.PdfRightCanFillFields)
                    Case PdfRight.PdfRightCanModify
                        GetRight = m_NativePDF.GetRight(Internal.PDF.PdfRight.PdfRightCanModify)
                    Case PdfRight.PdfRightCanPrint
                        GetRight = m_NativePDF.GetRight(Internal.PDF.PdfRight.PdfRightCanPrint)
                    Case PdfRight.PdfRightCanPrintFull
                        GetRight = m_NativePDF.GetRight(Internal.PDF.PdfRight.PdfRightCanPrintFull)
                    Case PdfRight.PdfRightCanView
                        GetRight = m_NativePDF.GetRight(Internal.PDF.PdfRight.PdfRightCanView)
                End Select
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
                GetRight = False
            End If
        Else
            m_Stat = GdPictureStatus.PdfGenericError
            GetRight = False
        End If
    End Function

    ''' <summary>
    ''' Returns the native IsPDFA value as an Integer, or 0 without a document; m_Stat is not
    ''' touched and no encryption gate applies.
    ''' </summary>
    Public Function GetPDFAConformance() As Integer
        If HasNativePDF() Then
            Return m_NativePDF.IsPDFA()
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Native linearization flag, or False without a document; m_Stat is unchanged.
    ''' </summary>
    Public Function IsLinearized() As Boolean
        If HasNativePDF() Then
            IsLinearized = m_NativePDF.IsLinearized()
        Else
            IsLinearized = False
        End If
    End Function

    ''' <summary>
    ''' The information getters pass a fixed index to GetDescription, and the matching setters pass
    ''' the same index to SetInfo (author 1, title 2, subject 3, keywords 4, creator 5, producer 6),
    ''' so both sides must change together. m_Stat is not written on success and still holds the
    ''' previous call's status; "" is returned on failure.
    ''' </summary>
    Public Function GetAuthor() As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                GetAuthor = m_NativePDF.GetDescription(1)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
                GetAuthor = ""
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
            GetAuthor = ""
        End If
    End Function

    ''' <summary>
    ''' Index 2, the same value SetTitle passes to SetInfo.
    ''' </summary>
    Public Function GetTitle() As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                GetTitle = m_NativePDF.GetDescription(2)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
                GetTitle = ""
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
            GetTitle = ""
        End If
    End Function

    ''' <summary>
    ''' Index 3, matching SetSubject.
    ''' </summary>
    Public Function GetSubject() As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                GetSubject = m_NativePDF.GetDescription(3)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
                GetSubject = ""
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
            GetSubject = ""
        End If
    End Function

    ''' <summary>
    ''' Index 4, matching SetKeyWords.
    ''' </summary>
    Public Function GetKeywords() As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                GetKeywords = m_NativePDF.GetDescription(4)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
                GetKeywords = ""
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
            GetKeywords = ""
        End If
    End Function

    ''' <summary>
    ''' Index 5, matching SetCreator.
    ''' </summary>
    Public Function GetCreator() As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                GetCreator = m_NativePDF.GetDescription(5)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
                GetCreator = ""
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
            GetCreator = ""
        End If
    End Function

    ''' <summary>
    ''' Index 6, matching SetProducer.
    ''' </summary>
    Public Function GetProducer() As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                GetProducer = m_NativePDF.GetDescription(6)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
                GetProducer = ""
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
            GetProducer = ""
        End If
    End Function

    ''' <summary>
    ''' Index 7; the value is returned as the native string, with no date parsing.
    ''' </summary>
    Public Function GetCreationDate() As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                GetCreationDate = m_NativePDF.GetDescription(7)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
                GetCreationDate = ""
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
            GetCreationDate = ""
        End If
    End Function

    ''' <summary>
    ''' Index 8, also returned unparsed.
    ''' </summary>
    Public Function GetModificationDate() As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                GetModificationDate = m_NativePDF.GetDescription(8)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
                GetModificationDate = ""
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
            GetModificationDate = ""
        End If
    End Function

    ''' <summary>
    ''' Index 0; the version goes through the same encryption gate as the information fields.
    ''' </summary>
    Public Function GetVersion() As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                GetVersion = m_NativePDF.GetDescription(0)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
                GetVersion = ""
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
            GetVersion = ""
        End If
    End Function

    ''' <summary>
    ''' Returns the XMP metadata string from the native object, or "" on failure.
    ''' </summary>
    Public Function GetMetadata() As String
        If HasNativePDF() Then
            If CheckEncryption() Then
                GetMetadata = m_NativePDF.GetMetadata()
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
                GetMetadata = ""
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
            GetMetadata = ""
        End If
    End Function

    ''' <summary>
    ''' The information setters are Subs: the result of SetInfo is discarded and m_Stat is written
    ''' only on failure, so a successful call leaves the earlier status in place.
    ''' </summary>
    Public Sub SetTitle(ByVal Title As String)
        If HasNativePDF() Then
            If CheckEncryption() Then
                Call m_NativePDF.SetInfo(Title, 2)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
    End Sub

    ''' <summary>
    ''' Index 1, read back by GetAuthor.
    ''' </summary>
    Public Sub SetAuthor(ByVal Author As String)
        If HasNativePDF() Then
            If CheckEncryption() Then
                Call m_NativePDF.SetInfo(Author, 1)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
    End Sub

    ''' <summary>
    ''' Index 6, read back by GetProducer.
    ''' </summary>
    Public Sub SetProducer(ByVal Producer As String)
        If HasNativePDF() Then
            If CheckEncryption() Then
                Call m_NativePDF.SetInfo(Producer, 6)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
    End Sub

    ''' <summary>
    ''' Index 5, read back by GetCreator.
    ''' </summary>
    Public Sub SetCreator(ByVal Creator As String)
        If HasNativePDF() Then
            If CheckEncryption() Then
                Call m_NativePDF.SetInfo(Creator, 5)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
    End Sub

    ''' <summary>
    ''' Index 3, read back by GetSubject.
    ''' </summary>
    Public Sub SetSubject(ByVal Subject As String)
        If HasNativePDF() Then
            If CheckEncryption() Then
                Call m_NativePDF.SetInfo(Subject, 3)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
    End Sub

    ''' <summary>
    ''' Index 4, read back by GetKeywords.
    ''' </summary>
    Public Sub SetKeyWords(ByVal KeyWords As String)
        If HasNativePDF() Then
            If CheckEncryption() Then
                Call m_NativePDF.SetInfo(KeyWords, 4)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
    End Sub

    ''' <summary>
    ''' Replaces the XMP metadata with the given string; no validation is done here, and the native
    ''' status is returned.
    ''' </summary>
    Public Function SetMetadata(ByVal XMP As String) As GdPictureStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SetMetadata(XMP)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If

        SetMetadata = m_Stat

    End Function

    ''' <summary>
    ''' Licence, document and encryption checks run in that order, then the native setter's status
    ''' is returned.
    ''' </summary>
    Public Function SetViewerPreference(ByVal Preference As PdfViewerPreference, ByVal Enable As Boolean) As GdPictureStatus
        If CheckLicensePDF(True, False) = False Then
            m_Stat = GdPictureStatus.InvalidLicense
            SetViewerPreference = m_Stat
            Exit Function
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SetViewerPreference(Preference, Enable)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        SetViewerPreference = m_Stat
    End Function

    ''' <summary>
    ''' v starts False and is returned on every path, so a failure and a disabled preference both
    ''' give False; only m_Stat tells them apart.
    ''' </summary>
    Public Function GetViewerPreference(ByVal Preference As PdfViewerPreference) As Boolean
        If CheckLicensePDF(True, False) = False Then
            m_Stat = GdPictureStatus.InvalidLicense
            GetViewerPreference = False
            Exit Function
        End If
        Dim v As Boolean = False
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.GetViewerPreference(Preference, v)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        GetViewerPreference = v
    End Function

    ''' <summary>
    ''' Same three checks as SetViewerPreference; PageMode is forwarded unchanged.
    ''' </summary>
    Public Function SetViewerPageMode(ByVal PageMode As PdfViewerPageMode) As GdPictureStatus
        If CheckLicensePDF(True, False) = False Then
            m_Stat = GdPictureStatus.InvalidLicense
            SetViewerPageMode = m_Stat
            Exit Function
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SetViewerPageMode(PageMode)
            Else
                m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        SetViewerPageMode = m_Stat
    End Function

End Class
