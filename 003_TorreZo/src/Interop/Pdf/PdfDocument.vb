Imports TorreZo.GdPdfPlug.Runtime.InteropServices
Imports TorreZo.GdPdfPlug
Namespace Interop.Pdf
    ''' <summary>
    ''' Wraps a loaded native document. Every member reads or writes the native object directly,
    ''' with no caching or checks.
    ''' </summary>
    Public Class PdfDocument
        Inherits ComObject(Of GdPdfPlug.PdfDocument)

        Public Sub New(pdfdocument As GdPdfPlug.PdfDocument)
            MyBase.New(pdfdocument)
        End Sub
        Public ReadOnly Property PageWidth As Integer
            Get
                Return Me.NativeObject.PageWidth
            End Get
        End Property
        Public ReadOnly Property Rotation As Integer
            Get
                Return Me.NativeObject.Rotation
            End Get
        End Property
        Public ReadOnly Property PageHeight As Integer
            Get
                Return Me.NativeObject.PageHeight
            End Get
        End Property

        ''' <summary>
        ''' Returns the number of pages within a PDF document.
        ''' </summary>
        Public ReadOnly Property PageCount As Integer
            Get
                Return NativeObject.PageCount
            End Get
        End Property
        ''' <summary>Retrieve/Set the current page index within this document.</summary>
        ''' <remarks>
        '''     <para>This value should be in a range of 1 to PageCount.</para>
        ''' </remarks>
        Public Property PageIndex As Integer
            Get
                Return NativeObject.PageIndex
            End Get
            Set(value As Integer)
                ' Not range-checked here, so the 1 to PageCount rule is left to the engine.
                NativeObject.PageIndex = value
            End Set
        End Property
        ''' <summary>
        ''' The option value is forwarded unchanged, and its meaning is defined by the engine.
        ''' </summary>
        Public Function ExtractText([option] As Integer) As String
            Return Me.NativeObject.ExtractText([option])
        End Function

    End Class
End Namespace
