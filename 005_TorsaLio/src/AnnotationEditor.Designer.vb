<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AnnotationEditor
    Inherits System.Windows.Forms.UserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            Try
                If disposing Then
                    'Dispose managed resources.
                    m_GdViewer = Nothing
                    If Not (components Is Nothing) Then
                        components.Dispose()
                    End If
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
            m_Disposed = True
        End If
    End Sub

    'Component remplaçant Dispose est utilisé par le concepteur Windows Forms.
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Forms
    'Elle peut être modifiée à l'aide du Concepteur Windows Forms.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'AnnotationEditor
        '
        Me.DoubleBuffered = True
        Me.Name = "AnnotationEditor"
        Me.ResumeLayout(False)

    End Sub
End Class
