' Shared helpers for the TorreZo code: allocators that retry once after a forced garbage
' collection and report a TorreZoStatus instead of throwing, file and temporary-path utilities,
' conversions from unmanaged pointers and global memory handles into managed strings, bytes and
' structures, array-length probes, and self-contained Base64, RC4 and MD5 routines. The functions
' work independently except for the MD5 chain, where MD5 feeds 64-byte blocks to MD5_transform,
' which builds every step from MD5_AddRotAdd and MD5_Add. The only shared state is the VB random
' generator, which GetRndInt, GetNewTmpFile and GenUUID reseed on each call. Option Strict Off
' permits the implicit narrowing used throughout, such as comparing IntPtr values with 0 and
' storing Integer results in Byte variables.
Option Strict Off

Imports System.Runtime.InteropServices.Marshal
Module modHelper

    ''' <summary>
    ''' Width of a CRLF pair; Encode64 also uses it as the width of its leading placeholder and,
    ''' squared, as the factor 4 for a final four-bit group.
    ''' </summary>
    Private Const EOL_SIZE As Integer = 2
    ''' <summary>
    ''' Encode64 breaks a line whenever its write position reaches a multiple of this value, which
    ''' gives 40 encoded characters per line.
    ''' </summary>
    Private Const LINE_SIZE As Integer = 42
    ''' <summary>
    ''' The position of a character in this string, minus one, is its six-bit value; both Encode64
    ''' and Decode64 index it that way.
    ''' </summary>
    Private Const Base64 As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/"
    Private Const Base64_EOF As String = "="

    ''' <summary>
    ''' Sizes arr to exactly Length elements (0 to Length - 1), so a Length of 0 yields an empty
    ''' array. An OutOfMemoryException triggers one forced collection and a single retry; a second
    ''' failure returns OutOfMemory, and any other exception from the first attempt returns
    ''' GenericError. If allocation fails, arr keeps the array it referenced before.
    ''' </summary>
    Public Function AllocateArrayOfBytes(ByRef arr() As Byte, ByVal Length As Integer) As TorreZoStatus
        AllocateArrayOfBytes = TorreZoStatus.OK
        Try
            ReDim arr(Length - 1)
        Catch ex As System.OutOfMemoryException
            System.GC.Collect()
            Try
                ReDim arr(Length - 1)
            Catch ex2 As Exception
                AllocateArrayOfBytes = TorreZoStatus.OutOfMemory
            End Try
        Catch ex2 As Exception
            AllocateArrayOfBytes = TorreZoStatus.GenericError
        End Try
    End Function

    ''' <summary>
    ''' Same retry-once pattern for an unmanaged block from modGdiPlus.GdipAlloc, returned through
    ''' hMem. bOut records that the exception path already collected and retried, so the
    ''' zero-address check below does not retry again.
    ''' </summary>
    Public Function AllocateWithGdip(ByRef hMem As IntPtr, ByVal Length As Integer) As TorreZoStatus
        Dim bOut As Boolean = False

        AllocateWithGdip = TorreZoStatus.OK

        Try
            hMem = modGdiPlus.GdipAlloc(Length)
        Catch ex As System.OutOfMemoryException
            System.GC.Collect()
            bOut = True
            Try
                hMem = modGdiPlus.GdipAlloc(Length)
            Catch ex2 As Exception
                AllocateWithGdip = TorreZoStatus.OutOfMemory
            End Try
        Catch ex2 As Exception
            AllocateWithGdip = TorreZoStatus.GenericError
        End Try

        ' A zero address returned without an exception also counts as a failure and gets one
        ' collection and one more attempt. This path also runs after a non-memory exception left
        ' hMem at 0, so that GenericError is replaced by the outcome of the retry.
        If hMem = 0 And bOut = False Then
            System.GC.Collect()

            Try
                ' Set before the call so that an exception, swallowed by the empty Catch, leaves
                ' OutOfMemory; it returns to OK only when a nonzero address arrives.
                AllocateWithGdip = TorreZoStatus.OutOfMemory
                hMem = modGdiPlus.GdipAlloc(Length)
            Catch
            End Try

            If hMem <> 0 Then
                AllocateWithGdip = TorreZoStatus.OK
            End If

        End If

    End Function

    ''' <summary>
    ''' Same allocation and retry rules as AllocateArrayOfBytes, for Integer elements.
    ''' </summary>
    Public Function AllocateArrayOfInteger(ByRef arr() As Integer, ByVal Length As Integer) As TorreZoStatus
        AllocateArrayOfInteger = TorreZoStatus.OK
        Try
            ReDim arr(Length - 1)
        Catch ex As System.OutOfMemoryException
            System.GC.Collect()
            Try
                ReDim arr(Length - 1)
            Catch ex2 As Exception
                AllocateArrayOfInteger = TorreZoStatus.OutOfMemory
            End Try
        Catch ex2 As Exception
            AllocateArrayOfInteger = TorreZoStatus.GenericError
        End Try
    End Function

    ''' <summary>
    ''' Same rules for ColorARGB elements; each new element holds the structure's default value.
    ''' </summary>
    Public Function AllocateArrayOfColorARGB(ByRef arr() As modTypes.ColorARGB, ByVal Length As Integer) As TorreZoStatus
        AllocateArrayOfColorARGB = TorreZoStatus.OK
        Try
            ReDim arr(Length - 1)
        Catch ex As System.OutOfMemoryException
            System.GC.Collect()
            Try
                ReDim arr(Length - 1)
            Catch ex2 As Exception
                AllocateArrayOfColorARGB = TorreZoStatus.OutOfMemory
            End Try
        Catch ex2 As Exception
            AllocateArrayOfColorARGB = TorreZoStatus.GenericError
        End Try
    End Function

    ''' <summary>
    ''' The dialog result is not examined, so a cancelled dialog returns the FileName an unused
    ''' OpenFileDialog holds, the empty string.
    ''' </summary>
    Public Function SelectOneFileOpenDialog(ByVal owner As System.Windows.Forms.IWin32Window) As String
        Dim objDialog As New System.Windows.Forms.OpenFileDialog()
        If IsNothing(owner) Then
            objDialog.ShowDialog()
        Else
            objDialog.ShowDialog(owner)
        End If
        Return objDialog.FileName
    End Function

    Public Function GetTmpPath() As String
        Return System.IO.Path.GetTempPath()
    End Function

    ''' <summary>
    ''' Reseeds from the current millisecond (0 to 999) on each call, then scales Rnd's value in [0,
    ''' 1) by 10,000,000; CInt rounds, so results run from 0 to 10,000,000 inclusive.
    ''' </summary>
    Public Function GetRndInt() As Integer
        Randomize(Date.Now.Millisecond)
        Return CInt(Rnd(10000000) * 10000000)
    End Function

    Public Function GetNewTmpFile() As String
        Randomize(Date.Now.Millisecond)
        ' GetTempPath already ends with a separator, and Trim removes the leading space Str puts
        ' before non-negative numbers, giving names like <temp>1234567.gdp.
        Dim sTmp As String = GetTmpPath() & Trim(Str(Int(CSng(Rnd(10000000) * 10000000)))) & ".gdp"
        ' New names are drawn until one does not exist; the file itself is not created here.
        While (System.IO.File.Exists(sTmp) = True)
            sTmp = GetTmpPath() & Trim(Str(Int(CSng(Rnd(10000000) * 10000000)))) & ".gdp"
        End While
        Return sTmp
    End Function

    Public Function GetSys32Path() As String
        Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.System) & "\"
    End Function

    ''' <summary>
    ''' A leading pair of backslashes survives as a UNC prefix, while a third one is stripped.
    ''' Doubled separators after position 2 collapse, so " //srv//a\\b" becomes "\\srv\a\b". Inputs
    ''' of 3 characters or fewer are only trimmed and have their slashes flipped. (On Windows; on
    ''' other systems the same is done with slashes as the separator.)
    ''' </summary>
    Public Function GoodPath(ByVal sPath As String) As String
        Dim sTmp As String
        ' Separators become the platform's own (backslash on Windows, slash elsewhere), since the
        ' native libraries get the path as it is.
        Dim sSep As String = IO.Path.DirectorySeparatorChar
        sTmp = Trim(sPath)
        sTmp = Replace(sTmp, If(sSep = "\", "/", "\"), sSep)
        If Len(sTmp) > 3 Then
            While Mid(sTmp, 1, 3) = sSep & sSep & sSep
                sTmp = Mid(sTmp, 2)
            End While
            While InStr(3, sTmp, sSep & sSep) <> 0
                ' The first two characters stay out of the replacement so a UNC prefix survives.
                ' The loop is needed because one Replace pass does not finish a run: three
                ' separators become two, which the next pass reduces to one.
                sTmp = Mid(sTmp, 1, 2) & Replace(Mid(sTmp, 3), sSep & sSep, sSep)
            End While
        End If
        Return sTmp
    End Function

    ''' <summary>
    ''' Returns UBound - LBound + 1, for example 5 for an array declared (4). An empty array (upper
    ''' bound -1) gives 0, and an array that is Nothing makes UBound raise an error that jumps to
    ''' the handler with the result still 0.
    ''' </summary>
    Public Function ArraySize1DInteger(ByRef array1D() As Integer) As Integer
        Dim Upper, lngOut As Integer
        On Error GoTo Vb6ErrHandler
        ArraySize1DInteger = 0
        Upper = UBound(array1D, 1)
        lngOut = LBound(array1D, 1)
        ArraySize1DInteger = Upper - lngOut + 1
