Public Class RegisterTests

    ' Main finds regasm under %SystemRoot% (here the stand-in in stubs/regasm) and registers the
    ' library beside the program for COM: GdPictureImaging's class then runs from that file.
    <Fact>
    Public Sub MainRegistersTheLibraryBesideIt()
        Dim root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/regasm"))
        Dim clsid As String = "CLSID\{" + TorsaLio.GdPictureImaging.ClassId + "}"
        Registry.ClassesRoot.DeleteSubKeyTree(clsid, False)
        Environment.SetEnvironmentVariable("SystemRoot", root)
        Module1.Main()
        Using server As RegistryKey = Registry.ClassesRoot.OpenSubKey(clsid + "\InprocServer32")
            Assert.Equal("mscoree.dll", server.GetValue(""))
            Assert.Equal("TorsaLio.GdPictureImaging", server.GetValue("Class"))
            Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TorsaLio.dll"), New Uri(CStr(server.GetValue("CodeBase"))).LocalPath)
        End Using
    End Sub

End Class
