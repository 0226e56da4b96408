Option Strict Off
Option Explicit On

Imports TorreZo

''' <summary>
''' What the image tests share: a temporary folder, removed after the test; the licence message
''' of a core check answered as a user would; and a pixel read from the store.
''' </summary>
Public MustInherit Class StoreTest
    Implements IDisposable

    Protected ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "torrezo_" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(m_Dir)
        LicenceMessage.AnswerWhenShown()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(m_Dir, True)
        Catch
        End Try
    End Sub

    Protected Shared Function PixelOf(ByVal nImage As Integer, ByVal x As Integer, ByVal y As Integer) As Color
        Dim c As Color
        Assert.Equal(GdPictureStatus.OK, modMain.GetPixelColor(nImage, x, y, c))
        Return c
    End Function
End Class
