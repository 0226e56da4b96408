#Region "Imports"

Imports System
Imports System.IO
Imports System.Text
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports TorsaLio.Internal.Tools
Imports TorsaLio.Internal.PDF
Imports TorsaLio.Internal.Stream

#End Region

Partial Public NotInheritable Class GdPicturePDF
    Implements IDisposable

    ''' <summary>
    ''' Most methods call HasNativePDF before using this and report GenericError when it fails.
    ''' </summary>
    Private m_NativePDF As Internal.PDF.CTorreZoPDF
    ''' <summary>
    ''' Makes SaveToFileInc and SaveToStreamInc do a full save instead of an incremental one. It is
    ''' also the second licence-check argument for full saves.
    ''' </summary>
    Private m_ScratchPDF As Boolean
    ''' <summary>
    ''' Last status. Each public method writes it on its failure paths, and callers of
    ''' value-returning methods read it to tell a real 0 or "" from a failure.
    ''' </summary>
    Private m_Stat As TorreZoStatus

#Region "NonTrialMode"

#Region "Viewer preferences"

    Public Function GetViewerPageMode() As PdfViewerPageMode
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            ' On licence failure UseNone is returned explicitly rather than the cast below.
            GetViewerPageMode = PdfViewerPageMode.PdfViewerPageModeUseNone
            Exit Function
        End If
        Dim nativeEnum As Internal.PDF.PdfViewerPageMode
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.GetViewerPageMode(nativeEnum)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        ' On any failure nativeEnum keeps its default value 0, so the cast returns the member
        ' whose value is 0; only m_Stat tells a failure apart from a genuine mode.
        Return CType(nativeEnum, PdfViewerPageMode)
    End Function

    Public Function SetViewerNonFullScreenPageMode(ByVal NonFullScreenPageMode As PdfViewerNonFullScreenPageMode) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SetViewerNonFullScreenPageMode(NonFullScreenPageMode)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    Public Function GetViewerNonFullScreenPageMode() As PdfViewerNonFullScreenPageMode
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return PdfViewerNonFullScreenPageMode.PdfViewerNonFullScreenPageModeUseNone
        End If
        Dim nativeEnum As Internal.PDF.PdfViewerNonFullScreenPageMode
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.GetViewerNonFullScreenPageMode(nativeEnum)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        ' As in GetViewerPageMode, a failure returns the member with value 0; check m_Stat.
        Return CType(nativeEnum, PdfViewerNonFullScreenPageMode)
    End Function

    Public Function SetViewerLayoutMode(ByVal LayoutMode As PdfViewerLayoutMode) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SetViewerLayoutMode(LayoutMode)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function
    Public Function GetViewerLayoutMode() As PdfViewerLayoutMode
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return PdfViewerLayoutMode.PdfViewerLayoutModeSinglePage
        End If
        Dim nativeEnum As Internal.PDF.PdfViewerLayoutMode
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.GetViewerLayoutMode(nativeEnum)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        ' As in GetViewerPageMode, a failure returns the member with value 0; check m_Stat.
        Return CType(nativeEnum, PdfViewerLayoutMode)
    End Function

#End Region

#Region "EmbeddedFiles"

    ''' <summary>
    ''' Adds an embedded file attachment to the document
    ''' <para>This facilitates attaching PDF documents to other PDF documents.</para>
    ''' </summary>
    ''' <param name="FilePath">The full path to the file to be embedded</param>
    ''' <param name="Title">The title of the attachment as stored in the PDF name dictionary. May be the empty string</param>
    ''' <param name="Description">The description of the attachment as stored in the PDF file spec dictionary. May be the empty string</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    Public Function EmbedFile(ByVal FilePath As String, ByVal Title As String, ByVal Description As String) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.EmbedFile(FilePath, Title, Description)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Gets the number of embedded file attachments
    ''' </summary>
    ''' <returns>Integer value</returns>
    Public Function GetEmbeddedFileCount() As Integer
        ' Unlike EmbedFile, the attachment readers do no licence check. A failure returns 0 here,
        ' with the reason in m_Stat.
        Dim intRes As Integer = 0
        If HasNativePDF() Then
            ' The trailing underscore joins the Else to this single-line If. Without it the Else
            ' has no block If and the code does not compile.
            If CheckEncryption() Then m_Stat = m_NativePDF.GetEmbeddedFileCount(intRes) _
            Else m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return intRes
    End Function

    ''' <summary>
    ''' Gets the size of an embedded file
    ''' </summary>
    ''' <param name="FileIdx">The index of the embedded file</param>
    ''' <returns>Integer value</returns>
    Public Function GetEmbeddedFileSize(ByVal FileIdx As Integer) As Integer
        ' Returns 0 on failure, which looks the same as an empty attachment unless m_Stat is
        ' checked.
        Dim intRes As Integer = 0
        If HasNativePDF() Then
            If CheckEncryption() Then m_Stat = m_NativePDF.GetEmbeddedFileSize(FileIdx, intRes) _
            Else m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return intRes
    End Function

    ''' <summary>
    ''' Gets the name of an embedded file
    ''' </summary>
    ''' <param name="FileIdx">The index of the embedded file</param>
    ''' <returns>String value</returns>
    Public Function GetEmbeddedFileName(ByVal FileIdx As Integer) As String
        ' Returns "" on failure; check m_Stat to tell a failure from an empty name.
        Dim strRes As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then m_Stat = m_NativePDF.GetEmbeddedFileName(FileIdx, strRes) _
            Else m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return strRes
    End Function

    ''' <summary>
    ''' Gets the title of an embedded file
    ''' </summary>
    ''' <param name="FileIdx">The index of the embedded file</param>
    ''' <returns>String value</returns>
    Public Function GetEmbeddedFileTitle(ByVal FileIdx As Integer) As String
        Dim strRes As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then m_Stat = m_NativePDF.GetEmbeddedFileTitle(FileIdx, strRes) _
            Else m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return strRes
    End Function

    ''' <summary>
    ''' Gets the description of an embedded file
    ''' </summary>
    ''' <param name="FileIdx">The index of the embedded file</param>
    ''' <returns>String value</returns>
    Public Function GetEmbeddedFileDescription(ByVal FileIdx As Integer) As String
        Dim strRes As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then m_Stat = m_NativePDF.GetEmbeddedFileDescription(FileIdx, strRes) _
            Else m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return strRes
    End Function

    ''' <summary>
    ''' Gets the creation date of an embedded file
    ''' </summary>
    ''' <param name="FileIdx">The index of the embedded file</param>
    ''' <returns>String value</returns>
    Public Function GetEmbeddedFileCreationDate(ByVal FileIdx As Integer) As String
        ' The date is returned as the native string and not parsed into a Date; "" on failure.
        Dim dtmRes As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then m_Stat = m_NativePDF.GetEmbeddedFileCreationDate(FileIdx, dtmRes) _
            Else m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return dtmRes
    End Function

    ''' <summary>
    ''' Gets the modification date of an embedded file
    ''' </summary>
    ''' <param name="FileIdx">The index of the embedded file</param>
    ''' <returns>String value</returns>
    Public Function GetEmbeddedFileModificationDate(ByVal FileIdx As Integer) As String
        Dim dtmRes As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then m_Stat = m_NativePDF.GetEmbeddedFileModDate(FileIdx, dtmRes) _
            Else m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return dtmRes
    End Function

    ''' <summary>
    ''' Extracts an embedded file, avaible as a byte array
    ''' </summary>
    ''' <param name="FileIdx">The index of the embedded file</param>
    ''' <param name="Data">The byte array passed by reference</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    Public Function ExtractEmbeddedFile(ByVal FileIdx As Integer, ByRef Data() As Byte) As TorreZoStatus
        Dim strRes As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' Data is filled only by this native call; on the failure branches it is left as
                ' the caller passed it.
                m_Stat = m_NativePDF.ExtractEmbeddedFile(FileIdx, Data)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Deletes an embedded file
    ''' </summary>
    ''' <param name="FileIdx">The index of the embedded file</param>
    ''' <param name="Data">The byte array passed by reference</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    Public Function DeleteEmbeddedFile(ByVal FileIdx As Integer, ByRef Data() As Byte) As TorreZoStatus
        Dim strRes As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.DeleteEmbeddedFile(FileIdx)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

