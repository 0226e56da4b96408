Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Namespace GdPdfPlug
    ''' <summary>
    ''' Declaration order sets each member's interface slot, so keep it even though Resolution (209)
    ''' comes before ZoomFactor (207) and Rotation (208). The DispId numbers are what late-bound
    ''' calls use, so changing one breaks them. CoClass lets New PdfDocument create a
    ''' PdfDocumentClass. Render passes Destination as a VARIANT and sends "Image/Bmp" when no type
    ''' is given. ExtractText sends 0 when no option is given.
    ''' </summary>
    <ComImport(),
    TypeLibType(CShort(4160)),
    Guid("7182E14F-5D55-4507-9384-3B0EDF8F53FF"),
    CoClass(GetType(PdfDocumentClass))>
    Public Interface PdfDocument

        ''' <summary>Gets the number of pages in the document.</summary>
        <DispId(201)>
        ReadOnly Property PageCount() As Integer

        ''' <summary>Gets or sets the index of the current page.</summary>
        ''' <returns>The current page index.</returns>
        <DispId(202)>
        Property PageIndex() As Integer

        ''' <summary>Gets the current page width.</summary>
        <DispId(203)>
        ReadOnly Property PageWidth() As Integer

        ''' <summary>Gets the current page height.</summary>
        <DispId(204)>
        ReadOnly Property PageHeight() As Integer

        ''' <summary>Renders the current document's page into an image.</summary>
        ''' <param name="Destination">The image to render into.</param>
        ''' <param name="ImageType">The desired image format, such as "Image/Bmp".</param>
        <MethodImpl(MethodImplOptions.InternalCall)>
        <DispId(205)>
        Sub Render(<[In](), MarshalAs(UnmanagedType.Struct)> Destination As Object, <[In](), MarshalAs(UnmanagedType.BStr)> Optional ImageType As String = "Image/Bmp")

        ''' <summary>Extracts the text from the current page.</summary>
        ''' <param name="Option">Selects the form in which the text is extracted.</param>
        <MethodImpl(MethodImplOptions.InternalCall)>
        <DispId(206)>
        Function ExtractText(<[In]()> Optional [Option] As Integer = 0) As <MarshalAs(UnmanagedType.BStr)> String

        ''' <summary>Gets or sets the document resolution in dpi.</summary>
        <DispId(209)>
        Property Resolution() As UInt32

        ''' <summary>Sets or gets the factor by which to multiply the size of the image when rendering it on screen.</summary>
        <DispId(207)>
        Property ZoomFactor() As Double

        ''' <summary>Gets or sets the current page rotation.</summary>
        <DispId(208)>
        Property Rotation() As Integer

    End Interface

End Namespace

Namespace GdPdfPlug.Runtime.InteropServices.ComTypes

    ''' <summary>The managed definition of the IClassFactory interface.</summary>
    <ComImport()>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    <Guid("00000001-0000-0000-C000-000000000046")>
    <ComVisible(True)>
    Public Interface IClassFactory

        ''' <summary>The CreateInstance factory method of a COM class factory.</summary>
        Sub CreateInstance(<[In](), MarshalAs(UnmanagedType.Interface)> pUnkOuter As Object, ByRef riid As Guid, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef obj As Object)

        ''' <summary>The LockServer method of a COM class factory.</summary>
        Sub LockServer(<[In], MarshalAs(UnmanagedType.Bool)> fLock As Boolean)
    End Interface

End Namespace
