' The member of GdViewer that its other files call and no file declared.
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