#End Region

#Region "save"

    ''' <summary>Save the active document to a file (note : this method closes the document)</summary>
    ''' <param name="FilePath">Specify the filename of the PDF document</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <seealso cref="CloseDocument"/>
    ''' <seealso cref="SaveToFileInc"/>
    ''' <seealso cref="SaveToStream"/>
    Public Overloads Function SaveToFile(ByVal FilePath As String) As TorreZoStatus
        Return SaveToFile(FilePath, False)
    End Function

    ''' <summary>Save the active document to a file (note : this method closes the document) with optional content compression</summary>
    ''' <param name="FilePath">Specify the filename of the PDF document</param>
    ''' <param name="PackDocument">Specify a boolean. set it to true to compress the document objects, or false to save the document objects in clear text</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <seealso cref="CloseDocument"/>
    ''' <seealso cref="EnableCompression"/>
    ''' <seealso cref="SaveToFileInc"/>
    ''' <seealso cref="SaveToStream"/>
    Public Overloads Function SaveToFile(ByVal FilePath As String, ByVal PackDocument As Boolean) As TorreZoStatus
        If Not CheckLicensePDF(True, m_ScratchPDF) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        ' The licence is checked here, and the internal call does no further check. The scratch
        ' flag is the check's second argument, where SaveToFileInc passes False.
        Return SaveToFile_Internal(FilePath, PackDocument, False)
    End Function

    ''' <summary>Save the active document to a file (note : this method closes the document) with optional content compression</summary>
    ''' <param name="FilePath">Specify the filename of the PDF document</param>
    ''' <param name="PackDocument">Specify a boolean. set it to true to compress the document objects, or false to save the document objects in clear text</param>
    ''' <param name="Linearize">Specify a boolean. Set it to true linearize the document, which makes it available for web access much faster</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <seealso cref="CloseDocument"/>
    ''' <seealso cref="EnableCompression"/>
    ''' <seealso cref="SaveToFileInc"/>
    ''' <seealso cref="SaveToStream"/>
    Public Overloads Function SaveToFile(ByVal FilePath As String, ByVal PackDocument As Boolean, ByVal Linearize As Boolean) As TorreZoStatus
        If Not CheckLicensePDF(True, m_ScratchPDF) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        Return SaveToFile_Internal(FilePath, PackDocument, Linearize)
    End Function

    ''' <summary>Save the active document to a file (note : this method closes the document) with optional content encryption</summary>
    ''' <param name="FilePath">Specify the filename of the PDF document</param>
    ''' <param name="EncryptionScheme">Specify a PdfEncription constant</param>
    ''' <param name="UserPass">The user password. Pass "" if no user password is used.</param>
    ''' <param name="OwnerPass">The owner password.</param>
    ''' <param name="CanPrint">Set the print permission</param>
    ''' <param name="CanCopy">Set the text/objects copy permissions</param>
    ''' <param name="CanModify">Set the modify permission</param>
    ''' <param name="CanAddNotes">Set the add notes permission</param>
    ''' <param name="CanFillFields">Set the fill Form permission</param>
    ''' <param name="CanCopyAccess">Set the Accesibility permission</param>
    ''' <param name="CanAssemble">Set the Assemble permission</param>
    ''' <param name="CanPrintFull">Set the Printfull (printing is not restricted) permissions</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <seealso cref="CloseDocument"/>
    ''' <seealso cref="SaveToFileInc"/>
    ''' <seealso cref="SaveToStream"/>
    Public Overloads Function SaveToFile(ByVal FilePath As String, ByVal EncryptionScheme As PdfEncryption, ByVal UserPass As String, ByVal OwnerPass As String, ByVal CanPrint As Boolean, ByVal CanCopy As Boolean, ByVal CanModify As Boolean, ByVal CanAddNotes As Boolean, ByVal CanFillFields As Boolean, ByVal CanCopyAccess As Boolean, ByVal CanAssemble As Boolean, ByVal CanPrintFull As Boolean) As TorreZoStatus
        ' True is check_license and False is Linearize, so encrypted saves through this public
        ' overload are licence-checked inside and never linearized.
        Return SaveToFile_Internal(FilePath, EncryptionScheme, UserPass, OwnerPass, CanPrint, CanCopy, CanModify, CanAddNotes, CanFillFields, CanCopyAccess, CanAssemble, CanPrintFull, True, False)
    End Function

    Friend Function SaveToFile_Internal(ByVal FilePath As String, ByVal EncryptionScheme As PdfEncryption, ByVal UserPass As String, ByVal OwnerPass As String, ByVal CanPrint As Boolean, ByVal CanCopy As Boolean, ByVal CanModify As Boolean, ByVal CanAddNotes As Boolean, ByVal CanFillFields As Boolean, ByVal CanCopyAccess As Boolean, ByVal CanAssemble As Boolean, ByVal CanPrintFull As Boolean, ByVal check_license As Boolean, ByVal Linearize As Boolean) As TorreZoStatus
        If check_license Then
            If Not CheckLicensePDF(True, m_ScratchPDF) Then
                m_Stat = TorreZoStatus.InvalidLicense
                Return m_Stat
            End If
        End If
        If Not HasNativePDF() Then
            m_Stat = TorreZoStatus.GenericError
            Return m_Stat
        End If
        ' Encryption is set for this single save. The save runs with PackDocument False, so this
        ' path never packs an encrypted file; Linearize is passed through unchanged.
        m_Stat = m_NativePDF.SetEncryption(EncryptionScheme, UserPass, OwnerPass, CanPrint, CanCopy, CanModify, CanAddNotes, CanFillFields, CanCopyAccess, CanAssemble, CanPrintFull)
        If m_Stat = TorreZoStatus.OK Then
            m_Stat = SaveToFile_Internal(FilePath, False, Linearize)
            ' Removed whatever the save returned, so the encryption settings never carry over to a
            ' later save on this object.
            m_NativePDF.DelEncryption()
        End If
        Return m_Stat
    End Function

    Friend Function SaveToFile_Internal(ByVal FilePath As String, ByVal PackDocument As Boolean, ByVal Linearize As Boolean) As TorreZoStatus
        If HasNativePDF() Then
            ' PutDemoMark runs right before every native save, whether full or incremental, to a
            ' file or to a stream, so whatever it adds is part of each written output.
            PutDemoMark()
            m_Stat = m_NativePDF.SaveToFile(FilePath, PackDocument, Linearize)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Save the active document incrementally to an opened document. Note: As the "to-be-saved" document is previously opened using LoadFromStream or LoadFromFile function, this function does not implements any compression size or linearization.</summary>
    ''' <param name="FilePath">The path to the file to be open for update</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <remarks>
    ''' the modification made to the active document objects is applied to the PDF document objects in input. The differences from a <paramref name="SaveToFile"/> call are
    ''' 1-The <paramref name="FilePath"/> must be the same as the one which is used by the LoadFromFile method
    ''' 2-The digital signature's <paramref name="SaveToFile"/> calls must be substituted by a <paramref name="SignAndCLoseToFile"/> 
    ''' method call, the <paramref name="SignAndCLoseToFile"/> uses the structure of the currently opened PDF to create and append an ExtGState object
    ''' </remarks>
    ''' <seealso cref="DigiSign"/>
    Public Function SaveToFileInc(ByVal FilePath As String) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If m_ScratchPDF Then
            ' A scratch document is written by a full save without packing or linearizing.
            ' SaveToFile_Internal does no licence check of its own, so the check above, with False
            ' as its second argument, is the only one on this path.
            Return SaveToFile_Internal(FilePath, False, False)
        Else
            Return SaveToFileInc_Internal(FilePath)
        End If
    End Function

    Friend Function SaveToFileInc_Internal(ByVal FilePath As String) As TorreZoStatus
        If HasNativePDF() Then
            PutDemoMark()
            m_Stat = m_NativePDF.SaveIncToFile(FilePath)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    Friend Function SaveToStreamInc_Internal(ByVal Stream As IO.Stream) As TorreZoStatus
        If HasNativePDF() Then
            PutDemoMark()
            m_Stat = m_NativePDF.SaveIncToStream(Stream)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Save the active document incrementally to a stream (note: the stream must contain a complete PDF document). Note: As the "to-be-saved" document is previously opened using LoadFromStream or LoadFromFile function, this function does not implements any compression size or linearization.</summary>
    ''' <param name="Stream">Specify a valid Stream (opened for reading only) to receive the complete PDF document</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <remarks>
    ''' the modification made to the active document objects is applied to the PDF document objects in input. The differences from a <paramref name="SaveToStream"/> call are
    ''' 1-The <paramref name="Stream"/> must be the same as the one which is used by the LoadFromStream method
    ''' 2-The digital signature's <paramref name="SaveToStream"/> calls must be substituted by a <paramref name="SignAndCLoseToStream"/> 
    ''' method call, the <paramref name="SignAndCLoseToStream"/> uses the structure of the currently opened PDF to create and append an ExtGState object
    ''' </remarks>
    ''' <seealso cref="DigiSign"/>
    Public Function SaveToStreamInc(ByVal Stream As IO.Stream) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If m_ScratchPDF Then
            ' A scratch document gets a full, unencrypted, unpacked stream save instead of an
            ' incremental one. The final False skips a second licence check, so the check above,
            ' with False as its second argument, is the only one on this path.
            Return SaveToStream_Internal(Stream, PdfEncryption.PdfEncryptionNone, "", "", False, False, False, False, False, False, False, False, False)
        Else
            Return SaveToStreamInc_Internal(Stream)
        End If
    End Function

    ''' <summary>Save the active document to a stream (note : this method closes the document)</summary>
    ''' <param name="Stream">Specify a valid Stream (opened for reading only) to receive the complete PDF document</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <seealso cref="CloseDocument"/>
    ''' <seealso cref="SaveToFile"/>
    ''' <seealso cref="SaveToFileInc"/>
    Public Overloads Function SaveToStream(ByVal Stream As IO.Stream) As TorreZoStatus
        Return SaveToStream(Stream, False)
    End Function

    ''' <summary>Save the active document to a stream with optional content compression (note : this method closes the document)</summary>
    ''' <param name="Stream">Specify a valid Stream (opened for reading only) to receive the complete PDF document</param>
    ''' <param name="PackDocument">Specify a boolean. set it to true to compress the document objects, or false to save the document objects in clear text</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <seealso cref="CloseDocument"/>
    ''' <seealso cref="EnableCompression"/>
    ''' <seealso cref="SaveToFile"/>
    ''' <seealso cref="SaveToFileInc"/>
    Public Overloads Function SaveToStream(ByVal Stream As IO.Stream, ByVal PackDocument As Boolean) As TorreZoStatus
        ' True here is the checkLicense flag of the private overload, so the licence is checked
        ' once, with m_ScratchPDF as its second argument.
        Return SaveToStream_Internal(Stream, PackDocument, True)
    End Function

    ''' <summary>Save the active document to a stream with optional content encryption (note : this method closes the document)</summary>
    ''' <param name="Stream">Specify a valid Stream (opened for reading only) to receive the complete PDF document</param>
    ''' <param name="EncryptionScheme">Specify a PdfEncription constant</param>
    ''' <param name="UserPass">The user password. Pass "" if no user password is used.</param>
    ''' <param name="OwnerPass">The owner password.</param>
    ''' <param name="CanPrint">Set the print permission</param>
    ''' <param name="CanCopy">Set the text/objects copy permission</param>
    ''' <param name="CanModify">Set the modify permission</param>
    ''' <param name="CanAddNotes">Set the add notes permission</param>
    ''' <param name="CanFillFields">Set the fill Form permission</param>
    ''' <param name="CanCopyAccess">Set the Accesibility permission</param>
    ''' <param name="CanAssemble">Set the Assemble permission</param>
    ''' <param name="CanPrintFull">Set the Printfull (printing is not restricted) permissions</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <seealso cref="CloseDocument"/>
    ''' <seealso cref="EnableCompression"/>
    ''' <seealso cref="SaveToFile"/>
    ''' <seealso cref="SaveToFileInc"/>
    Public Overloads Function SaveToStream(ByVal Stream As IO.Stream, ByVal EncryptionScheme As PdfEncryption, ByVal UserPass As String, ByVal OwnerPass As String, ByVal CanPrint As Boolean, ByVal CanCopy As Boolean, ByVal CanModify As Boolean, ByVal CanAddNotes As Boolean, ByVal CanFillFields As Boolean, ByVal CanCopyAccess As Boolean, ByVal CanAssemble As Boolean, ByVal CanPrintFull As Boolean) As TorreZoStatus
        Return SaveToStream_Internal(Stream, EncryptionScheme, UserPass, OwnerPass, CanPrint, CanCopy, CanModify, CanAddNotes, CanFillFields, CanCopyAccess, CanAssemble, CanPrintFull, True)
    End Function

    Friend Function SaveToStream_Internal(ByVal Stream As IO.Stream, ByVal EncryptionScheme As PdfEncryption, ByVal UserPass As String, ByVal OwnerPass As String, ByVal CanPrint As Boolean, ByVal CanCopy As Boolean, ByVal CanModify As Boolean, ByVal CanAddNotes As Boolean, ByVal CanFillFields As Boolean, ByVal CanCopyAccess As Boolean, ByVal CanAssemble As Boolean, ByVal CanPrintFull As Boolean, ByVal check_license As Boolean) As TorreZoStatus
        If check_license Then
            If Not CheckLicensePDF(True, m_ScratchPDF) Then
                m_Stat = TorreZoStatus.InvalidLicense
                Return m_Stat
            End If
        End If
        If Not HasNativePDF() Then
            m_Stat = TorreZoStatus.GenericError
            Return m_Stat
        End If
        ' Encryption applies to this one save only. If SetEncryption does not return OK, nothing
        ' is written and its status is returned.
        m_Stat = m_NativePDF.SetEncryption(EncryptionScheme, UserPass, OwnerPass, CanPrint, CanCopy, CanModify, CanAddNotes, CanFillFields, CanCopyAccess, CanAssemble, CanPrintFull)
        If m_Stat = TorreZoStatus.OK Then
            m_Stat = SaveToStream_Internal(Stream, False, False)
            ' DelEncryption runs after the save whatever the save returned, so a later save on
            ' this object is unencrypted unless encryption is passed again.
            m_NativePDF.DelEncryption()
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' The third parameter of this overload is checkLicense, not Linearize as in
    ''' SaveToFile_Internal. The native stream save always gets False in the linearize position, so
    ''' stream output is never linearized.
    ''' </summary>
    Private Function SaveToStream_Internal(ByVal Stream As IO.Stream, ByVal PackDocument As Boolean, ByVal checkLicense As Boolean) As TorreZoStatus
        If checkLicense Then
            If Not CheckLicensePDF(True, m_ScratchPDF) Then
                m_Stat = TorreZoStatus.InvalidLicense
                Return m_Stat
            End If
        End If
        If HasNativePDF() Then
            PutDemoMark()
            m_Stat = m_NativePDF.SaveToStream(Stream, PackDocument, False)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Enable or disable the compression of PDF objects when saved to file or stream.</summary>
    ''' <param name="Compress">Set it to true to enable compression, set it to false to disable compression</param>
    Public Sub EnableCompression(ByVal Compress As Boolean)
        If HasNativePDF() Then
            ' True selects the best-compression option and False turns compression off; no
            ' intermediate level can be chosen here.
            If Compress Then m_NativePDF.SetCompressionMode(Internal.PDF.PdfCompressionOption.PdfCompressionBestCompression) _
            Else m_NativePDF.SetCompressionMode(Internal.PDF.PdfCompressionOption.PdfCompressionNone)
        Else
            ' m_Stat changes only when there is no native document; on success it keeps its
            ' earlier value.
            m_Stat = TorreZoStatus.GenericError
        End If
    End Sub