' The label sits just before End Function, so the success path also runs through it and both paths
' return the value set so far.
Vb6ErrHandler:
    End Function

    Public Function ArraySize1DDouble(ByRef array1D() As Double) As Integer
        Dim Upper, lngOut As Integer
        On Error GoTo Vb6ErrHandler
        ArraySize1DDouble = 0
        Upper = UBound(array1D, 1)
        lngOut = LBound(array1D, 1)
        ArraySize1DDouble = Upper - lngOut + 1
Vb6ErrHandler:
    End Function

    ''' <summary>
    ''' Because the parameter is one-dimensional, any nDimension other than 1 raises an error and
    ''' returns 0; ArraySizeXDByte below follows the same rule.
    ''' </summary>
    Public Function ArraySizeXDInteger(ByRef array1D() As Integer, ByVal nDimension As Integer) As Integer
        Dim Upper, lngOut As Integer
        On Error GoTo Vb6ErrHandler
        ArraySizeXDInteger = 0
        Upper = UBound(array1D, nDimension)
        lngOut = LBound(array1D, nDimension)
        ArraySizeXDInteger = Upper - lngOut + 1
Vb6ErrHandler:
    End Function

    Public Function ArraySizeXDByte(ByRef array1D() As Byte, ByVal nDimension As Integer) As Integer
        Dim Upper, lngOut As Integer
        On Error GoTo Vb6ErrHandler
        ArraySizeXDByte = 0
        Upper = UBound(array1D, nDimension)
        lngOut = LBound(array1D, nDimension)
        ArraySizeXDByte = Upper - lngOut + 1
