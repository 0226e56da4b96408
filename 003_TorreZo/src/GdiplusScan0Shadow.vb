Imports System.Runtime.InteropServices

Namespace Gdiplus

''' <summary>
''' Direct pixel access to 24 bpp and 32 bpp ARGB images under libgdiplus (the GDI+ of Mono).
''' Windows GDI+ hands out the bitmap's own memory when a bitmap is locked in its own format, so
''' the library reads Scan0 from a lock, unlocks at once and goes on working through the pointer.
''' libgdiplus keeps 24 bpp pixels four bytes apiece and ARGB pixels premultiplied once drawn on,
''' and a lock in those formats then gives a converted copy that the unlock frees. For those images GetScan0
''' hands out a buffer kept per image instead (in the image's format, the stride GetImageStride
''' reports), filled from the bitmap; what is written into it goes back into the bitmap the next
''' time the image's GDI+ handle is asked for. A bitmap of those formats made on the caller's pixel
''' buffer (CreateBitmapFromScan0) gets its own pixels, copied from that buffer, which then serves
''' as its kept buffer. Inactive on Windows.
''' </summary>
Friend Module GdiplusScan0Shadow

    Friend ReadOnly IsLibgdiplus As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    Private Class Shadow
        Public Buffer As IntPtr
        Public Synced() As Byte
        Public Width As Integer
        Public Height As Integer
        Public Stride As Integer
        Public Owned As Boolean = True
        Public Format As Imaging.PixelFormat
    End Class

    Private ReadOnly m_Shadows As New Dictionary(Of IntPtr, Shadow)
    Private ReadOnly m_Lock As New Object

    <DllImport("libc", CallingConvention:=CallingConvention.Cdecl)>
    Private Function memcmp(ByVal a As IntPtr, ByVal b() As Byte, ByVal n As UIntPtr) As Integer
    End Function

    Friend Function NeedsShadow(ByVal Format As Imaging.PixelFormat) As Boolean
        Return IsLibgdiplus AndAlso (Format = Imaging.PixelFormat.Format24bppRgb OrElse Format = Imaging.PixelFormat.Format32bppArgb)
    End Function

    Private Function LockIO(ByVal hImg As IntPtr, ByVal s As Shadow, ByVal Read As Boolean) As Boolean
        Dim r As RECT
        r.RightRect = s.Width
        r.Bottom = s.Height
        Dim bd As BitmapData
        bd.Width = s.Width
        bd.Height = s.Height
        bd.stride = s.Stride
        bd.PixelFormat = s.Format
        bd.scan0 = s.Buffer
        Dim mode As Integer = Imaging.ImageLockMode.UserInputBuffer Or If(Read, Imaging.ImageLockMode.ReadOnly, Imaging.ImageLockMode.WriteOnly)
        If modGdiPlus.GdipBitmapLockBits(hImg, r, mode, s.Format, bd) <> 0 Then Return False
        Return modGdiPlus.GdipBitmapUnlockBits(hImg, bd) = 0
    End Function

    ''' <summary>
    ''' The kept buffer of a 24 bpp or ARGB image, refreshed from its pixels; IntPtr.Zero on failure.
    ''' </summary>
    Friend Function Scan0Of(ByVal hImg As IntPtr) As IntPtr
        If hImg = IntPtr.Zero Then Return IntPtr.Zero
        Dim w, h As Integer, f As Imaging.PixelFormat
        modGdiPlus.GdipGetImageWidth(hImg, w)
        modGdiPlus.GdipGetImageHeight(hImg, h)
        modGdiPlus.GdipGetImagePixelFormat(hImg, f)
        If w <= 0 Or h <= 0 Then Return IntPtr.Zero
        SyncLock m_Lock
            Dim s As Shadow = Nothing
            If m_Shadows.TryGetValue(hImg, s) AndAlso (s.Width <> w Or s.Height <> h Or s.Format <> f) Then
                Drop(hImg)
                s = Nothing
            End If
            If s Is Nothing Then
                s = New Shadow With {.Width = w, .Height = h, .Format = f, .Stride = ((w * Image.GetPixelFormatSize(f) + 31) \ 32) * 4}
                s.Buffer = Marshal.AllocHGlobal(s.Stride * h)
                ReDim s.Synced(s.Stride * h - 1)
                m_Shadows(hImg) = s
            End If
            If Not LockIO(hImg, s, True) Then
                Drop(hImg)
                Return IntPtr.Zero
            End If
            Marshal.Copy(s.Buffer, s.Synced, 0, s.Synced.Length)
            Return s.Buffer
        End SyncLock
    End Function

    ''' <summary>
    ''' Puts what was written into the kept buffer since it was last filled back into the bitmap.
    ''' </summary>
    Friend Sub Sync(ByVal hImg As IntPtr)
        If Not IsLibgdiplus OrElse hImg = IntPtr.Zero Then Return
        SyncLock m_Lock
            Dim s As Shadow = Nothing
            If Not m_Shadows.TryGetValue(hImg, s) Then Return
            If memcmp(s.Buffer, s.Synced, New UIntPtr(CULng(s.Synced.Length))) = 0 Then Return
            Dim w, h As Integer
            modGdiPlus.GdipGetImageWidth(hImg, w)
            modGdiPlus.GdipGetImageHeight(hImg, h)
            If w <> s.Width Or h <> s.Height Then
                Drop(hImg)
            ElseIf LockIO(hImg, s, False) Then
                Marshal.Copy(s.Buffer, s.Synced, 0, s.Synced.Length)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copies the caller's 24 bpp or ARGB pixels (Buffer, stride of GetImageStride) into a bitmap made
    ''' without pixels of its own, and keeps Buffer as that bitmap's pixel memory.
    ''' </summary>
    Friend Sub Adopt(ByVal hImg As IntPtr, ByVal Buffer As IntPtr)
        Dim w, h As Integer, f As Imaging.PixelFormat
        modGdiPlus.GdipGetImageWidth(hImg, w)
        modGdiPlus.GdipGetImageHeight(hImg, h)
        modGdiPlus.GdipGetImagePixelFormat(hImg, f)
        Dim s As New Shadow With {.Width = w, .Height = h, .Format = f, .Stride = ((w * Image.GetPixelFormatSize(f) + 31) \ 32) * 4, .Buffer = Buffer, .Owned = False}
        ReDim s.Synced(s.Stride * h - 1)
        SyncLock m_Lock
            m_Shadows(hImg) = s
            If LockIO(hImg, s, False) Then Marshal.Copy(s.Buffer, s.Synced, 0, s.Synced.Length)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Frees the kept buffer of an image that is disposed.
    ''' </summary>
    Friend Sub Drop(ByVal hImg As IntPtr)
        If Not IsLibgdiplus Then Return
        SyncLock m_Lock
            Dim s As Shadow = Nothing
            If m_Shadows.TryGetValue(hImg, s) Then
                If s.Owned Then Marshal.FreeHGlobal(s.Buffer)
                m_Shadows.Remove(hImg)
            End If
        End SyncLock
    End Sub

End Module

End Namespace
