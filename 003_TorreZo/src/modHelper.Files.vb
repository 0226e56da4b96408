Imports System.IO
Imports System.Runtime.InteropServices

' Helpers that TorsaLio calls on this module: statuses, mouse buttons, file dialogs, paths, file access, streams and temporary files.
Partial Friend Module modHelper

    ''' <summary>
    ''' The status that stands for an exception thrown by a .NET or GDI+ call.
    ''' </summary>
    Public Function ToGdPictureStatus(ByVal ex As Exception) As GdPictureStatus
        If ex Is Nothing Then Return GdPictureStatus.OK
        If TypeOf ex Is OutOfMemoryException Then Return GdPictureStatus.OutOfMemory
        If TypeOf ex Is FileNotFoundException OrElse TypeOf ex Is DirectoryNotFoundException Then Return GdPictureStatus.FileNotFound
        If TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Security.SecurityException Then Return GdPictureStatus.AccessDenied
        If TypeOf ex Is ArgumentException Then Return GdPictureStatus.InvalidParameter
        If TypeOf ex Is NotImplementedException OrElse TypeOf ex Is NotSupportedException Then Return GdPictureStatus.NotImplemented
        If TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException Then Return GdPictureStatus.WrongState
        If TypeOf ex Is ComponentModel.Win32Exception Then Return GdPictureStatus.Win32Error
        Return GdPictureStatus.GenericError
    End Function

    ''' <summary>
    ''' The mouse button of a WinForms mouse event as the library numbers it.
    ''' </summary>
    Public Function ToGdPictureMouseButton(ByVal Button As System.Windows.Forms.MouseButtons) As MouseButton
        Select Case Button
            Case System.Windows.Forms.MouseButtons.Right : Return MouseButton.MouseButtonRight
            Case System.Windows.Forms.MouseButtons.Middle : Return MouseButton.MouseButtonMiddle
            Case Else : Return MouseButton.MouseButtonLeft
        End Select
    End Function

    ''' <summary>
    ''' As SelectOneFileOpenDialog(owner), with a file type filter ("PNG|*.png"); an empty filter
    ''' shows every file.
    ''' </summary>
    Public Function SelectOneFileOpenDialog(ByVal owner As System.Windows.Forms.IWin32Window, ByVal Filter As String) As String
        Using objDialog As New System.Windows.Forms.OpenFileDialog()
            If Filter <> "" Then objDialog.Filter = Filter
            If IsNothing(owner) Then
                objDialog.ShowDialog()
            Else
                objDialog.ShowDialog(owner)
            End If
            Return objDialog.FileName
        End Using
    End Function

    ''' <summary>
    ''' Asks where to save a file; "" when the dialog is cancelled.
    ''' </summary>
    Public Function SaveOneFileOpenDialog(ByVal owner As System.Windows.Forms.IWin32Window, ByVal Filter As String) As String
        Using objDialog As New System.Windows.Forms.SaveFileDialog()
            If Filter <> "" Then objDialog.Filter = Filter
            If IsNothing(owner) Then
                objDialog.ShowDialog()
            Else
                objDialog.ShowDialog(owner)
            End If
            Return objDialog.FileName
        End Using
    End Function

    ''' <summary>
    ''' The folder this library was loaded from, where its native plug-ins are looked for.
    ''' </summary>
    Public Function getAssemblyPath() As String
        Return Path.GetDirectoryName(GetType(modHelper).Assembly.Location)
    End Function

    ''' <summary>
    ''' The full path of a native plug-in file beside this library.
    ''' </summary>
    Public Function getModulePath(ByVal ModuleName As String) As String
        Return Path.Combine(getAssemblyPath(), ModuleName)
    End Function

    ''' <summary>
    ''' The absolute form of a path (relative to the current folder); a path that is not valid is
    ''' given back as it is, for the caller's own checks to refuse.
    ''' </summary>
    Public Function GetFullPath(ByVal FilePath As String) As String
        If FilePath Is Nothing OrElse Trim(FilePath) = "" Then Return FilePath
        Try
            Return Path.GetFullPath(FilePath)
        Catch
            Return FilePath
        End Try
    End Function

    ''' <summary>
    ''' Whether a file can be written at FilePath: InvalidParameter for no path, CanNotCreateFile
    ''' when its folder does not exist, AccessDenied when an existing file cannot be opened for
    ''' writing.
    ''' </summary>
    Public Function CheckFileAccess(ByVal FilePath As String) As GdPictureStatus
        If FilePath Is Nothing OrElse Trim(FilePath) = "" Then Return GdPictureStatus.InvalidParameter
        Dim sFull As String = GetFullPath(FilePath)
        Try
            Dim sDir As String = Path.GetDirectoryName(sFull)
            If sDir <> "" AndAlso Not Directory.Exists(sDir) Then Return GdPictureStatus.CanNotCreateFile
            If File.Exists(sFull) Then
                Using fs As New FileStream(sFull, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                End Using
            End If
        Catch ex As Exception
            Return GdPictureStatus.AccessDenied
        End Try
        Return GdPictureStatus.OK
    End Function

    ''' <summary>
    ''' Opens a file stream: for writing (created or emptied) or for reading.
    ''' </summary>
    Public Function NewFileStream(ByVal FilePath As String, ByRef Stream As FileStream, ByVal ForWriting As Boolean) As GdPictureStatus
        Stream = Nothing
        If FilePath Is Nothing OrElse Trim(FilePath) = "" Then Return GdPictureStatus.InvalidParameter
        Try
            If ForWriting Then
                Stream = New FileStream(FilePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
            Else
                If Not File.Exists(FilePath) Then Return GdPictureStatus.FileNotFound
                Stream = New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            End If
        Catch ex As Exception
            If ForWriting AndAlso Not TypeOf ex Is UnauthorizedAccessException Then Return GdPictureStatus.CanNotCreateFile
            Return ToGdPictureStatus(ex)
        End Try
        Return GdPictureStatus.OK
    End Function

    ''' <summary>
    ''' Copies a whole file into a stream, which is then put back at the position it had.
    ''' </summary>
    Public Function FileToStream(ByVal FilePath As String, ByVal Stream As Stream) As GdPictureStatus
        If Stream Is Nothing Then Return GdPictureStatus.InvalidParameter
        If Not File.Exists(FilePath) Then Return GdPictureStatus.FileNotFound
        Try
            Dim start As Long = 0
            If Stream.CanSeek Then start = Stream.Position
            Using fs As New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                fs.CopyTo(Stream)
            End Using
            If Stream.CanSeek Then Stream.Position = start
        Catch ex As Exception
            Return ToGdPictureStatus(ex)
        End Try
        Return GdPictureStatus.OK
    End Function

    ''' <summary>
    ''' Disposes a stream that may be Nothing or already closed, and clears the reference.
    ''' </summary>
    Public Sub SafeStreamDispose(Of T As Stream)(ByRef Stream As T)
        If Stream IsNot Nothing Then
            Try
                Stream.Dispose()
            Catch
            End Try
            Stream = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Copies bytes into a new unmanaged block (Marshal.AllocHGlobal); the caller frees it.
    ''' </summary>
    Public Function BytesToPtr(ByVal data() As Byte) As IntPtr
        If data Is Nothing OrElse data.Length = 0 Then Return IntPtr.Zero
        Dim ptr As IntPtr = Marshal.AllocHGlobal(data.Length)
        Marshal.Copy(data, 0, ptr, data.Length)
        Return ptr
    End Function

    Private ReadOnly m_TmpNamesGiven As New HashSet(Of String)

    ''' <summary>
    ''' A new temporary file name, as GetNewTmpFile() (the file is not made). With NotGivenBefore
    ''' the name is also one this process has not handed out yet, since two calls in the same
    ''' millisecond would otherwise get the same name.
    ''' </summary>
    Public Function GetNewTmpFile(ByVal NotGivenBefore As Boolean) As String
        Dim sTmp As String = GetNewTmpFile()
        If NotGivenBefore Then
            SyncLock m_TmpNamesGiven
                While m_TmpNamesGiven.Contains(sTmp) OrElse File.Exists(sTmp)
                    sTmp = GetTmpPath() & Trim(Str(Int(CSng(Rnd() * 10000000)))) & ".gdp"
                End While
                m_TmpNamesGiven.Add(sTmp)
            End SyncLock
        End If
        Return sTmp
    End Function

End Module
