Imports TorreZo.Interop.Common
Imports System.IO
Imports TorreZo.GdPdfPlug
Imports TorreZo.GdPdfPlug.Runtime.InteropServices

Namespace Interop.Pdf


    ''' <summary>
    ''' Represents a GdPicture Pdf Server allowing the analysis of an existing PDF file.
    ''' </summary>
    Public Class PdfServer
        Inherits ComObject(Of GdPdfPlug.Server)

        ''' <summary>
        ''' Private so that every instance gets its native server from one of the factory calls
        ''' below.
        ''' </summary>
        Private Sub New(ByVal server As Server)
            MyBase.New(server)
        End Sub

        ''' <summary>
        ''' Create a new instance of the class leveraging the COM version of GdPicturePDF 
        ''' </summary>
        ''' <returns>A new instance of the PDF Server</returns>
        ''' <exception cref="COMException">Thrown when trying to access functionalities not available with the current license or on an unsupported platform</exception>
        Public Shared Function CreateComInstance() As PdfServer
            ' The COM factory is the only path here that can raise COMException for an unsupported
            ' platform or licence.
            Return New PdfServer(Factory.CreateComPdfServerObject())
        End Function

        ''' <summary>
        ''' Create a new instance of the class leveraging the .Net version of GdPicturePDF 
        ''' </summary>
        ''' <returns>A new instance of the PDF Server</returns>
        ''' <exception cref="NotLicensedException">Thrown when trying to access functionalities not available with the current license</exception>
        Public Shared Function CreateDllInstance() As PdfServer
            Return New PdfServer(Factory.CreateDllPdfServerObject())
        End Function

        ''' <summary>
        ''' Create a new instance of the class leveraging the Dll version of GdPicturePDF 
        ''' </summary>
        ''' <exception cref="NotLicensedException">Thrown when trying to access functionalities not available with the current license</exception>
        Public Sub New()
            ' Builds the same kind of native server as CreateDllInstance, so both give an
            ' identical wrapper.
            Me.New(Factory.CreateDllPdfServerObject())
        End Sub

        ''' <summary>
        ''' Unlocks the rights to use the GdPicture Library.
        ''' </summary>
        ''' <param name="registrationKey">A valid registration key as a string</param>
        Public Sub Unlock(ByVal registrationKey As String)
            ' The key goes to the engine unchanged, and no result is checked here.
            NativeObject.Unlock(registrationKey)
        End Sub

        ''' <summary>
        ''' Load an existing Pdf document from a stream.
        ''' </summary>
        ''' <param name="stream">A <see cref="System.IO.Stream" /> that contains a valid Pdf Document</param>
        ''' <param name="password">A string containing the optional password required to load a ciphered Pdf document</param>
        ''' <returns>A valid instance of <see cref="PdfDocument"/></returns>
        Public Function Load(ByVal stream As Stream, ByVal password As String) As PdfDocument
            ' The adapter lives only for this call. Using disposes it when Load returns or throws,
            ' so the returned document outlives it.
            Using streamAdapter As New IStreamAdapter(stream)
                Return New PdfDocument(NativeObject.Load(streamAdapter, password))
            End Using
        End Function

        ''' <summary>Load an existing Pdf document from a filename.</summary>
        ''' <param name="filename">A string containing a valid file path</param>
        ''' <param name="password">A string containing the optional password required to load a ciphered Pdf document</param>
        ''' <returns>A valid instance of <see cref="PdfDocument"/></returns>
        Public Function Load(ByVal filename As String, ByVal password As String) As PdfDocument
            ' Both arguments go to the engine unchanged. There is no overload without a password,
            ' so callers pass one even for unencrypted files.
            Return New PdfDocument(NativeObject.LoadFromFile(filename, password))
        End Function

    End Class
End Namespace
