Partial Class ThumbnailEx
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            StopBackgroundWorker()
            If Not m_Timer Is Nothing Then
                m_Timer.Dispose()
                m_Timer = Nothing
            End If
            If Not m_ListViewEx Is Nothing Then
                UnmapControlEvents(m_ListViewEx)
                m_ListViewEx.Dispose()
            End If
            If Not Me.m_BackGroundWorker Is Nothing Then
                m_BackGroundWorker.Dispose()
            End If
            ReinitExtraItems()
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Catch ex As Exception
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        '
        'ThumbnailEx
        '
        MyBase.BackColor = System.Drawing.SystemColors.Control
        Me.Name = "ThumbnailEx"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

End Class
