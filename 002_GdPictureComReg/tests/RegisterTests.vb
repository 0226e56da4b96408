Public Class RegisterTests

    ' Main finds regasm under %SystemRoot% (here the stand-in in stubs/regasm) and registers the
    ' library once for the 32-bit framework and, in a 64-bit process, once more for Framework64.
    <Fact>
    Public Sub MainRegistersTheLibraryWithRegasm()
        Dim root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/regasm"))
        Dim log As String = Path.GetTempFileName()
        File.Delete(log)
        Environment.SetEnvironmentVariable("SystemRoot", root)
        Environment.SetEnvironmentVariable("REGASM_LOG", log)
        Module1.Main()
        Dim lines As String() = File.ReadAllLines(log)
        Assert.Equal(If(IntPtr.Size = 8, 2, 1), lines.Length)
        Assert.EndsWith("\GdPicture.NET.9.dll /codebase /tlb", lines(0))
        If IntPtr.Size = 8 Then Assert.EndsWith("\GdPicture.NET.9.dll /codebase /tlb:GdPicture.NET.9.64.tlb", lines(1))
        File.Delete(log)
    End Sub

End Class
