<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BookmarksTree
    Inherits System.Windows.Forms.UserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            Try
                If disposing Then
                    m_GdViewer = Nothing

                    If Not (components Is Nothing) Then
                        components.Dispose()
                    End If
                End If
            Catch
            Finally
                MyBase.Dispose(disposing)
            End Try
            m_Disposed = True
        End If
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'BookmarksTree
        '
        Me.DoubleBuffered = True
        Me.Name = "BookmarksTree"
        Me.ResumeLayout(False)

    End Sub
End Class