Vb6ErrHandler:
    End Function

    Public Function ArraySize1DByte(ByRef array1D() As Byte) As Integer
        Dim Upper, lngOut As Integer
        On Error GoTo Vb6ErrHandler
        ArraySize1DByte = 0
        Upper = UBound(array1D, 1)
        lngOut = LBound(array1D, 1)
        ArraySize1DByte = Upper - lngOut + 1
Vb6ErrHandler:
    End Function

    Public Function GetDllVersion(ByVal sFileName As String) As String
        Dim objVersion As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(sFileName)
        Return objVersion.FileVersion()
    End Function

    ''' <summary>
    ''' Multiplies by 1, 10, 100, ... until the Single product has no fraction. For 1.25, 1.25 and
    ''' 12.5 are fractional and 125 is whole, so 2 is returned; whole numbers return 0. Each product
    ''' is converted to Single before the test, so the count reflects Single precision.
    ''' </summary>
    Public Function GetSngDecCount(ByVal nSngVal As Single) As Integer
        Dim n As Integer
        Do While CSng(nSngVal * 10 ^ n) <> Int(CSng(nSngVal * 10 ^ n))
            n = n + 1
        Loop
        GetSngDecCount = n
    End Function

    Public Function IsFileReadOnly(ByVal sFilePath As String) As Boolean
        ' Tests only the read-only bit of the attributes; GetAttr raises an error for a path that
        ' does not exist.
        IsFileReadOnly = ((GetAttr(sFilePath) And vbReadOnly) = vbReadOnly)
    End Function

    Public Function PtrToStr(ByVal StrPtr As IntPtr) As String
        Dim dStrLen As Integer
        PtrToStr = ""
        Try
            If StrPtr <> 0 Then
                ' The string is sized from lstrlen before lstrcpy fills it; a zero pointer, an
                ' empty source or any exception leaves the empty string.
                dStrLen = lstrlen(StrPtr)
                If dStrLen > 0 Then
                    PtrToStr = New String(" ", dStrLen)
                    lstrcpy(PtrToStr, StrPtr)
                End If
            End If
        Catch
        End Try
    End Function

    Public Function PtrToStrW(ByVal StrPtr As IntPtr) As String
        PtrToStrW = System.Runtime.InteropServices.Marshal.PtrToStringUni(StrPtr)
    End Function

    Public Function Vb6VarPtr(ByVal e As Object) As IntPtr
        Dim gch As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(e, Runtime.InteropServices.GCHandleType.Pinned)
        Vb6VarPtr = gch.AddrOfPinnedObject
        gch.Free()
    End Function

    ''' <summary>
    ''' Reinterprets the 16 bits instead of converting the value: writing the Short and reading back
    ''' a UInt16 turns -1 into 65535 and -32768 into 32768, while non-negative values stay
    ''' unchanged.
    ''' </summary>
    Public Function ShortToUshort(ByVal value As Short) As UShort
        Dim ptr As IntPtr
        ptr = System.Runtime.InteropServices.Marshal.AllocHGlobal(2)
        System.Runtime.InteropServices.Marshal.WriteInt16(ptr, 0, value)
        ShortToUshort = CUShort(System.Runtime.InteropServices.Marshal.PtrToStructure(ptr, GetType(UInt16)))
        System.Runtime.InteropServices.Marshal.FreeHGlobal(ptr)
    End Function

    ''' <summary>
    ''' Pinning gives a stable address for PtrToStructure to read a new ToType instance from; data
    ''' must be pinnable, such as a Byte array, or GCHandle.Alloc throws, and it must hold at least
    ''' ToType's marshalled size.
    ''' </summary>
    Public Function DataToStruct(ByVal data As Object, ByVal ToType As System.Type) As Object
        Dim gch As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(data, Runtime.InteropServices.GCHandleType.Pinned)
        DataToStruct = System.Runtime.InteropServices.Marshal.PtrToStructure(gch.AddrOfPinnedObject, ToType)
        gch.Free()
    End Function

    ''' <summary>
    ''' IIf returns Object, converted back to Double; on a tie Value1 is returned, as in MinD.
    ''' </summary>
    Public Function MaxD(ByVal Value1 As Double, ByVal Value2 As Double) As Double
        MaxD = IIf(Value1 >= Value2, Value1, Value2)
    End Function

    Public Function MinD(ByVal Value1 As Double, ByVal Value2 As Double) As Double
        MinD = IIf(Value1 <= Value2, Value1, Value2)
    End Function

    ''' <summary>
    ''' Characters outside the alphabet, including '=' padding and CRLFs, make InStr return 0 and
    ''' are skipped, so wrapped Encode64 output decodes directly into one character per byte.
    ''' </summary>
    Public Function Decode64(ByVal lpConvString As String) As String
        Dim B As Byte, Tmp As Integer
        Dim bits As Byte, Target As Integer
        For i = 1 To Len(lpConvString)
            B = InStr(1, Base64, Mid(lpConvString, i, 1))
            If B Then
                Tmp = Tmp * 64 + B - 1
                bits = bits + 6
                If bits >= 8 Then
                    ' Six bits arrive per character, so the pending count only reaches 12, 10 or 8
                    ' and the top eight bits form the next byte. For TWE=: T (19) gives 6 bits; W
                    ' (22) makes Tmp 1238 at 12 bits, emitting 77 ('M') and keeping 6; E (4) makes
                    ' 388 at 10 bits, emitting 97 ('a'); '=' is skipped, giving Ma.
                    Select Case bits
                        Case 12
                            B = Tmp \ 16 : Tmp = Tmp And 15 : bits = 4
                        Case 10
                            B = Tmp \ 4 : Tmp = Tmp And 3 : bits = 2
                        Case 8
                            B = Tmp : Tmp = 0 : bits = 0
                    End Select
                    Target += 1
                    ' Output overwrites the input copy in place; this works because each output
                    ' byte needs at least two input characters, so Target never gets ahead of i.
                    Mid(lpConvString, Target, 1) = Chr(B)
                End If
            End If
        Next
        Decode64 = Mid(lpConvString, 1, Target)
    End Function

    ''' <summary>
    ''' Encodes each character's Asc value as eight bits, inserts a CRLF after every 40 encoded
    ''' characters and pads the end with '=' to a multiple of four.
    ''' </summary>
    Public Function Encode64(ByVal lpConvString As String) As String
        Dim B As Byte, Tmp As Integer
        Dim bits As Byte, i As Integer
        Dim Temp As String
        Dim Target As Integer, LinePos As Integer
        ' Positions 1 and 2 of Temp are a placeholder dropped at the end, so the first character
        ' lands at 3. Target starts at 1 to count that placeholder as one EOL_SIZE-wide slot and
        ' adds one per CRLF, so LinePos - EOL_SIZE * Target gives the number of encoded
        ' characters.
        LinePos = 2 : Target = 1
        ' LINE_SIZE plus two characters per input character covers the four-thirds output, the
        ' CRLFs, the placeholder and padding.
        Temp = New String(Chr(0), LINE_SIZE + Len(lpConvString) * EOL_SIZE)
        For i = 1 To Len(lpConvString)
            Tmp = Tmp * 256 + Asc(Mid(lpConvString, i, 1))
            bits = bits + 8
            ' Repeats while a full six-bit group is pending, and after the last character while
            ' any bits remain (And binds tighter than Or). For Ma: M (77) emits 19 (T) keeping 2
            ' bits; a makes 353 at 10 bits, emits 22 (W) keeping 4, and the last-character rule
            ' emits 1 * 4 = 4 (E).
            Do
                ' With 8, 10 or 12 bits pending the top six are emitted and the rest kept, and
                ' with exactly 6 all go out. Cases 2 and 4 occur only after the last character and
                ' shift the leftover bits up to fill a six-bit group.
                Select Case bits
                    Case 6
                        B = Tmp : Tmp = 0 : bits = 0
                    Case 8
                        B = Tmp \ 4 : Tmp = Tmp And 3 : bits = 2
                    Case 10
                        B = Tmp \ 16 : Tmp = Tmp And 15 : bits = 4
                    Case 12
                        B = Tmp \ 64 : Tmp = Tmp And 63 : bits = 6
                    Case 2
                        B = Tmp * 16 : Tmp = 0 : bits = 0
                    Case 4
                        B = Tmp * (EOL_SIZE * EOL_SIZE) : Tmp = 0 : bits = 0
                End Select
                LinePos = LinePos + 1
                Mid(Temp, LinePos, 1) = Mid(Base64, 1 + B, 1)
                ' LinePos includes the placeholder and earlier CRLFs, so breaks fall after
                ' positions 42, 84, and so on.
                If LinePos Mod LINE_SIZE = 0 Then
                    Mid(Temp, LinePos + 1, EOL_SIZE) = vbCrLf
                    LinePos = LinePos + EOL_SIZE : Target += 1
                End If
            Loop While bits = 6 Or i = Len(lpConvString) And bits > 0
        Next i

        ' Remainder 2 means one leftover input byte and gets '==', remainder 3 means two and gets
        ' '='. For Ma, LinePos is 5 and Target 1, so (5 - 2) Mod 4 = 3 and one '=' completes TWE=.
        Select Case (LinePos - EOL_SIZE * Target) Mod 4
            Case EOL_SIZE
                Mid(Temp, LinePos + 1, EOL_SIZE) = Base64_EOF & Base64_EOF
                LinePos = LinePos + EOL_SIZE
            Case 3
                Mid(Temp, LinePos + 1, 1) = Base64_EOF
                LinePos = LinePos + 1
        End Select
        Encode64 = Mid(Temp, EOL_SIZE + 1, LinePos - EOL_SIZE)
    End Function

    Public Function hash_string(ByRef S As String) As String
        Dim i As Integer, a As Integer
        For i = 1 To Len(S)
            ' Keeps the low 24 bits shifted left by three, which cannot overflow, adds the
            ' character code and folds in the top byte by integer division. For A the value is 65;
            ' for AB it is 65 * 8 + 66 = 586 (0000024A).
            a = ((a And &HFF000000) \ &H1000000) + ((a And &HFFFFFF) * 8 + Asc(Mid(S, i, 1)))
        Next
        ' Padding with zeros and keeping the right eight characters always yields eight uppercase
        ' hex digits.
        hash_string = Right("00000000" & Hex(a), 8)
    End Function

    ''' <summary>
    ''' Seeds from the system timer, then emits 32 digits of Int(16 * Rnd), each 0 to 15, in
    ''' 8-4-4-4-12 groups; no digit is fixed to mark a version.
    ''' </summary>
    Public Function GenUUID() As String
        Dim C As Integer, S As String
        Randomize()
        S = ""
        For C = 1 To 8 : S = S & Hex(Int(16 * Rnd)) : Next
        S = S & "-"
        For C = 1 To 4 : S = S & Hex(Int(16 * Rnd)) : Next
        S = S & "-"
        For C = 1 To 4 : S = S & Hex(Int(16 * Rnd)) : Next
        S = S & "-"
        For C = 1 To 4 : S = S & Hex(Int(16 * Rnd)) : Next
        S = S & "-"
        For C = 1 To 12 : S = S & Hex(Int(16 * Rnd)) : Next
        GenUUID = S
    End Function

    ''' <summary>
    ''' Returns FileNotFound for a missing path and Aborted for an empty file, leaving data
    ''' untouched in both cases; files longer than Integer.MaxValue bytes make CInt throw.
    ''' </summary>
    Public Function FileToByte(ByVal FilePath As String, ByRef data() As Byte) As TorreZoStatus
        FileToByte = TorreZoStatus.OK
        If System.IO.File.Exists(FilePath) = True Then
            Dim objFile As New System.IO.FileInfo(FilePath)
            Dim fs As System.IO.FileStream = objFile.OpenRead
            Dim FileSize As Integer = CInt(fs.Length)
            If FileSize > 0 Then
                ReDim data(FileSize - 1)
                fs.Read(data, 0, FileSize)
            Else
                FileToByte = TorreZoStatus.Aborted
            End If
            fs.Close()
        Else
            FileToByte = TorreZoStatus.FileNotFound
        End If
    End Function

    ''' <summary>
    ''' Only creates new files: an existing path returns Aborted without being touched, and an empty
    ''' array returns InvalidParameter without creating a file.
    ''' </summary>
    Public Function ByteToFile(ByVal FilePath As String, ByRef data() As Byte) As TorreZoStatus
        ByteToFile = TorreZoStatus.OK
        If System.IO.File.Exists(FilePath) = False Then
            If data.Length > 0 Then
                Dim objFile As New System.IO.FileInfo(FilePath)
                Dim fs As System.IO.FileStream = objFile.OpenWrite
                fs.Write(data, 0, data.Length)
                fs.Close()
                fs = Nothing
            Else
                ByteToFile = TorreZoStatus.InvalidParameter
            End If
        Else
            ByteToFile = TorreZoStatus.Aborted
        End If
    End Function

    ''' <summary>
    ''' Treats ptr as a global memory handle: it is locked for an address, length bytes are copied,
    ''' then it is unlocked and, if FreeInput is True, freed. A zero handle or non-positive length
    ''' returns InvalidParameter; a failed lock or copy returns Win32Error.
    ''' </summary>
    Public Function PtrToBytes(ByVal ptr As IntPtr, ByVal length As Integer, ByRef data() As Byte, ByVal FreeInput As Boolean) As TorreZoStatus
        Dim LockMem As IntPtr
        PtrToBytes = TorreZoStatus.OK
        If (ptr <> 0 And length > 0) Then
            ' Resized before the lock, so after a failed lock data holds length zero bytes.
            ReDim data(length - 1)
            LockMem = GlobalLock(ptr)
            If LockMem <> 0 Then
                Try
                    System.Runtime.InteropServices.Marshal.Copy(LockMem, data, 0, length)
                    GlobalUnlock(ptr)
                    If FreeInput Then GlobalFree(ptr)
                Catch
                    PtrToBytes = TorreZoStatus.Win32Error
                End Try
            Else
                PtrToBytes = TorreZoStatus.Win32Error
            End If
        Else
            PtrToBytes = TorreZoStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' RC4 stream cipher: the same password both encrypts and decrypts, because the data is XORed
    ''' with a keystream that depends only on the password. Returns a new array of Data's length; an
    ''' empty password or empty Data returns a one-element array holding 0.
    ''' </summary>
    Public Function RC4(ByVal Password As String, ByRef Data As Byte()) As Byte()
        Dim Box(255) As Integer
        Dim Temp As Byte
        Dim Key() As Byte
        Dim Cipher() As Byte
        Dim bOk As Boolean
        Dim I As Integer
        Dim Y As Integer
        Dim A As Integer
        Dim B As Integer

        B = 0
        A = 0
        ReDim Key(0)
        ReDim Cipher(0)
        bOk = True

        If Len(Password) > 0 Then
            If Len(Password) > 256 Then
                Password = Mid(Password, 1, 256)
            End If

            ' Code page 1252 maps every character to one byte, so Key has exactly Len(Password)
            ' entries and the I Mod Len(Password) index stays in range.
            Key = System.Text.Encoding.GetEncoding(1252).GetBytes(Password)

        Else
            bOk = False
        End If

        If bOk Then
            ' Box starts as the identity permutation 0..255; each entry is then swapped with one
            ' chosen by the running sum of box and key bytes, cycling the key.
            For I = 0 To 255
                Box(I) = CByte(I)
            Next I
            For I = 0 To 255
                A = ((A + Box(I) + Key(I Mod Len(Password))) Mod 256)
                Temp = CByte(Box(I))
                Box(I) = Box(A)
                Box(A) = Temp
            Next
            A = 0
            B = 0
            If Data.Length > 0 Then
                Try
                    ReDim Cipher(Data.Length - 1)
                Catch
                    bOk = False
                End Try
                If bOk = True Then
                    ' Each byte advances A by one and B by Box(A), swaps those entries and XORs
                    ' the byte with Box((Box(A) + Box(B)) Mod 256); every sum is reduced Mod 256
                    ' to stay inside Box.
                    For I = 0 To Data.Length - 1
                        A = ((A + 1) Mod 256)
                        B = ((B + Box(A)) Mod 256)
                        Temp = CByte(Box(A))
                        Box(A) = CByte(Box(B))
                        Box(B) = CByte(Temp)
                        Cipher(I) = CByte(Data(I) Xor (Box((Box(A) + Box(B)) Mod 256)))
                    Next I
                End If
            End If
        End If
        RC4 = Cipher

    End Function

    ''' <summary>
    ''' Hashes the code page 1252 bytes of the message and returns the 16 digest bytes as
    ''' characters, not hex. Full 64-byte blocks go straight from the input to MD5_transform; the
    ''' tail is copied, marked, given the bit length and transformed once or twice. An empty string
    ''' hashes zero bytes.
    ''' </summary>
    Public Function MD5(ByVal strMessage As String) As String
        Dim objBincode(0) As Byte
        Dim objMCode() As Byte
        Dim lngIdx, lngI, lngPos, lngLen As Integer
        Dim strAns As String = String.Empty

        ReDim objMCode(63)

        Dim lngRemain As Integer
        Dim ai_Chain(3) As Integer

        If strMessage <> String.Empty Then
            objBincode = System.Text.Encoding.GetEncoding(1252).GetBytes(strMessage)
            lngLen = objBincode.GetUpperBound(0) - objBincode.GetLowerBound(0) + 1
        End If

        ' Error 6 is the VB overflow error; the limit keeps the length times eight, computed
        ' below, within Integer range.
        If lngLen >= &HFFFFFFF Then
            Error 6
        End If

        lngIdx = lngLen \ 64 'the number of iteration/chunk/round

        ai_Chain(0) = 1732584193
        ai_Chain(1) = -271733879
        ai_Chain(2) = -1732584194
        ai_Chain(3) = 271733878

        'lngpos to point to the beginning of 64 byte block

        lngPos = 0
        For lngI = 0 To lngIdx - 1
            MD5_transform(ai_Chain, objBincode, lngPos)
            lngPos += 64
        Next lngI

        'remainder of 64 byte block
        lngRemain = lngLen Mod 64

        lngPos = lngIdx * 64

        ' objMCode starts zeroed, which supplies the zero padding after the 0 to 63 copied bytes.
        For lngI = 0 To lngRemain - 1
            objMCode(lngI) = objBincode(lngPos + lngI)
        Next lngI

        '/* append the '1' bit */
        objMCode(lngRemain) = 128

        ' With 56 or more tail bytes, no room is left for the length at 56-63, so this block is
        ' transformed now and cleared to carry only the length. Sixty tail bytes take two final
        ' transforms; three ('abc') take one, with 24 written at 56.
        If lngRemain >= 56 Then
            MD5_transform(ai_Chain, objMCode, 0)
            For lngI = 0 To 63
                objMCode(lngI) = CType(0, [Byte])
            Next lngI
        End If

        '/* append the length */

        'message length in bits
        lngLen = lngLen * 8

        ' Little-endian bit length in bytes 56-59; bytes 60-63 stay zero, matching the high half
        ' for every length accepted above.
        objMCode(56) = CType(lngLen And &HFF, [Byte])
        objMCode(57) = CType((lngLen \ &H100) And &HFF, [Byte])
        objMCode(58) = CType((lngLen \ &H10000) And &HFF, [Byte])
        objMCode(59) = CType((lngLen \ &H1000000) And &HFF, [Byte])

        MD5_transform(ai_Chain, objMCode, 0)

        'little endian order
        strAns = String.Empty

        ' Each chaining word is emitted low byte first; for the top byte of a negative word the
        ' division gives a negative quotient, which the final And &HFF maps back to 0-255.
        For lngI = 0 To 3
            strAns &= Chr((ai_Chain(lngI) And &HFF) And &HFF) & _
            Chr(((ai_Chain(lngI) And &HFF00) \ &H100) And &HFF) & _
            Chr(((ai_Chain(lngI) And &HFF0000) \ &H10000) And &HFF) & _
            Chr(((ai_Chain(lngI) And &HFF000000) \ &H1000000) _
            And &HFF)
        Next lngI

        Return strAns
    End Function

    ''' <summary>
    ''' Negative inputs are lifted by 2^32 into Double; two values below 2^32 sum below 2^33, so one
    ''' subtraction suffices, and results above Integer.MaxValue map back to negatives. Example: -1
    ''' (4294967295) plus 1 gives 4294967296, which wraps to 0.
    ''' </summary>
    Private Function MD5_Add(ByVal wordA As Integer, ByVal wordB As Integer) As Integer
        'Add as unsigned, overflow is ignored 
        'Carry is ignored, all we want is the low 32 bits

        Dim sum As Double = CDbl(IIf((wordA < 0), wordA + 4294967296.0, wordA)) + CDbl(IIf((wordB < 0), wordB + 4294967296.0, wordB))

        If sum >= 4294967296.0 Then
            sum -= 4294967296.0
        End If

        If sum < 0 Or sum >= 4294967296.0 Then
            Error 6
        End If

        If sum <= 2147483647.0 Then
            Return CInt(sum)
        Else
            Return CInt(sum - 4294967296.0)
        End If

    End Function

    ''' <summary>
    ''' One MD5 step: a + f + X + ac with wrap-around, rotated left by s bits, plus b, every
    ''' addition going through MD5_Add.
    ''' </summary>
    Private Function MD5_AddRotAdd( _
        ByVal f As Integer, _
        ByVal a As Integer, _
        ByVal b As Integer, _
        ByVal X As Integer, _
        ByVal s As Short, _
        ByVal ac As Integer _
        ) As Integer
        Dim j As Integer
        Dim i As Short
        Dim l As Integer

        j = MD5_Add(a, f)

        j = MD5_Add(j, X)

        j = MD5_Add(j, ac)

        'rotate left by s bits
        For i = 1 To s
            ' Rotates one bit at a time without overflowing Integer: bits 0-29 shift up by
            ' doubling, bit 30 moves to the sign bit and the old sign bit wraps to bit 0.
            ' &H80000001 becomes 3.
            l = (j And &H3FFFFFFF) * 2

            If (j And &H40000000) <> 0 Then
                l = l Or &H80000000
            End If

            If (j And &H80000000) <> 0 Then
                l = l Or &H1
            End If

            j = l
        Next i

        Return MD5_Add(j, b)
    End Function

    ''' <summary>
    ''' Needs 64 bytes of buf from Index on. state is passed ByVal, but as an array its elements are
    ''' shared with the caller, so MD5's ai_Chain receives the updated chaining words.
    ''' </summary>
    Private Sub MD5_transform(ByVal state() As Integer, ByVal buf() As Byte, ByVal Index As Integer)

        Dim a As Integer = state(0)
        Dim b As Integer = state(1)
        Dim c As Integer = state(2)
        Dim d As Integer = state(3)
        Dim i As Short
        Dim x(15) As Integer

        For i = 0 To 15
            ' Words are read little-endian; the top byte's high bit is masked off so the
            ' multiplication by &H1000000 fits in Integer, then restored as the sign bit.
            x(i) = CType((((buf(Index + 3) And &H7F) * &H1000000 Or buf(Index + 2) * &H10000 Or buf(Index + 1) * &H100 Or buf(Index))), Integer)
            If (buf(Index + 3) And &H80) <> 0 Then
                x(i) = x(i) Or &H80000000
            End If
            Index = Index + 4
        Next i

        '/* Round 1 */

        a = MD5_AddRotAdd((b And c) Or ((Not b) And d), a, b, x(0), 7, -680876936)
        d = MD5_AddRotAdd((a And b) Or ((Not a) And c), d, a, x(1), 12, -389564586)
        c = MD5_AddRotAdd((d And a) Or ((Not d) And b), c, d, x(2), 17, 606105819)
        b = MD5_AddRotAdd((c And d) Or ((Not c) And a), b, c, x(3), 22, -1044525330)

        a = MD5_AddRotAdd((b And c) Or ((Not b) And d), a, b, x(4), 7, -176418897)
        d = MD5_AddRotAdd((a And b) Or ((Not a) And c), d, a, x(5), 12, 1200080426)
        c = MD5_AddRotAdd((d And a) Or ((Not d) And b), c, d, x(6), 17, -1473231341)
        b = MD5_AddRotAdd((c And d) Or ((Not c) And a), b, c, x(7), 22, -45705983)

        a = MD5_AddRotAdd((b And c) Or ((Not b) And d), a, b, x(8), 7, 1770035416)
        d = MD5_AddRotAdd((a And b) Or ((Not a) And c), d, a, x(9), 12, -1958414417)
        c = MD5_AddRotAdd((d And a) Or ((Not d) And b), c, d, x(10), 17, -42063)
        b = MD5_AddRotAdd((c And d) Or ((Not c) And a), b, c, x(11), 22, -1990404162)

        a = MD5_AddRotAdd((b And c) Or ((Not b) And d), a, b, x(12), 7, 1804603682)
        d = MD5_AddRotAdd((a And b) Or ((Not a) And c), d, a, x(13), 12, -40341101)
        c = MD5_AddRotAdd((d And a) Or ((Not d) And b), c, d, x(14), 17, -1502002290)
        b = MD5_AddRotAdd((c And d) Or ((Not c) And a), b, c, x(15), 22, 1236535329)

        '/* Round 2 */

        a = MD5_AddRotAdd((b And d) Or (c And (Not d)), a, b, x(1), 5, -165796510)
        d = MD5_AddRotAdd((a And c) Or (b And (Not c)), d, a, x(6), 9, -1069501632)
        c = MD5_AddRotAdd((d And b) Or (a And (Not b)), c, d, x(11), 14, 643717713)
        b = MD5_AddRotAdd((c And a) Or (d And (Not a)), b, c, x(0), 20, -373897302)

        a = MD5_AddRotAdd((b And d) Or (c And (Not d)), a, b, x(5), 5, -701558691)
        d = MD5_AddRotAdd((a And c) Or (b And (Not c)), d, a, x(10), 9, 38016083)
        c = MD5_AddRotAdd((d And b) Or (a And (Not b)), c, d, x(15), 14, -660478335)
        b = MD5_AddRotAdd((c And a) Or (d And (Not a)), b, c, x(4), 20, -405537848)

        a = MD5_AddRotAdd((b And d) Or (c And (Not d)), a, b, x(9), 5, 568446438)
        d = MD5_AddRotAdd((a And c) Or (b And (Not c)), d, a, x(14), 9, -1019803690)
        c = MD5_AddRotAdd((d And b) Or (a And (Not b)), c, d, x(3), 14, -187363961)
        b = MD5_AddRotAdd((c And a) Or (d And (Not a)), b, c, x(8), 20, 1163531501)

        a = MD5_AddRotAdd((b And d) Or (c And (Not d)), a, b, x(13), 5, -1444681467)
        d = MD5_AddRotAdd((a And c) Or (b And (Not c)), d, a, x(2), 9, -51403784)
        c = MD5_AddRotAdd((d And b) Or (a And (Not b)), c, d, x(7), 14, 1735328473)
        b = MD5_AddRotAdd((c And a) Or (d And (Not a)), b, c, x(12), 20, -1926607734)

        '/* Round 3 */

        a = MD5_AddRotAdd(b Xor c Xor d, a, b, x(5), 4, -378558)
        d = MD5_AddRotAdd(a Xor b Xor c, d, a, x(8), 11, -2022574463)
        c = MD5_AddRotAdd(d Xor a Xor b, c, d, x(11), 16, 1839030562)
        b = MD5_AddRotAdd(c Xor d Xor a, b, c, x(14), 23, -35309556)
        a = MD5_AddRotAdd(b Xor c Xor d, a, b, x(1), 4, -1530992060)
        d = MD5_AddRotAdd(a Xor b Xor c, d, a, x(4), 11, 1272893353)
        c = MD5_AddRotAdd(d Xor a Xor b, c, d, x(7), 16, -155497632)
        b = MD5_AddRotAdd(c Xor d Xor a, b, c, x(10), 23, -1094730640)
        a = MD5_AddRotAdd(b Xor c Xor d, a, b, x(13), 4, 681279174)
        d = MD5_AddRotAdd(a Xor b Xor c, d, a, x(0), 11, -358537222)
        c = MD5_AddRotAdd(d Xor a Xor b, c, d, x(3), 16, -722521979)
        b = MD5_AddRotAdd(c Xor d Xor a, b, c, x(6), 23, 76029189)
        a = MD5_AddRotAdd(b Xor c Xor d, a, b, x(9), 4, -640364487)
        d = MD5_AddRotAdd(a Xor b Xor c, d, a, x(12), 11, -421815835)
        c = MD5_AddRotAdd(d Xor a Xor b, c, d, x(15), 16, 530742520)
        b = MD5_AddRotAdd(c Xor d Xor a, b, c, x(2), 23, -995338651)

        '/* Round 4 */

        a = MD5_AddRotAdd(c Xor (b Or (Not d)), a, b, x(0), 6, -198630844)
        d = MD5_AddRotAdd(b Xor (a Or (Not c)), d, a, x(7), 10, 1126891415)
        c = MD5_AddRotAdd(a Xor (d Or (Not b)), c, d, x(14), 15, -1416354905)
        b = MD5_AddRotAdd(d Xor (c Or (Not a)), b, c, x(5), 21, -57434055)
        a = MD5_AddRotAdd(c Xor (b Or (Not d)), a, b, x(12), 6, 1700485571)
        d = MD5_AddRotAdd(b Xor (a Or (Not c)), d, a, x(3), 10, -1894986606)
        c = MD5_AddRotAdd(a Xor (d Or (Not b)), c, d, x(10), 15, -1051523)
        b = MD5_AddRotAdd(d Xor (c Or (Not a)), b, c, x(1), 21, -2054922799)
        a = MD5_AddRotAdd(c Xor (b Or (Not d)), a, b, x(8), 6, 1873313359)
        d = MD5_AddRotAdd(b Xor (a Or (Not c)), d, a, x(15), 10, -30611744)
        c = MD5_AddRotAdd(a Xor (d Or (Not b)), c, d, x(6), 15, -1560198380)
        b = MD5_AddRotAdd(d Xor (c Or (Not a)), b, c, x(13), 21, 1309151649)
        a = MD5_AddRotAdd(c Xor (b Or (Not d)), a, b, x(4), 6, -145523070)
        d = MD5_AddRotAdd(b Xor (a Or (Not c)), d, a, x(11), 10, -1120210379)
        c = MD5_AddRotAdd(a Xor (d Or (Not b)), c, d, x(2), 15, 718787259)
        b = MD5_AddRotAdd(d Xor (c Or (Not a)), b, c, x(9), 21, -343485551)

        ' Adding the round results to the incoming words, rather than replacing them, chains each
        ' block into the next.
        state(0) = MD5_Add(state(0), a)
        state(1) = MD5_Add(state(1), b)
        state(2) = MD5_Add(state(2), c)
        state(3) = MD5_Add(state(3), d)
    End Sub

    ''' <summary>
    ''' Hex of a negative Integer gives its eight two's-complement digits, so the split works on the
    ''' raw bits: for &amp;H12345678 this returns &amp;H1234 (4660) and LOWORD returns &amp;H5678
    ''' (22136).
    ''' </summary>
    Private Function HIWORD(ByVal dwValue As Int32) As Int32
        Dim hexValue As String

        hexValue = Right("00000000" & Hex(dwValue), 8)
        Return CInt("&H" & Left(hexValue, 4))
    End Function

    Private Function LOWORD(ByVal dwValue As Int32) As Int32
        Dim hexValue As String

        hexValue = Right("00000000" & Hex(dwValue), 8)
        Return CInt("&H" & Right(hexValue, 4))
    End Function

End Module
