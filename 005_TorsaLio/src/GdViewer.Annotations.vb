' The reloading of the shown page's annotations.
Partial Public Class GdViewer
    ''' <summary>
    ''' Reloads the annotations of the page now shown from the document (image or PDF) into the
    ''' annotation manager.
    ''' </summary>
    Private Sub ReloadAnnotations_Internal()
        If m_AnnotationManager IsNot Nothing AndAlso m_DocumentType <> DocumentType.DocumentTypeUnknown Then
            m_AnnotationManager.InitFromGdViewer(Me)
        End If
    End Sub
End Class