#End Region

#Region "digital Signature"

    ''' <summary>Sign the PDF file in input with a digital certificate and save to the PDF file in output</summary>
    ''' <param name="DstPDFPath">The path to the PDF file to be saved</param>
    ''' <param name="CerthPath">The path to the certificate file</param>
    ''' <param name="Password">The password of the certificate file</param>
    ''' <param name="Reason">The reason for signing this PDF</param>
    ''' <param name="Location">Specify the location for signing this PDF</param>
    ''' <param name="ContactInfo">Specify contact information</param>
    ''' <param name="SignerName">Specify an optional signer's name</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <remarks>For more info about the PDF signature creation, please refer to the VB.NET sample</remarks>
    Public Function DigiSign(ByVal DstPDFPath As String, ByVal CerthPath As String, ByVal Password As String, ByVal Reason As String, ByVal Location As String, ByVal ContactInfo As String, ByVal SignerName As String) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            ' This also catches a SignerName of Nothing, because VB's = compares Nothing equal to
            ' "", so the native call never gets an empty signer name.
            If SignerName = "" Then SignerName = "TorreZo"
            If CheckEncryption() Then
                ' Same native call as the stamp overloads, but with an all-zero rectangle, no
                ' image resource, no text, and False for both trailing flags.
                m_Stat = m_NativePDF.SignAndCLoseToFile(DstPDFPath, CerthPath, Password, SignerName, Reason, Location, ContactInfo, 0, 0, 0, 0, "", "", False, False)
                ' As in the stamp overloads, the document is closed only when the status is OK.
                If m_Stat = TorreZoStatus.OK Then CloseDocument()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Sign the PDF file in input with a digital certificate and stamp the document with a digital signature mark.</summary>
    ''' <param name="DstPDFPath">The path to the PDF file to be saved</param>
    ''' <param name="CerthPath">The path to the certificate file</param>
    ''' <param name="Password">The password of the certificate file</param>
    ''' <param name="Reason">The reason for signing this PDF</param>
    ''' <param name="Location">Specify the location for signing this PDF</param>
    ''' <param name="ContactInfo">Specify contact information</param>
    ''' <param name="SignerName">Specify an optional signer's name</param>
    ''' <param name="ImageResName">The name of the image resource to be used as the background image of the signature mark</param>
    ''' <param name="DstX">The x coordinate of the destination rectangle's upper left corner</param>
    ''' <param name="DstY">The y coordinate of the destination rectangle's upper</param>
    ''' <param name="Width">The width of the destination rectangle</param>
    ''' <param name="Height">The height of the destination rectangle</param>
    ''' <param name="ValidationMark">Set it to true to draw a validation mark or set it to false to draw a digital signature mark</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <remarks>
    ''' For more info about the PDF signature creation, please refer to the VB.NET sample, note : do not skip/delete the 
    ''' SPC (software publishing credential) file resource which must be located in the bin folder in order to visualize and check
    ''' the validity of the certificate's publisher. In case the SPC file is missing or if bundled with a corrupted or invalid 
    ''' certificate, Adobe Acrobat Reader will display a warning message informing the user a problem exists regarding the given
    ''' certificate's validity. 
    ''' </remarks>
    Public Function DigiSignWithStamp(
        ByVal DstPDFPath As String, ByVal CerthPath As String, ByVal Password As String, ByVal Reason As String, ByVal Location As String,
        ByVal ContactInfo As String, ByVal SignerName As String, ByVal ImageResName As String,
        ByVal DstX As Single, ByVal DstY As Single, ByVal Width As Single, ByVal Height As Single,
        ByVal ValidationMark As Boolean) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If SignerName = "" Then SignerName = "TorreZo"
            If CheckEncryption() Then
                ' ShowInformation is always True in this overload; the overload with a Boolean
                ' parameter lets the caller choose.
                m_Stat = m_NativePDF.SignAndCLoseToFile(DstPDFPath, CerthPath, Password, SignerName, Reason, Location, ContactInfo, DstX, DstY, Width, Height, ImageResName, "", True, ValidationMark)
                ' The document is closed only when signing returned OK; on failure it stays open.
                If m_Stat = TorreZoStatus.OK Then CloseDocument()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Sign the PDF file in input with a digital certificate and stamp the document with a digital signature mark.</summary>
    ''' <param name="DstPDFPath">The path to the PDF file to be saved</param>
    ''' <param name="CerthPath">The path to the certificate file</param>
    ''' <param name="Password">The password of the certificate file</param>
    ''' <param name="Reason">The reason for signing this PDF</param>
    ''' <param name="Location">Specify the location for signing this PDF</param>
    ''' <param name="ContactInfo">Specify contact information</param>
    ''' <param name="SignerName">Specify an optional signer's name</param>
    ''' <param name="ImageResName">The name of the image resource to be used as the background image of the signature mark</param>
    ''' <param name="DstX">The x coordinate of the destination rectangle's upper left corner</param>
    ''' <param name="DstY">The y coordinate of the destination rectangle's upper</param>
    ''' <param name="Width">The width of the destination rectangle</param>
    ''' <param name="Height">The height of the destination rectangle</param>
    ''' <param name="ValidationMark">Set it to true to draw a validation mark or set it to false to draw a digital signature mark</param>
    ''' <param name="ShowInformation">specifies if signer information should be written to the signature mark. Please note that this parameter is ignored in case of validation mark.</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <remarks>
    ''' For more info about the PDF signature creation, please refer to the VB.NET sample, note : do not skip/delete the 
    ''' SPC (software publishing credential) file resource which must be located in the bin folder in order to visualize and check
    ''' the validity of the certificate's publisher. In case the SPC file is missing or corrupted or invalid, Adobe Acrobat Reader will 
    ''' display a warning message informing the user about the given
    ''' certificate's issuer validity. 
    ''' </remarks>
    Public Function DigiSignWithStamp(
        ByVal DstPDFPath As String, ByVal CerthPath As String, ByVal Password As String, ByVal Reason As String, ByVal Location As String,
        ByVal ContactInfo As String, ByVal SignerName As String, ByVal ImageResName As String,
        ByVal DstX As Single, ByVal DstY As Single, ByVal Width As Single, ByVal Height As Single,
        ByVal ValidationMark As Boolean, ByVal ShowInformation As Boolean) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If SignerName = "" Then SignerName = "TorreZo"
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SignAndCLoseToFile(DstPDFPath, CerthPath, Password, SignerName, Reason, Location, ContactInfo,
                                                       DstX, DstY, Width, Height, ImageResName, "", ShowInformation, ValidationMark)
                If m_Stat = TorreZoStatus.OK Then CloseDocument()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Sign the PDF file in input with a digital certificate and stamp the document with a digital signature mark.</summary>
    ''' <param name="DstPDFPath">The path to the PDF file to be saved</param>
    ''' <param name="CerthPath">The path to the certificate file</param>
    ''' <param name="Password">The password of the certificate file</param>
    ''' <param name="Reason">The reason for signing this PDF</param>
    ''' <param name="Location">Specify the location for signing this PDF</param>
    ''' <param name="ContactInfo">Specify contact information</param>
    ''' <param name="SignerName">Specify an optional signer's name</param>
    ''' <param name="ImageResName">The name of the image resource to be used as the background image of the signature mark</param>
    ''' <param name="DstX">The x coordinate of the destination rectangle's upper left corner</param>
    ''' <param name="DstY">The y coordinate of the destination rectangle's upper</param>
    ''' <param name="Width">The width of the destination rectangle</param>
    ''' <param name="Height">The height of the destination rectangle</param>
    ''' <param name="ValidationMark">Set it to true to draw a validation mark or set it to false to draw a digital signature mark</param>
    ''' <param name="TextInformation">optional text to write into the signature mark rectangle. Please note that this parameter is ignored in case of validation mark.</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <remarks>
    ''' For more info about the PDF signature creation, please refer to the VB.NET sample, note : do not skip/delete the 
    ''' SPC (software publishing credential) file resource which must be located in the bin folder in order to visualize and check
    ''' the validity of the certificate's publisher. In case the SPC file is missing or corrupted or invalid, Adobe Acrobat Reader will 
    ''' display a warning message informing the user about the given
    ''' certificate's issuer validity. 
    ''' </remarks>
    Public Function DigiSignWithStamp(
        ByVal DstPDFPath As String, ByVal CerthPath As String, ByVal Password As String, ByVal Reason As String, ByVal Location As String,
        ByVal ContactInfo As String, ByVal SignerName As String, ByVal ImageResName As String,
        ByVal DstX As Single, ByVal DstY As Single, ByVal Width As Single, ByVal Height As Single,
        ByVal ValidationMark As Boolean, ByVal TextInformation As String) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If SignerName = "" Then SignerName = "TorreZo"
            If CheckEncryption() Then
                ' Signer text is shown only when TextInformation has at least one character:
                ' Nothing or "" gives False, and "Approved" gives True.
                m_Stat = m_NativePDF.SignAndCLoseToFile(DstPDFPath, CerthPath, Password, SignerName, Reason, Location, ContactInfo,
                                                       DstX, DstY, Width, Height, ImageResName, TextInformation, Not (TextInformation Is Nothing OrElse TextInformation.Length <= 0), ValidationMark)
                If m_Stat = TorreZoStatus.OK Then CloseDocument()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Get the number of digital signatures in the PDF file in input. This is the appropriate method to check the presence of a digital signature inside a PDF file. If the file is not signed, the method returns zero</summary>
    ''' <returns>Integer value</returns>
    Public Function GetSignatureCount() As Integer
        ' Returns 0 on licence failure, the same value as an unsigned document; check m_Stat to
        ' tell them apart.
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return 0
        End If
        Dim lIRet As Integer = 0
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.GetSignatureCount(lIRet)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return lIRet
    End Function

    ''' <summary>Get all the signature properties contained in the PDF file in input</summary>
    ''' <param name="SignatureIdx">Signature index in the document (the first stamp has index number 0)</param>
    ''' <param name="SignatureName">Signature name (Author)</param>
    ''' <param name="SignatureReason">Reason for stamping this PDF document by digital signature (match the "Reason" entry used by the <see cref="DigiSign">DigiSign</see> function)</param>
    ''' <param name="SignatureLocation">Location of stamping (match the "Location" entry used by the <see cref="DigiSign">DigiSign</see> function)</param>
    ''' <param name="SignatureContactInfo">Contact information</param>
    ''' <param name="SignatureDate">The date this signature was applied</param>
    ''' <param name="StampLeft">The x coordinate of the stamp's upper left corner</param>
    ''' <param name="StampTop">The y coordinate of the stamp's upper left corner</param>
    ''' <param name="StampWidth">The width of the stamp rectangle</param>
    ''' <param name="StampHeight">The height of the stamp rectangle</param>
    ''' <param name="StampPage">The one based document page index where the stamp was applied</param>
    ''' <param name="DocumentValid">Specify if the signed document is valid, means that the document did not changed since it was signed</param>
    ''' <param name="CertificateValid">Specify if the certificate's signer is valid at the moment of signature</param>
    ''' <param name="CertificateFriendlyName">Specify the certificate's friendly name</param>
    ''' <param name="CertificateIssuer">name of the person or organization that issued this certificate</param>
    ''' <param name="CertificateNotBefore">A date before which this certificate must not be considered valid</param>
    ''' <param name="CertificateNotAfter">A date after which this certificate must not be considered valid</param>
    ''' <param name="CertificateSubject">name of the person or organization that this certificate was issued to</param>
    ''' <param name="CertificateVersion">Specify the certificate's version</param>
    ''' <param name="SigningTime">Specify the time of the signature creation</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    Public Function GetSignatureProperties(
        ByVal SignatureIdx As Integer, ByRef SignatureName As String, ByRef SignatureReason As String,
        ByRef SignatureLocation As String, ByRef SignatureContactInfo As String, ByRef SignatureDate As String,
        ByRef StampLeft As Single, ByRef StampTop As Single, ByRef StampWidth As Single, ByRef StampHeight As Single,
        ByRef StampPage As Integer, ByRef DocumentValid As Boolean, ByRef CertificateValid As Boolean,
        ByRef CertificateFriendlyName As String, ByRef CertificateIssuer As String, ByRef CertificateNotBefore As Date,
        ByRef CertificateNotAfter As Date, ByRef CertificateSubject As String, ByRef CertificateVersion As Integer,
        ByRef SigningTime As Date) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' sigType is filled by the native call and stays local; this method has no
                ' parameter that returns it.
                Dim sigType As Internal.PDF.SignatureType = Internal.PDF.SignatureType.SignatureTypeUnknown
                ' The native order puts sigType between StampPage and DocumentValid; keep the two
                ' parameter lists aligned when adding fields.
                m_Stat = m_NativePDF.GetSignatureInfos(SignatureIdx, SignatureName, SignatureReason, SignatureLocation,
                                                      SignatureContactInfo, SignatureDate, StampLeft, StampTop, StampWidth, StampHeight, StampPage, sigType,
                                                      DocumentValid, CertificateValid, CertificateFriendlyName, CertificateIssuer,
                                                      CertificateNotBefore, CertificateNotAfter, CertificateSubject, CertificateVersion, SigningTime)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

#End Region

    ''' <summary>Get the number of fonts used by the active document. Method must call before a page editing function to collect the document fonts. Note that the FontIdx match the Nth entry in the FontIdx enumerator.</summary>
    ''' <returns>Integer value</returns>
    Public Function GetFontCount() As Integer
        If HasNativePDF() Then
            ' No licence or encryption check here. Without a native document this returns 0 and
            ' leaves m_Stat unchanged.
            Return m_NativePDF.GetFontsCount()
        Else
            Return 0
        End If
    End Function

    ''' <summary>Get the font basename of an entry in the font index. Note that the FontIdx match the Nth entry in the FontIdx enumerator.</summary>
    ''' <param name="FontIdx">Font index (from zéro to GetFontCount() - 1)</param>
    ''' <returns>String value</returns>
    Public Function GetFontName(ByVal FontIdx As Integer) As String
        If HasNativePDF() Then
            ' FontIdx is zero-based for the caller and shifted by one for the native call, so
            ' FontIdx 0 asks for native entry 1.
            Return m_NativePDF.GetFontName(FontIdx + 1)
        Else
            Return ""
        End If
    End Function

    ''' <summary>Get the font type of an entry in the font index. The returned value is either "Truetype", "Type1" or "Type3". Note that the FontIdx match the Nth entry in the FontIdx enumerator.</summary>
    ''' <param name="FontIdx">Font index (from zéro to GetFontCount() - 1)</param>
    ''' <returns>String value</returns>
    Public Function GetFontType(ByVal FontIdx As Integer) As String
        If HasNativePDF() Then
            Return m_NativePDF.GetFontType(FontIdx)
        Else
            Return ""
        End If
    End Function
    ''' <summary>Get the font encoding of an entry in the font index. The returned value is either "Ansi", "MacOSEncoding", "Symbol", "Identity-H" or "CMAP". Note that the FontIdx match the Nth entry in the FontIdx enumerator.</summary>
    ''' <param name="FontIdx">Font index (from zéro to GetFontCount() - 1)</param>
    ''' <returns>String value</returns>
    Public Function GetFontEncoding(ByVal FontIdx As Integer) As String
        If HasNativePDF() Then
            Return m_NativePDF.GetFontEncoding(FontIdx)
        Else
            Return ""
        End If
    End Function

    ''' <summary>Loads a TrueType font on the active document without CharSet specification, can'be used with the document's tool "Font.Show" and "Font.Strike" function </summary>
    ''' <param name="FontName">Font name (registred by the system)</param>
    ''' <param name="Bold">Specify true for bold</param>
    ''' <param name="Italic">Specify true for italic</param>
    ''' <param name="Embedded">If set to true, the font will be embedded to the document, making it avaible even the system hasn't registred the font while the document is viewed, or saved to PDF/A format</param>
    ''' <returns>String handle or Nothing if it fails</returns>
    Public Function AddTrueTypeFont(ByVal FontName As String, ByVal Bold As Boolean, ByVal Italic As Boolean, ByVal Embedded As Boolean) As String
        ' The licence check's second argument is Not Embedded, where the other font loaders pass
        ' False, so its value depends on whether the font is embedded.
        If Not CheckLicensePDF(True, Not Embedded) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return ""
        End If
        Dim strRes As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' The charset is fixed to ANSI here; AddTrueTypeFontU takes the charset as a
                ' parameter.
                strRes = m_NativePDF.AddTrueTypeFontA(FontName, Bold, Italic, Embedded, Internal.PDF.FontCharSet.ANSI_CHARSET)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        ' Returns "" on any failure. On success m_Stat is not written and keeps its previous
        ' value.
        Return strRes
    End Function

    ''' <summary>Loads a TrueType or Open Type font on the active document, the font is returned back as a string handle, and checked. Note that only the first font found will be embedded.</summary>
    ''' <param name="FontName">Font name (registred by the system)</param>
    ''' <param name="CharSet">Specify a CharSet constant. that will be applied to the encoding dictionnary</param>
    ''' <param name="Bold">Specify true for bold</param>
    ''' <param name="Italic">Specify true for italic</param>
    ''' <returns>String handle or Nothing if it fails</returns>
    ''' <remarks>This function CapStones the "Add type 3 font by name" and allow embedding for Open Type font</remarks>
    Public Function AddTrueTypeFontU(ByVal FontName As String, ByVal CharSet As FontCharSet, ByVal Bold As Boolean, ByVal Italic As Boolean) As String
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return ""
        End If
        Dim strRes As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                strRes = m_NativePDF.AddType3FontFromNameU(FontName, CharSet, Bold, Italic, False, False, True, False, False)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return strRes
    End Function

    ''' <summary>Loads a TrueType font (.ttf) on the active document without CharSet specification, can be used with the document's tool "Font.Show" and "Font.Strike" function</summary>
    ''' <param name="FilePath">Font file path</param>
    ''' <param name="Bold">Specify true for bold</param>
    ''' <param name="Italic">Specify true for italic</param>
    ''' <param name="Embedded">If set to true, the font will be embedded to the document, making it avaible even the system hasn't registred the font while the document is viewed, or saved to PDF/A format</param>
    ''' <returns>String handle or Nothing if it fails</returns>
    Public Function AddTrueTypeFontFromFile(ByVal FilePath As String, ByVal Bold As Boolean, ByVal Italic As Boolean, ByVal Embedded As Boolean) As String
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return ""
        End If
        Dim strRes As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                strRes = m_NativePDF.AddTrueTypeFontFileA(FilePath, Bold, Italic, Embedded, Internal.PDF.FontCharSet.ANSI_CHARSET)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return strRes
    End Function

    ''' <summary>Loads a font from a file on the active document with a CharSet specification, can be used with the document's tool "Font.Show" and "Font.Strike" function</summary>
    ''' <param name="FilePath">Font file path</param>
    ''' <param name="FontName">Font name ("Default" will use the font native name)</param>
    ''' <param name="CharSet">Specify a CharSet constant. that will be applied to the encoding dictionnary</param>
    ''' <param name="Bold">Specify true for bold</param>
    ''' <param name="Italic">Specify true for italic</param>
    ''' <returns>String handle or Nothing if it fails</returns>
    Public Function AddFontFromFileU(ByVal FilePath As String, ByVal FontName As String, ByVal CharSet As FontCharSet, ByVal Bold As Boolean, ByVal Italic As Boolean) As String
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return ""
        End If
        Dim strRes As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                strRes = m_NativePDF.AddType3FontFromFileU(FilePath, FontName, CharSet, Bold, Italic, False, False, True, False, False)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return strRes
    End Function

    ''' <summary>Adds an "a priori" defined font on the active document,. On the contrary to the truetype font, the standard font may be used without worrying about checking the font availability</summary>
    ''' <param name="StdFont">Specify a <see cref="PdfStandardFont">PdfStandardFont</see> constant.</param>
    ''' <returns>String handle or Nothing if it fails</returns>
    Public Function AddStandardFont(ByVal StdFont As PdfStandardFont) As String
        ' No licence check, unlike the other font loaders.
        Dim strRes As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                strRes = m_NativePDF.AddStandardFont(StdFont)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return strRes
    End Function
#Region "Pages tools"

    ''' <summary>Clears the active page content from the copy of the current page.</summary>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <remarks>this function completely cleans the page content and removes all the images inside the page. For more info about the use and examples of PDF document tools, have a look to the document manual</remarks>
    Public Function ClearPageContent() As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' The native call returns a Boolean that is mapped to OK or GenericError, so no
                ' finer failure reason reaches the caller.
                If m_NativePDF.ClearPageContent() Then m_Stat = TorreZoStatus.OK _
                Else m_Stat = TorreZoStatus.GenericError
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Create a blank page by setting its Width and Height in points and enter "Draw" status. The page is added at the end of document.</summary>
    ''' <param name="PageWidth">PageWidth, in points (1/72")</param>
    ''' <param name="PageHeight">PageHeight, in points (1/72")</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    Public Function NewPage(ByVal PageWidth As Single, ByVal PageHeight As Single) As TorreZoStatus
        ' NewPage, ResizePage, ScalePage and DeletePage skip the licence check that InsertPage,
        ' ClonePage and DuplicatePage perform.
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.NewPage(PageWidth, PageHeight)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Resizes the active page and add its content inside a canvas of <paramref name="NewPageWidth"/> by  <paramref name="NewPageHeight"/></summary>
    ''' <param name="NewPageWidth">NewPageWidth, in points (1/72")</param>
    ''' <param name="NewPageHeight">NewPageHeight, in points (1/72")</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    Public Function ResizePage(ByVal NewPageWidth As Single, ByVal NewPageHeight As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.ResizePage(NewPageWidth, NewPageHeight)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Resizes the active page by its scale and adjust its content.</summary>
    ''' <param name="ScaleX">X factor for page scaling</param>
    ''' <param name="ScaleY">Y factor for page scaling</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    Public Function ScalePage(ByVal ScaleX As Single, ByVal ScaleY As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.ScalePage(ScaleX, ScaleY)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Insert a blank page by setting its Width and Height in points and enter "Draw" status. The page is inserted before the existing one having the <paramref name="PageNo"/> index.</summary>
    ''' <param name="PageWidth">PageWidth, in points (1/72")</param>
    ''' <param name="PageHeight">PageHeight, in points (1/72")</param>
    ''' <param name="PageNo">Valid page number. The new page is inserted before the <paramref name="PageNo"></paramref> page. The existing page indexes from the <paramref name="PageNo"/> are incremented by 1 </param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <remarks>Note that the function collects the document objects to allow resources check</remarks>
    Public Function InsertPage(ByVal PageWidth As Single, ByVal PageHeight As Single, ByVal PageNo As Integer) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.NewPageAt(PageWidth, PageHeight, PageNo)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Clone a page and enter the new page "Draw" status. The new page is inserted before the existing page.</summary>
    ''' <param name="PageNo">Valid page number to copy</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <remarks>Note that the function collects the document objects to allow resources check and can be decreasing the performance on large document. For performance reasons, it is advised to use the version which specifies the source PDF objects</remarks>
    ''' <seealso cref="ClonePage(ByVal FromPDF As PDF, ByVal PageNo As Integer)">ClonePage(FromPDF As PDF, PageNo As Integer)</seealso>
    Public Function ClonePage(ByVal PageNo As Integer) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' Source and destination are the same native document, so the page is copied
                ' within this document.
                m_Stat = m_NativePDF.ClonePage(m_NativePDF, PageNo)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Duplicates the active page</summary>
    ''' <param name="Count">Valid number of time the active page is duplicated. The new pages are inserted before the active page. The existing page indexes from the active page indexes are incremented by the <paramref name="Count"/> value </param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    Public Function DuplicatePage(ByVal Count As Integer) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.DuplicatePage(Count)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Clone a page from another PDF object and enter the new page "Draw" status. The new page is inserted before the existing page.</summary>
    ''' <param name="FromPDF">The source PDF object where to collect the page</param>
    ''' <param name="PageNo">Valid page number to copy from the source PDF to the active PDF document. The new page is inserted before the active page.</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    ''' <remarks>It is adviced to use this version in order to copy pages between PDF objects</remarks>
    ''' <seealso cref="ClonePage(ByVal PageNo As Integer)">ClonePage(PageNo As Integer)</seealso>
    Public Function ClonePage(ByVal FromPDF As TorreZoPDF, ByVal PageNo As Integer) As TorreZoStatus
        If Not CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        ' AndAlso reads FromPDF only when this document has a native PDF, and FromPDF must not be
        ' Nothing at that point. Both documents must pass CheckEncryption, and a failure in either
        ' gives the same status.
        If HasNativePDF() AndAlso FromPDF.HasNativePDF() Then
            If CheckEncryption() AndAlso FromPDF.CheckEncryption() Then
                m_Stat = m_NativePDF.ClonePage(FromPDF.GetNativePDF, PageNo)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Delete a page from the active document.</summary>
    ''' <param name="PageNo">Delete the page from the active document. Be carefull, you cannot delete the last page of the document.</param>
    ''' <returns>TorreZo.TorreZoStatus enumeration</returns>
    Public Function DeletePage(ByVal PageNo As Integer) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.DeletePage(PageNo)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

#End Region

#End Region

End Class
