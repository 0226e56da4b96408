Option Strict Off
Option Explicit On

Namespace Internal.PDF.Security

    ''' <summary>Readies a new engine for use by its GdPicturePDF owner.</summary>
    Friend Module PdfSecurity

        ''' <summary>
        ''' The engine carries no key of its own: the licence checks stay in GdPicturePDF
        ''' (modUnlock). Unlock only makes sure the engine's native reader is initialised once.
        ''' </summary>
        Friend Sub Unlock(ByVal Engine As CTorreZoPDF)
            If Engine Is Nothing Then Exit Sub
            PdfiumNative.EnsureInit()
        End Sub

    End Module

End Namespace
