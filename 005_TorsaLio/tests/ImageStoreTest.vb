Option Strict Off
Option Explicit On

''' <summary>
''' What the image tests share: a temporary folder and the image ids a test made, both released
''' after it, a tag lookup and a small ICC profile file.
''' </summary>
Public MustInherit Class ImageStoreTest
    Implements IDisposable

    Protected ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "imgstore_" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly m_Img As New GdPictureImaging()
    Private ReadOnly m_Ids As New List(Of Integer)

    Protected Sub New()
        Directory.CreateDirectory(m_Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each id As Integer In m_Ids
            If GdPictureBitmapManager.IsValidGdPictureImage(id) Then GdPictureBitmapManager.DisposeImage(id)
        Next
        Try
            Directory.Delete(m_Dir, True)
        Catch
        End Try
    End Sub

    Protected Function Track(ByVal id As Integer) As Integer
        Assert.NotEqual(0, id)
        m_Ids.Add(id)
        Return id
    End Function

    ''' <summary>The index of the image's first tag with that id, 0 when it has none.</summary>
    Protected Function FindTag(ByVal id As Integer, ByVal tag As TorreZo.Tags) As Integer
        For i As Integer = 1 To m_Img.TagCount(id)
            If m_Img.TagGetID(id, i) = tag Then Return i
        Next
        Return 0
    End Function

    ''' <summary>A 132-byte ICC profile without tags ("acspProfTest"), written as p.icc; its path.</summary>
    Protected Function WriteTestProfile() As String
        Dim icc(131) As Byte
        icc(3) = 132 : icc(8) = 2 : icc(9) = &H10
        Array.Copy(Text.Encoding.ASCII.GetBytes("mntrRGB XYZ "), 0, icc, 12, 12)
        Array.Copy(Text.Encoding.ASCII.GetBytes("acspProfTest"), 0, icc, 36, 12)
        Array.Copy(New Byte() {0, 0, &HF6, &HD6, 0, 1, 0, 0, 0, 0, &HD3, &H2D}, 0, icc, 68, 12)
        Dim iccPath As String = Path.Combine(m_Dir, "p.icc")
        File.WriteAllBytes(iccPath, icc)
        Return iccPath
    End Function
End Class
