''' <summary>
''' Shows the image file named on the command line in the TorreZo viewer, fitted to the window.
''' Usage: mono example.exe image-file
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: example.exe image-file")
            Environment.Exit(2)
        End If
        Application.EnableVisualStyles()
        Dim oForm As New Form With {.Text = "TorreZo viewer - " & IO.Path.GetFileName(args(0)), .ClientSize = New Size(800, 600)}
        Dim oViewer As New TorreZo.GdViewer With {.Dock = DockStyle.Fill}
        oForm.Controls.Add(oViewer)
        AddHandler oForm.Shown,
            Sub()
                oViewer.ZoomMode = TorreZo.ViewerZoomMode.ZoomModeFitToViewer
                Dim eStatus As TorreZo.GdPictureStatus = oViewer.DisplayFromFile(IO.Path.GetFullPath(args(0)))
                If eStatus <> TorreZo.GdPictureStatus.OK Then Console.Error.WriteLine("DisplayFromFile: " & eStatus.ToString)
            End Sub
        Application.Run(oForm)
    End Sub

End Module
