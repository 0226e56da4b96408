' The screen resolution that the Annotations module converts with.
Partial Module Annotations
    ''' <summary>
    ''' The resolution of the screen in dots per inch: Axis 1 horizontal, otherwise vertical.
    ''' 96 when no screen can be asked (no display).
    ''' </summary>
    Friend Function GetScreenResolution(ByVal Axis As Integer) As Integer
        Try
            Using bmp As New Bitmap(1, 1)
                Using g As Graphics = Graphics.FromImage(bmp)
                    Return CInt(If(Axis = 1, g.DpiX, g.DpiY))
                End Using
            End Using
        Catch
            Return 96
        End Try
    End Function
End Module
