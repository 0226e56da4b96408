Imports System.Runtime.InteropServices

Friend Class cFilters

    ''' <summary>
    ''' Lowest version number EnableGdFILTERS accepts from the native filters library. The reported
    ''' Integer is widened to Double before the comparison, so a library reporting 100 or more
    ''' passes and one reporting 99 is rejected as obsolete.
    ''' </summary>
    Private Const GDFILTERS_VERSION As Short = 100
    ''' <summary>
    ''' Caches a successful version check. Once it is True, EnableGdFILTERS returns at once without
    ''' calling into the native library again. Nothing in this class sets it back to False, so the
    ''' check runs at most once successfully per instance.
    ''' </summary>
    Private GDFILTERS_ENABLED As Boolean = False
    ''' <summary>
    ''' The file name appears only in the error messages built by EnableGdFILTERS. The Declare
    ''' statements below name the library with their own string literal, so renaming the file means
    ''' changing both places.
    ''' </summary>
    Private Const PLUGIN_FILE As String = "GdPicture.NET.filters.dll"
    ''' <summary>
    ''' Height and width in pixels of the region being processed. Every public method overwrites
    ''' them from FilterRect.Bottom and FilterRect.RightRect before it does any work. Every private
    ''' filter sizes its loops from them, so they must describe the array the filter receives.
    ''' </summary>
    Private m_Height, m_Width As Integer
    ''' <summary>
    ''' When True, each public method calls CheckLicenseImageProc first. If that call fails, the
    ''' method returns GdPictureStatus.InvalidLicense before it reads or touches the image. The
    ''' field starts True, so the check is on unless a caller turns it off.
    ''' </summary>
    Private m_CheckLicense As Boolean = True

    ''' <summary>
    ''' Filter codes that ApplyFilter dispatches on. fISGRAYSCALE, fISBLANK and fISBITONAL are
    ''' queries: they leave the image unchanged and answer 1 or 0 in nOutputValue. fCOUNTCOLOR,
    ''' fAVERAGECOLOR and fTRANSPARENCYTOBLUE also return a number there. Values 20 to 23 are not
    ''' assigned to any name.
    ''' </summary>
    Public Enum GdPictureFilter As Integer
        fSHARPEN = 1
        fNEGATIVE = 2
        fBLUR = 3
        fDIFFUSE = 4
        fSMOOTH = 5
        fEDGE = 6
        fCONTOUR = 7
        fEMBOSS = 8
        fEMBOSSMORE = 9
        fENGRAVE = 10
        fENGRAVEMORE = 11
        fGRAYSCALE = 12
        fRELIEF = 13
        fBRIGHTNESS = 14
        fPIXELIZE = 15
        fSWAPBANK = 16
        fCONTRAST = 17
        fNEARESTCOLORBW = 18
        fORDEREDDITHERBW = 19
        fAQUA = 24
        fDILATE = 25
        fERODE = 26
        fCONNECTION = 27
        fSTRETCH = 28
        fADDNOISE = 29
        fSATURATION = 30
        fGAMMA = 31
        fSCANLINE = 32
        fSOFTEN = 33
        fCOLORIZE = 34
        fTRANSPARENCY = 35
        fISGRAYSCALE = 36
        fHWAVES = 37
        fVWAVES = 38
        fADJUSTRGB = 39
        fRedEyesCorrection = 40
        fRedComponents = 41
        fGreenComponents = 42
        fBlueComponents = 43
        fRedComponentsRemove = 44
        fGreenComponentsRemove = 45
        fBlueComponentsRemove = 46
        fRedComponentsScale = 47
        fGreenComponentsScale = 48
        fBlueComponentsScale = 49
        fTransparencyColor = 50
        fSWAPCOLOR = 51
        fMATRIX = 52
        fISBLANK = 53
        fFIRE = 54
        fTWIRL = 55
        fMIRRORROUNDED = 56
        fSWIRL = 57
        fEQUALIZEINTENSITY = 58
        fISBITONAL = 59
        fCOUNTCOLOR = 60
        fDESPECKLE = 61
        fDILATEBLACK = 62
        fDESPECKLEMORE = 63
        fREMOVEISOLATEDBLACK = 64
        fERODEBLACK = 65
        fFillHolesBLACK = 66
        fTRANSPARENCYTOBLUE = 67
        fAVERAGECOLOR = 68
        fREMOVELINES = 69
        fREMOVEISOLATEDBLACK2X2 = 70
        fBURKEBW = 71
        fSTUCKIBW = 72
        fFLOYDSTEINBERGBW = 73
        fHALO = 74
        fBCSG = 75
        ''' <summary>
        ''' GrayScale and Invert are aliases that share the values of fGRAYSCALE and fNEGATIVE.
        ''' ApplyFilter's Select Case matches on the value, so the aliases take exactly the same
        ''' paths, including the 1bpp bit flip for Invert.
        ''' </summary>
        GrayScale = fGRAYSCALE
        Invert = fNEGATIVE
    End Enum

#Region "GdPicture.NET.filters.dll private declarations"
    ''' <summary>
    ''' Native entry points in the filters library. Each takes a pointer to the first pixel, the
    ''' full image width, height, bit depth and stride, and then a region of interest given as left,
    ''' top, width and height. The adjusting functions take their Factor right after the pointer.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_Negative Lib "GdPicture.NET.filters.dll" (ByVal data As IntPtr, ByVal ImgWidth As Integer, ByVal ImgHeight As Integer, ByVal BitDepth As Integer, ByVal ImgStride As Integer, ByVal ROILeft As Integer, ByVal ROITop As Integer, ByVal ROIWidth As Integer, ByVal ROIHeight As Integer) As Integer
    Private Declare Function GDPICTUREFILTERS_Saturate Lib "GdPicture.NET.filters.dll" (ByVal data As IntPtr, ByVal Factor As Integer, ByVal ImgWidth As Integer, ByVal ImgHeight As Integer, ByVal BitDepth As Integer, ByVal ImgStride As Integer, ByVal ROILeft As Integer, ByVal ROITop As Integer, ByVal ROIWidth As Integer, ByVal ROIHeight As Integer) As Integer
    Private Declare Function GDPICTUREFILTERS_Contrast Lib "GdPicture.NET.filters.dll" (ByVal data As IntPtr, ByVal Factor As Integer, ByVal ImgWidth As Integer, ByVal ImgHeight As Integer, ByVal BitDepth As Integer, ByVal ImgStride As Integer, ByVal ROILeft As Integer, ByVal ROITop As Integer, ByVal ROIWidth As Integer, ByVal ROIHeight As Integer) As Integer
    Private Declare Function GDPICTUREFILTERS_Gamma Lib "GdPicture.NET.filters.dll" (ByVal data As IntPtr, ByVal Factor As Integer, ByVal ImgWidth As Integer, ByVal ImgHeight As Integer, ByVal BitDepth As Integer, ByVal ImgStride As Integer, ByVal ROILeft As Integer, ByVal ROITop As Integer, ByVal ROIWidth As Integer, ByVal ROIHeight As Integer) As Integer
    Private Declare Function GDPICTUREFILTERS_Brightness Lib "GdPicture.NET.filters.dll" (ByVal data As IntPtr, ByVal Factor As Integer, ByVal ImgWidth As Integer, ByVal ImgHeight As Integer, ByVal BitDepth As Integer, ByVal ImgStride As Integer, ByVal ROILeft As Integer, ByVal ROITop As Integer, ByVal ROIWidth As Integer, ByVal ROIHeight As Integer) As Integer
    ''' <summary>
    ''' A Declare'd library is loaded on its first call. Calling this function is therefore also
    ''' what proves that the DLL and its entry point can be found. EnableGdFILTERS compares its
    ''' Integer result with GDFILTERS_VERSION.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_GetVersion Lib "GdPicture.NET.filters.dll" () As Integer
#End Region

    ''' <summary>
    ''' Verifies the native filters library once and remembers the result. After an earlier success
    ''' it returns True at once. Otherwise it calls GetVersion and either sets the flag or throws an
    ''' Exception whose message names PLUGIN_FILE and the application's startup folder. It never
    ''' returns False: every failure ends in that throw.
    ''' </summary>
    Private Function EnableGdFILTERS() As Boolean
        'enable use of gdPicture.NET.filters.dll private declarations

        Dim filters_error_state As Boolean = False
        Dim filters_error_msg As String = ""

        ' Only the first successful call reaches the native library. Later calls skip straight to
        ' the final return of the cached flag.
        If (Not GDFILTERS_ENABLED) Then

            Try
                ' A missing DLL or entry point surfaces here as an exception from the first native
                ' call. The Catch below turns that exception into a readable message. A version
                ' below the minimum instead takes the Else branch with its own message.
                Dim Ver As Double = GDPICTUREFILTERS_GetVersion
                If (Ver >= GDFILTERS_VERSION) Then
                    GDFILTERS_ENABLED = True
                Else
                    'an obsolete version of the dll was found
                    filters_error_state = True
                    filters_error_msg = "The version of " & PLUGIN_FILE & " is obsolete. Please, copy last version of this dll into your application directory at: " & Application.StartupPath
                End If
            Catch ex As Exception
                'unable to found or execute the dll
                filters_error_state = True
                filters_error_msg = "Can not found " & PLUGIN_FILE & ". Please, copy last version of this dll into your application directory at: " & Application.StartupPath
            End Try

            ' The throw sits after End Try, so the Catch above cannot intercept it. Both kinds of
            ' failure leave through the same exception type, each carrying its own message.
            If (filters_error_state) Then
                Throw New Exception(filters_error_msg)
            End If

        End If

        Return GDFILTERS_ENABLED

    End Function

    ''' <summary>
    ''' Lets callers switch the per-call license check off or back on. The value is read at the
    ''' start of every public pixel method, so a change takes effect on the next call.
    ''' </summary>
    Public Property CheckLicense() As Boolean
        Get
            Return m_CheckLicense
        End Get
        Set(ByVal Value As Boolean)
            m_CheckLicense = Value
        End Set
    End Property


    ''' <summary>
    ''' Copies a region of an image into an Integer array when bGet is True, or from the array into
    ''' the image when bGet is False. The array holds one Integer per pixel in 32bpp premultiplied
    ''' ARGB, with rows following each other top to bottom. When reading, the array grows if it
    ''' holds fewer than width × height entries; when writing, the caller's array must already be
    ''' that large. bGet is ByRef but never changed here.
    ''' </summary>
    Public Function PixelArrayARGB32(ByVal nBitmap As Integer, ByRef arPixel() As Integer,
                                  ByRef FilterRect As RECT, ByRef bGet As Boolean) _
                                  As GdPictureStatus

        'Retrieve/Give the memory address of a pixels array from/to a specified gdPicture image
        '32bpp ARGB format is used natively with "argb32" internal value

        Dim retStatus As GdPictureStatus = GdPictureStatus.OK
        If (m_CheckLicense AndAlso Not (CheckLicenseImageProc())) Then
            retStatus = GdPictureStatus.InvalidLicense
            Return retStatus
        End If

        Dim BitmapData As BitmapData

        ' Bottom and RightRect are read as the region's height and width, not as edge coordinates.
        ' A 64 × 32 region therefore arrives with RightRect 64 and Bottom 32, whatever its left
        ' and top.
        m_Height = CInt(FilterRect.Bottom)
        m_Width = CInt(FilterRect.RightRect)

        BitmapData.Height = m_Height
        BitmapData.Width = m_Width

        If (bGet) Then

            'chech the size of the array
            If (ArraySize1DInteger(arPixel) < m_Width * m_Height) Then
                'realloc
                retStatus = AllocateArrayOfInteger(arPixel, m_Width * m_Height)
            End If

            ' The buffer is described and the lock attempted only when the array is big enough or
            ' was reallocated successfully. A failed allocation status is returned as is, and no
            ' lock is taken.
            If (retStatus = GdPictureStatus.OK) Then

                ' The pointer obtained for arPixel becomes scan0. Because the lock mode includes
                ' ImageLockMode.UserInputBuffer, the lock copies the region into that memory,
                ' converted to 32bpp PArgb, instead of exposing the bitmap's own buffer.
                BitmapData.scan0 = Vb6VarPtr(arPixel)
                BitmapData.PixelFormat = Imaging.PixelFormat.Format32bppPArgb
                BitmapData.stride = GetStrideNext32(BitmapData.Width, 32)
                retStatus = BitmapLockBits(nBitmap, FilterRect, CInt(Imaging.ImageLockMode.UserInputBuffer Or Imaging.ImageLockMode.ReadOnly), CType(Imaging.PixelFormat.Format32bppPArgb, Imaging.PixelFormat), BitmapData, True)

            End If

        Else

            ' The write path makes no size check: arPixel must already hold width × height pixels.
            ' With a WriteOnly lock on a user buffer, the array's pixels are copied into the image
            ' when BitmapUnlockBits runs below.
            BitmapData.scan0 = Vb6VarPtr(arPixel)
            BitmapData.stride = GetStrideNext32(BitmapData.Width, 32)
            retStatus = BitmapLockBits(nBitmap, FilterRect, CInt(Imaging.ImageLockMode.UserInputBuffer Or Imaging.ImageLockMode.WriteOnly), CType(Imaging.PixelFormat.Format32bppPArgb, Imaging.PixelFormat), BitmapData, True)

        End If

        ' A successful lock is always paired with an unlock. The unlock releases the region and,
        ' for a write, commits the buffer to the image. A failed lock leaves nothing to unlock, so
        ' its status is returned directly.
        If (retStatus = GdPictureStatus.OK) Then
            retStatus = BitmapUnlockBits(nBitmap, BitmapData)
        End If

        Return retStatus

    End Function

    ''' <summary>
    ''' Byte version of PixelArrayARGB32, with the same region rules and the same meaning for bGet,
    ''' but four bytes per pixel. In 32bpp ARGB memory each pixel's bytes run blue, green, red,
    ''' alpha, so alpha sits at indices 3, 7, 11 and so on; GetAlphaChannel relies on this. A 10 × 5
    ''' region needs 200 bytes.
    ''' </summary>
    Public Function PixelArrayARGB32B(ByVal nBitmap As Integer, ByRef arPixel() As Byte,
                                     ByRef FilterRect As RECT, ByRef bGet As Boolean) _
                                     As GdPictureStatus

        'Retrieve/Give the memory address of a pixels array from/to a specified gdPicture image
        '32bpp ARGB format is used natively with "argb32" internal value

        Dim retStatus As GdPictureStatus = GdPictureStatus.OK
        If (m_CheckLicense AndAlso Not (CheckLicenseImageProc())) Then
            retStatus = GdPictureStatus.InvalidLicense
            Return retStatus
        End If

        Dim BitmapData As BitmapData

        m_Height = CInt(FilterRect.Bottom)
        m_Width = CInt(FilterRect.RightRect)

        BitmapData.Height = m_Height
        BitmapData.Width = m_Width
        ' The stride is set before the branch here, so reading and writing describe the same row
        ' length.
        BitmapData.stride = GetStrideNext32(BitmapData.Width, 32)

        If (bGet) Then

            'chech the size of the array
            If (ArraySize1DByte(arPixel) < (4 * m_Width * m_Height)) Then
                'realloc
                retStatus = AllocateArrayOfBytes(arPixel, 4 * m_Width * m_Height)
            End If

            If (retStatus = GdPictureStatus.OK) Then

                BitmapData.scan0 = Vb6VarPtr(arPixel)
                retStatus = BitmapLockBits(nBitmap, FilterRect, CInt(Imaging.ImageLockMode.UserInputBuffer Or Imaging.ImageLockMode.ReadOnly), CType(Imaging.PixelFormat.Format32bppPArgb, Imaging.PixelFormat), BitmapData, True)

            End If

        Else

            BitmapData.scan0 = Vb6VarPtr(arPixel)
            retStatus = BitmapLockBits(nBitmap, FilterRect, CInt(Imaging.ImageLockMode.UserInputBuffer Or Imaging.ImageLockMode.WriteOnly), CType(Imaging.PixelFormat.Format32bppPArgb, Imaging.PixelFormat), BitmapData, True)

        End If

        If (retStatus = GdPictureStatus.OK) Then
            retStatus = BitmapUnlockBits(nBitmap, BitmapData)
        End If

        Return retStatus

    End Function

    ''' <summary>
    ''' Fills arPixel with one alpha byte per region pixel, row by row, growing the array to width ×
    ''' height bytes when it is smaller. An image already stored as 32 bits per pixel with alpha is
    ''' read straight from its pixel memory. Any other format is first converted to 32bpp PArgb
    ''' through PixelArrayARGB32B, and the alpha bytes are then picked out of that copy.
    ''' </summary>
    Public Function GetAlphaChannel(ByVal nBitmap As Integer, ByRef arPixel() As Byte, ByRef FilterRect As RECT) _
                                    As GdPictureStatus

        'Retrieve the memory address of a Alpha pixels array

        Dim retStatus As GdPictureStatus = GdPictureStatus.OK
        If (m_CheckLicense AndAlso Not (CheckLicenseImageProc())) Then
            retStatus = GdPictureStatus.InvalidLicense
            Return retStatus
        End If

        m_Height = CInt(FilterRect.Bottom)
        m_Width = CInt(FilterRect.RightRect)

        'chech the size of the array
        If (ArraySize1DByte(arPixel) < (m_Width * m_Height)) Then
            'realloc
            retStatus = AllocateArrayOfBytes(arPixel, m_Width * m_Height)
        End If

        If (retStatus = GdPictureStatus.OK) Then

            ' Both calls to GetImagePixelFormat2 run because And does not short-circuit. The test
            ' passes only for a 32 bits-per-pixel format that also carries alpha, such as 32bpp
            ' ARGB or PArgb.
            If (((GetPixelFormatBitDepth(GetImagePixelFormat2(nBitmap)) = 32) And IsPixelFormatHasAlpha(GetImagePixelFormat2(nBitmap)))) Then

                Dim lStride As Integer
                ' The image's own stride is needed because this path walks the bitmap's memory
                ' directly rather than a packed copy. Stepping one stride per row keeps each row
                ' aligned even when the rows are longer than width × 4 bytes.
                retStatus = GetImageStride(nBitmap, lStride)

                If (retStatus = GdPictureStatus.OK) Then

                    Dim x, ypos, xpos, iPos, iOffset As Integer
                    Dim scan0 As IntPtr
                    Dim y As Integer

                    iOffset = 0
                    ' Byte offset of the region's top-left pixel: Top whole rows plus Left pixels
                    ' of four bytes each. The +3 below then selects the alpha byte. With stride
                    ' 400, Left 2 and Top 1, the first alpha read is at 400 + 8 + 3 = 411, the
                    ' next at 415, and the second row starts at 811.
                    xpos = FilterRect.LeftRect * 4
                    ypos = CInt(FilterRect.Top * lStride)

                    ' The bytes are read from scan0 without a lock. If GetScan0 fails, arPixel
                    ' keeps its earlier contents and the method still returns the OK status it got
                    ' from GetImageStride.
                    If (GetScan0(nBitmap, scan0) = GdPictureStatus.OK) Then
                        For y = 0 To m_Height - 1
                            iPos = (ypos + xpos) + y * lStride + 3
                            For x = 0 To m_Width - 1
                                arPixel(iOffset) = Marshal.ReadByte(scan0, iPos)
                                iPos += 4
                                iOffset += 1
                            Next
                        Next
                    End If

                End If

            Else

                ' Conversion path: the region is fetched as packed 32bpp bytes, where pixel n's
                ' alpha lives at index 4n + 3. Those alpha bytes are then copied into consecutive
                ' entries of arPixel.
                Dim arrARGB32() As Byte = Nothing
                ' This nested call repeats the license check and rewrites m_Width and m_Height
                ' with the same values taken from FilterRect.
                retStatus = PixelArrayARGB32B(nBitmap, arrARGB32, FilterRect, True)
                If (retStatus = GdPictureStatus.OK) Then

                    Dim i As Integer
                    Dim iOffset As Integer = 0
                    ' Starting at index 3 and stepping by 4 visits exactly one alpha byte per
                    ' pixel in a temporary array of 4 × width × height bytes.
                    For i = 3 To arrARGB32.Length - 1 Step 4
                        arPixel(iOffset) = arrARGB32(i)
                        iOffset += 1
                    Next

                End If
                arrARGB32 = Nothing

            End If

        End If

        Return retStatus

    End Function

    ''' <summary>
    ''' Writes one alpha byte per region pixel from arPixel into the image, row by row; this is the
    ''' reverse of GetAlphaChannel's direct path. Unlike the getter, it never grows the array: it
    ''' returns InvalidParameter when arPixel holds fewer than width × height bytes. It supports
    ''' only 32-bit formats with alpha and returns UnsupportedPixelFormat for any other. Colour
    ''' channels are left untouched.
    ''' </summary>
    Public Function SetAlphaChannel(ByVal nBitmap As Integer, ByRef arPixel() As Byte, ByRef FilterRect As RECT) _
                                    As GdPictureStatus

        'Write a Alpha pixels array

        Dim retStatus As GdPictureStatus = GdPictureStatus.OK
        If (m_CheckLicense AndAlso Not (CheckLicenseImageProc())) Then
            retStatus = GdPictureStatus.InvalidLicense
            Return retStatus
        End If

        m_Height = CInt(FilterRect.Bottom)
        m_Width = CInt(FilterRect.RightRect)

        'chech the size of the array
        If (ArraySize1DByte(arPixel) < (m_Width * m_Height)) Then
            retStatus = GdPictureStatus.InvalidParameter
        End If

        If (retStatus = GdPictureStatus.OK) Then

            If (((GetPixelFormatBitDepth(GetImagePixelFormat2(nBitmap)) = 32) And IsPixelFormatHasAlpha(GetImagePixelFormat2(nBitmap)))) Then

                Dim lStride As Integer
                retStatus = GetImageStride(nBitmap, lStride)

                If (retStatus = GdPictureStatus.OK) Then

                    Dim x, ypos, xpos, iPos, iOffset As Integer
                    Dim scan0 As IntPtr
                    Dim y As Integer

                    iOffset = 0
                    xpos = FilterRect.LeftRect * 4
                    ' The addressing matches GetAlphaChannel: start at Top × stride + Left × 4,
                    ' add 3 for the alpha byte, step 4 per pixel and one stride per row. The bytes
                    ' go into the bitmap's memory through Marshal.WriteByte, with no lock around
                    ' the writes.
                    ypos = CInt(FilterRect.Top * lStride)

                    If (GetScan0(nBitmap, scan0) = GdPictureStatus.OK) Then
                        For y = 0 To m_Height - 1
                            iPos = (ypos + xpos) + y * lStride + 3
                            For x = 0 To m_Width - 1
                                Marshal.WriteByte(scan0, iPos, arPixel(iOffset))
                                iPos += 4
                                iOffset += 1
                            Next
                        Next
                    End If

                End If

            Else
                retStatus = GdPictureStatus.UnsupportedPixelFormat
            End If

        End If

        Return retStatus

    End Function

    ''' <summary>
    ''' Byte-array transfer in a format the caller chooses: 32bpp PArgb, 24bpp RGB or 8bpp indexed.
    ''' Rows are tightly packed, with stride equal to bytes per pixel × width. A 24bpp region 5
    ''' pixels wide uses 15-byte rows, so a 5 × 4 region needs 60 bytes. Reading grows the array to
    ''' stride × height; writing uses the caller's array as it is.
    ''' </summary>
    Public Function PixelArrayB(ByVal nBitmap As Integer, ByRef arPixel() As Byte, ByRef FilterRect As RECT,
                                     ByRef bGet As Boolean, ByVal nPixelFormat As Imaging.PixelFormat) As GdPictureStatus

        'Retrieve/Give the memory address of a pixels array from/to a specified gdPicture image
        '32bpp ARGB format is used natively with "argb32" internal value

        Dim retStatus As GdPictureStatus = GdPictureStatus.OK
        If (m_CheckLicense AndAlso Not (CheckLicenseImageProc())) Then
            retStatus = GdPictureStatus.InvalidLicense
            Return retStatus
        End If

        Dim BitmapData As BitmapData

        m_Height = CInt(FilterRect.Bottom)
        m_Width = CInt(FilterRect.RightRect)

        BitmapData.Height = m_Height
        BitmapData.Width = m_Width

        ' Any format other than these three leaves stride at the structure's default of zero. The
        ' buffer size computed from it below is then zero as well.
        Select Case nPixelFormat
            Case Imaging.PixelFormat.Format32bppPArgb
                BitmapData.stride = 4 * m_Width
            Case Imaging.PixelFormat.Format24bppRgb
                BitmapData.stride = 3 * m_Width
            Case Imaging.PixelFormat.Format8bppIndexed
                BitmapData.stride = m_Width
        End Select

        If (bGet) Then

            'chech the size of the array
            If (ArraySize1DByte(arPixel) < (BitmapData.stride * m_Height)) Then
                'realloc
                retStatus = AllocateArrayOfBytes(arPixel, BitmapData.stride * m_Height)
            End If

            If (retStatus = GdPictureStatus.OK) Then

                BitmapData.scan0 = Vb6VarPtr(arPixel)
                ' The pixel format is stored in the data block only on the read path; on the write
                ' path it reaches BitmapLockBits only as the separate argument.
                BitmapData.PixelFormat = nPixelFormat
                retStatus = BitmapLockBits(nBitmap, FilterRect, CInt(Imaging.ImageLockMode.UserInputBuffer Or Imaging.ImageLockMode.ReadOnly), nPixelFormat, BitmapData, True)

            End If

        Else

            BitmapData.scan0 = Vb6VarPtr(arPixel)
            retStatus = BitmapLockBits(nBitmap, FilterRect, CInt(Imaging.ImageLockMode.UserInputBuffer Or Imaging.ImageLockMode.WriteOnly), nPixelFormat, BitmapData, True)

        End If

        If (retStatus = GdPictureStatus.OK) Then
            retStatus = BitmapUnlockBits(nBitmap, BitmapData)
        End If

        Return retStatus

    End Function

    ''' <summary>
    ''' Runs one filter on a rectangular region and writes the result back in the image's original
    ''' pixel format. The region is copied as 32bpp PArgb into LoadData; neighbourhood filters also
    ''' get an untouched second copy, LoadDataC, to read from while LoadData is overwritten. The
    ''' parameters are passed to whichever filter needs them, and query filters report through
    ''' nOutputValue. Integer parameters come from CInt, which rounds halves to even, so an nFactor
    ''' of 2.5 arrives as 2.
    ''' </summary>
    Public Function ApplyFilter(ByVal nFilter As GdPictureFilter, ByVal nBitmap As Integer, ByVal nFactor As Double, ByRef FilterRect As RECT, ByRef oMatrix3x3xFilter As Matrix3x3xFilter, Optional ByVal nHue As Single = 0, Optional ByVal nSaturation As Single = 0.5F, Optional ByVal nLuminosity As Single = 1, Optional ByVal nParam1 As Double = 0, Optional ByVal nParam2 As Double = 0, Optional ByVal nParam3 As Double = 0, Optional ByRef nOutputValue As Double = 0) As GdPictureStatus

        Dim retStatus As GdPictureStatus = GdPictureStatus.OK
        If (m_CheckLicense AndAlso Not (CheckLicenseImageProc())) Then
            retStatus = GdPictureStatus.InvalidLicense
            Return retStatus
        End If

        ' Bit weights for packing 1bpp output. Entries 1 to 8 are filled below with 1, 2, 4 and so
        ' on up to 128; entry 0 is not used.
        Dim TABLE1(8) As Byte
        ' bNeedUpdateBmp marks the palette-only path. performGrayScaleCheck first records whether
        ' the palette is gray, and for fISGRAYSCALE it is overwritten with the pixel test's
        ' result. bNeedLockUnlock requests the final write-back through BitmapDataB.
        Dim bNeedLockUnlock, bNeedUpdateBmp, performGrayScaleCheck, performBlankCheck, performBitonalCheck As Boolean
        Dim DataPalette As ColorPaletteArgb
        Dim LoadDataC() As ColorArgb = Nothing

        Dim nNewBitmap, maxRowBytes As Integer
        Dim BitmapDataB As BitmapData
        Dim BitmapDataC As BitmapData
        Dim Max_Index, Current_Index, i, j, X As Integer

        bNeedLockUnlock = False
        bNeedUpdateBmp = False

        Dim LoadData() As ColorArgb = Nothing
        Dim BmpHeight, BmpWidth As Integer

        Dim NEw_PixelFormat As Imaging.PixelFormat
        Dim OLD_PixelFormat As Imaging.PixelFormat

        Dim bNegative1BPP As Boolean = False

        ' The full image size is used only to decide whether Twirl and MirrorRounded may blank the
        ' pixels they do not fill. The statuses of these two calls are not checked.
        GetHeight(nBitmap, BmpHeight)
        GetWidth(nBitmap, BmpWidth)
        DataPalette.Initialize()

        m_Height = CInt(FilterRect.Bottom)
        m_Width = CInt(FilterRect.RightRect)
        ' An empty or negative region skips all the work and returns OK. The query filters then
        ' report 0 through nOutputValue.
        If ((m_Height > 0) And (m_Width > 0)) Then

            OLD_PixelFormat = GetImagePixelFormat2(nBitmap)

            ' Inverting a 1bpp image is done by flipping its packed bits directly. The image stays
            ' 1bpp and no 32bpp conversion is needed.
            If ((OLD_PixelFormat = Imaging.PixelFormat.Format1bppIndexed) AndAlso (nFilter = GdPictureFilter.fNEGATIVE)) Then
                bNegative1BPP = True
            End If

            bNeedUpdateBmp = False
            ' Indexed images are normally expanded to 32bpp for filtering. The exception is an
            ' indexed image other than 1bpp, with a non-gray palette, under fNEGATIVE or
            ' fBRIGHTNESS. Both filters map each colour through a fixed table, so they are applied
            ' to the palette entries instead and the pixel indices stay as they are.
            If (IsPixelFormatIndexed(OLD_PixelFormat)) Then

                If (Not bNegative1BPP) Then

                    GetImagePaletteARGB(nBitmap, DataPalette)
                    ' HasGrayPalette's answer is kept in performGrayScaleCheck. Later, for an 8bpp
                    ' source, it decides whether the result is written back as gray levels or
                    ' re-quantized into a new palette.
                    performGrayScaleCheck = HasGrayPalette(DataPalette)

                    If (OLD_PixelFormat <> Imaging.PixelFormat.Format1bppIndexed) Then

                        If ((nFilter = GdPictureFilter.fNEGATIVE) Or (nFilter = GdPictureFilter.fBRIGHTNESS)) Then
                            If (Not performGrayScaleCheck) Then
                                'the 8bpp image has not a grayscale palette
                                bNeedUpdateBmp = True
                                NEw_PixelFormat = OLD_PixelFormat

                            Else
                                ' A gray palette still goes through 32bpp under these two filters,
                                ' because the gray write-back path can store the result directly
                                ' as new index values.
                                NEw_PixelFormat = Imaging.PixelFormat.Format32bppPArgb
                            End If
                        Else
                            NEw_PixelFormat = Imaging.PixelFormat.Format32bppPArgb
                        End If

                    Else
                        NEw_PixelFormat = Imaging.PixelFormat.Format32bppPArgb
                    End If

                Else
                    ' The result of the bit flip is returned at once, so none of the array
                    ' allocation, filtering or write-back below runs for this case.
                    retStatus = Negative1BPP(nBitmap, FilterRect)
                    Return retStatus
                End If
            Else
                NEw_PixelFormat = Imaging.PixelFormat.Format32bppPArgb
            End If

            ' The filters listed here read neighbours from a second, unmodified copy of the
            ' region. Pixels already rewritten in LoadData therefore cannot feed into the pixels
            ' computed after them. Filters not listed work in place on LoadData alone and never
            ' see LoadDataC.
            If (((nFilter = GdPictureFilter.fMATRIX) Or (nFilter = GdPictureFilter.fCONNECTION) Or (nFilter = GdPictureFilter.fERODE) Or
               (nFilter = GdPictureFilter.fDILATE) Or (nFilter = GdPictureFilter.fDILATE) Or (nFilter = GdPictureFilter.fENGRAVEMORE) Or (nFilter = GdPictureFilter.fEMBOSSMORE) Or
               (nFilter = GdPictureFilter.fCONTOUR) Or (nFilter = GdPictureFilter.fRELIEF) Or (nFilter = GdPictureFilter.fPIXELIZE) Or (nFilter = GdPictureFilter.fCOLORIZE) Or
               (nFilter = GdPictureFilter.fHWAVES) Or (nFilter = GdPictureFilter.fVWAVES) Or (nFilter = GdPictureFilter.fTWIRL) Or (nFilter = GdPictureFilter.fMIRRORROUNDED) Or (nFilter = GdPictureFilter.fSWIRL) Or
               (nFilter = GdPictureFilter.fDESPECKLE) Or (nFilter = GdPictureFilter.fDESPECKLEMORE) Or (nFilter = GdPictureFilter.fDILATEBLACK) Or (nFilter = GdPictureFilter.fREMOVEISOLATEDBLACK) Or (nFilter = GdPictureFilter.fERODEBLACK) Or (nFilter = GdPictureFilter.fFillHolesBLACK) Or (nFilter = GdPictureFilter.fREMOVELINES) Or (nFilter = GdPictureFilter.fAQUA) Or (nFilter = GdPictureFilter.fREMOVEISOLATEDBLACK2X2))) Then

                If (Not bNeedUpdateBmp) Then
                    ' LoadDataC holds width × height pixels. BitmapDataB is set up for it first
                    ' and then reused for LoadData below, with only scan0 changed.
                    retStatus = AllocateArrayOfColorARGB(LoadDataC, m_Height * m_Width)
                    If (retStatus = GdPictureStatus.OK) Then
                        BitmapDataB.Height = m_Height
                        BitmapDataB.Width = m_Width
                        BitmapDataB.PixelFormat = NEw_PixelFormat
                        BitmapDataB.stride = GetStrideNext32(BitmapDataB.Width, 32)
                        BitmapDataB.scan0 = Vb6VarPtr(LoadDataC)
                    End If
                End If

                If (retStatus = GdPictureStatus.OK) Then

                    Dim bpp8Lck As Integer = CInt(Imaging.ImageLockMode.UserInputBuffer Or Imaging.ImageLockMode.ReadOnly)
                    ' This read lock fills LoadDataC from the image before LoadData is filled.
                    ' Both arrays therefore start with identical pixels, which several filters
                    ' rely on.
                    retStatus = BitmapLockBits(nBitmap, FilterRect, bpp8Lck, NEw_PixelFormat, BitmapDataB, True)

                    If retStatus = GdPictureStatus.OK Then
                        retStatus = BitmapUnlockBits(nBitmap, BitmapDataB)
                    End If

                End If
            End If

            ' The working array is allocated only for the pixel path; the palette path touches no
            ' pixel data.
            If (Not bNeedUpdateBmp And (retStatus = GdPictureStatus.OK)) Then
                retStatus = AllocateArrayOfColorARGB(LoadData, m_Height * m_Width)
                If (retStatus = GdPictureStatus.OK) Then
                    BitmapDataB.Height = m_Height
                    BitmapDataB.Width = m_Width
                    BitmapDataB.PixelFormat = NEw_PixelFormat
                    BitmapDataB.stride = GetStrideNext32(BitmapDataB.Width, 32)
                    BitmapDataB.scan0 = Vb6VarPtr(LoadData)
                End If
            End If

            If (retStatus = GdPictureStatus.OK) Then

                ' IIf evaluates both branches and returns an Object, hence the CInt. On the
                ' palette path the lock has no user buffer, so this lock and unlock copy nothing.
                ' Otherwise the pair fills LoadData with the region in NEw_PixelFormat.
                Dim bpp8Lck As Integer = CInt(IIf(bNeedUpdateBmp, Imaging.ImageLockMode.ReadOnly, Imaging.ImageLockMode.UserInputBuffer Or Imaging.ImageLockMode.ReadOnly))
                retStatus = BitmapLockBits(nBitmap, FilterRect, bpp8Lck, NEw_PixelFormat, BitmapDataB, True)

                If retStatus = GdPictureStatus.OK Then
                    retStatus = BitmapUnlockBits(nBitmap, BitmapDataB)
                End If

                If (retStatus = GdPictureStatus.OK) Then

                    If (Not bNeedUpdateBmp) Then

                        ' Each filter reads and writes LoadData in place, sizing its work from
                        ' m_Width and m_Height. The three yes/no queries only set a flag, while
                        ' CountColor, TransparencyToBlue and AverageColor also return a number
                        ' through nOutputValue.
                        Select Case nFilter
                            Case GdPictureFilter.fSHARPEN
                                Sharpen(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fBLUR
                                Blurs(LoadData)
                            Case GdPictureFilter.fNEGATIVE
                                NegativeImage(LoadData)
                            Case GdPictureFilter.fDIFFUSE
                                Diffuse(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fSMOOTH
                                Smooth(LoadData)
                            Case GdPictureFilter.fEDGE
                                EdgeEnhance(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fCONTOUR
                                Contour(CInt(nFactor), LoadData, LoadDataC)
                            Case GdPictureFilter.fEMBOSS
                                Emboss(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fEMBOSSMORE
                                EmbossMore(CInt(nFactor), LoadData, LoadDataC)
                            Case GdPictureFilter.fENGRAVE
                                Engrave(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fENGRAVEMORE
                                EngraveMore(CInt(nFactor), LoadData, LoadDataC)
                            Case GdPictureFilter.fGRAYSCALE
                                Grayscale(LoadData)
                            Case GdPictureFilter.fRELIEF
                                Relief(LoadData, LoadDataC)
                            Case GdPictureFilter.fBRIGHTNESS
                                Brightness(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fPIXELIZE
                                Pixelize(CInt(nFactor), LoadData, LoadDataC)
                            Case GdPictureFilter.fSWAPBANK
                                SwapBank(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fCONTRAST
                                contrast(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fNEARESTCOLORBW
                                NearestColorBW(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fORDEREDDITHERBW
                                OrderedDitherBW(LoadData)
                            Case GdPictureFilter.fAQUA
                                Aqua(LoadData, LoadDataC)
                            Case GdPictureFilter.fDILATE
                                Dilate(LoadData, LoadDataC)
                            Case GdPictureFilter.fERODE
                                Erode(LoadData, LoadDataC)
                            Case GdPictureFilter.fCONNECTION
                                ConnectedContour(LoadData, LoadDataC)
                            Case GdPictureFilter.fSTRETCH
                                StretchHistogram(LoadData)
                            Case GdPictureFilter.fADDNOISE
                                AddNoise(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fSATURATION
                                Saturation(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fGAMMA
                                GammaCorrection(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fSCANLINE
                                Scanline(LoadData)
                            Case GdPictureFilter.fSOFTEN
                                Soften(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fCOLORIZE
                                Colorize(nHue, nSaturation, nLuminosity, LoadData, LoadDataC)
                            Case GdPictureFilter.fTRANSPARENCY
                                Transparency(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fISGRAYSCALE
                                performGrayScaleCheck = IsGrayscale(LoadData)
                            Case GdPictureFilter.fISBITONAL
                                performBitonalCheck = IsBitonal(LoadData, CInt(nParam1))
                            Case GdPictureFilter.fISBLANK
                                ' For a 1bpp source, IsBlank counts the pixels whose Red is 0 as
                                ' dark instead of computing a luminance for each pixel.
                                performBlankCheck = IsBlank(CSng(nParam1), OLD_PixelFormat = Imaging.PixelFormat.Format1bppIndexed, LoadData)
                            Case GdPictureFilter.fHWAVES
                                hwaves(nParam1, nParam2, LoadData, LoadDataC)
                            Case GdPictureFilter.fVWAVES
                                vWaves(nParam1, nParam2, LoadData, LoadDataC)
                            Case GdPictureFilter.fADJUSTRGB
                                AdjustRGB(CInt(nParam1), CInt(nParam2), CInt(nParam3), LoadData)
                            Case GdPictureFilter.fRedEyesCorrection
                                RedEyesCorrection(LoadData)
                            Case GdPictureFilter.fRedComponents
                                RedComponent(LoadData)
                            Case GdPictureFilter.fGreenComponents
                                GreenComponent(LoadData)
                            Case GdPictureFilter.fBlueComponents
                                BlueComponent(LoadData)
                            Case GdPictureFilter.fRedComponentsRemove
                                RedComponentRemove(LoadData)
                            Case GdPictureFilter.fGreenComponentsRemove
                                GreenComponentRemove(LoadData)
                            Case GdPictureFilter.fBlueComponentsRemove
                                BlueComponentRemove(LoadData)
                            Case GdPictureFilter.fRedComponentsScale
                                RedComponentScale(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fGreenComponentsScale
                                GreenComponentScale(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fBlueComponentsScale
                                BlueComponentScale(CInt(nFactor), LoadData)
                            Case GdPictureFilter.fTransparencyColor
                                TransparencyColor(CInt(nParam1), CInt(nFactor), LoadData)
                            Case GdPictureFilter.fSWAPCOLOR
                                SwapColor(CInt(nParam1), CInt(nParam2), nFactor, LoadData)
                            Case GdPictureFilter.fMATRIX
                                MatrixFilter(oMatrix3x3xFilter, LoadData, LoadDataC)
                            Case GdPictureFilter.fFIRE
                                Fire(LoadData)
                            Case GdPictureFilter.fTWIRL
                                ' Blanking unfilled pixels is allowed only when the region covers
                                ' the whole image. For a smaller region, the pixels the filter
                                ' leaves unfilled keep their original content.
                                If ((BmpHeight > m_Height) Or (BmpWidth > m_Width)) Then
                                    Twirl(nFactor, False, LoadData, LoadDataC)
                                Else
                                    Twirl(nFactor, True, LoadData, LoadDataC)
                                End If
                            Case GdPictureFilter.fMIRRORROUNDED
                                If ((BmpHeight > m_Height) Or (BmpWidth > m_Width)) Then
                                    MirrorRounded(False, LoadData, LoadDataC)
                                Else
                                    MirrorRounded(True, LoadData, LoadDataC)
                                End If
                            Case GdPictureFilter.fSWIRL
                                ' Swirl receives 0 for rMax, so it falls back to half the region's
                                ' diagonal. It also receives 0 for TranspColor.
                                Swirl(nFactor, 0, 0, LoadData, LoadDataC)
                            Case GdPictureFilter.fEQUALIZEINTENSITY
                                EqualizeHistoIntensity(LoadData)
                            Case GdPictureFilter.fCOUNTCOLOR
                                nOutputValue = CountColor(CInt(nParam1), LoadData)
                            Case GdPictureFilter.fDESPECKLE
                                Despeckle(LoadData, LoadDataC)
                            Case GdPictureFilter.fDILATEBLACK
                                DilateBlack(CInt(nFactor), LoadData, LoadDataC)
                            Case GdPictureFilter.fDESPECKLEMORE
                                DespeckleMore(LoadData, LoadDataC)
                            Case GdPictureFilter.fREMOVEISOLATEDBLACK
                                RemoveIsolatedBlack(LoadData, LoadDataC)
                            Case GdPictureFilter.fERODEBLACK
                                ErodeBlack(CInt(nFactor), LoadData, LoadDataC)
                            Case GdPictureFilter.fFillHolesBLACK
                                FillHoles(CInt(nFactor), LoadData, LoadDataC)
                            Case GdPictureFilter.fTRANSPARENCYTOBLUE
                                nOutputValue = TransparencyToBlue(LoadData)
                            Case GdPictureFilter.fAVERAGECOLOR
                                nOutputValue = AverageColor(LoadData)
                            Case GdPictureFilter.fREMOVELINES
                                RemoveLines(CInt(nFactor), CInt(nParam1), LoadData, LoadDataC)
                            Case GdPictureFilter.fREMOVEISOLATEDBLACK2X2
                                RemoveIsolatedBlack2x2x(LoadData, LoadDataC)
                            Case GdPictureFilter.fBURKEBW
                                BurkeBW(LoadData, CInt(nFactor))
                            Case GdPictureFilter.fSTUCKIBW
                                StuckiBW(LoadData, CInt(nFactor))
                            Case GdPictureFilter.fFLOYDSTEINBERGBW
                                FloydSteinbergBW(LoadData, CInt(nFactor))
                            Case GdPictureFilter.fHALO
                                HALO(LoadData, CInt(nParam1), CInt(nParam2), CInt(nParam3))
                            Case GdPictureFilter.fBCSG
                                BrightnessContrastSaturationGamma(CInt(nFactor), CInt(nParam1), CInt(nParam2), CInt(nParam3), LoadData)
                        End Select

                        ' Write-back is skipped for the three yes/no queries, so running them
                        ' never changes the image.
                        If ((retStatus = GdPictureStatus.OK) And
                            (nFilter <> GdPictureFilter.fISBLANK) And
                            (nFilter <> GdPictureFilter.fISGRAYSCALE) And
                            (nFilter <> GdPictureFilter.fISBITONAL)) Then

                            ' The filtered 32bpp data goes back in the source's format. A 1bpp
                            ' source is rebuilt by thresholding, a gray 8bpp source by storing one
                            ' gray level per pixel, and any other 8bpp source by re-quantizing.
                            ' Every remaining format is handled by the plain 32bpp write after
                            ' this Select.
                            Select Case OLD_PixelFormat
                                Case Imaging.PixelFormat.Format1bppIndexed
                                    BitmapDataC.Height = m_Height
                                    BitmapDataC.Width = m_Width
                                    ' Packed 1bpp rows: GetStrideNext32 with 1 bit per pixel gives
                                    ' the row length in bytes. The buffer holds that many bytes
                                    ' per row and starts at zero, so bits can simply be added.
                                    maxRowBytes = GetStrideNext32(BitmapDataC.Width, 1)
                                    BitmapDataC.stride = maxRowBytes
                                    Dim lOffset As Integer = maxRowBytes * m_Height
                                    Dim bw_bits() As Byte = Nothing
                                    ReDim bw_bits(lOffset - 1)
                                    BitmapDataC.scan0 = Vb6VarPtr(bw_bits)

                                    X = 0
                                    Current_Index = 0
                                    Max_Index = 9

                                    For i = 0 To 7
                                        TABLE1(i + 1) = CByte(2 ^ i)
                                    Next i

                                    For i = 1 To m_Height
                                        ' Max_Index restarts at 9 for every row and is decremented
                                        ' before use. The first pixel of each byte therefore gets
                                        ' TABLE1(8) = 128, the most significant bit, and the
                                        ' eighth gets TABLE1(1) = 1, after which the index wraps
                                        ' back to 9.
                                        Max_Index = 9
                                        For j = 1 To m_Width
                                            Max_Index = Max_Index - 1
                                            ' A pixel becomes a set bit when R + G + B exceeds
                                            ' 380. For example, (200, 100, 90) sums to 390 and
                                            ' sets its bit, while (120, 120, 120) sums to 360 and
                                            ' leaves it clear.
                                            If (CInt(LoadData(Current_Index).Blue) + LoadData(Current_Index).Red + LoadData(Current_Index).Green > 380) Then
                                                ' The byte within the row is ceil(j / 8) − 1,
                                                ' computed as −Int(−(j / 8)) − 1. Column j = 9 gives
                                                ' Int(−1.125) = −2, so the byte is 2 − 1 = 1, the
                                                ' row's second byte. Adding the weight is safe
                                                ' because each bit of the zeroed buffer is added at
                                                ' most once.
                                                X = CInt(maxRowBytes * (i - 1) - Int(-(j / 8)) - 1)
                                                bw_bits(X) = bw_bits(X) + TABLE1(Max_Index)
                                            End If
                                            If (Max_Index = 1) Then Max_Index = 9
                                            Current_Index = Current_Index + 1
                                        Next j
                                    Next i

                                    ' A WriteOnly lock on the packed buffer with format 1bpp
                                    ' copies the new bits into the image when the unlock runs.
                                    retStatus = BitmapLockBits(nBitmap, FilterRect, CInt(Imaging.ImageLockMode.UserInputBuffer Or Imaging.ImageLockMode.WriteOnly), Imaging.PixelFormat.Format1bppIndexed, BitmapDataC, True)
                                    If (retStatus = GdPictureStatus.OK) Then
                                        retStatus = BitmapUnlockBits(nBitmap, BitmapDataC)
                                    End If

                                    bw_bits = Nothing

                                Case Imaging.PixelFormat.Format8bppIndexed

                                    ' Gray palette case: each filtered pixel's Blue value is
                                    ' stored directly as its 8-bit pixel value, so a pixel with
                                    ' Blue 130 gets index 130. Rows are packed with a stride equal
                                    ' to the width.
                                    If (performGrayScaleCheck) Then
                                        BitmapDataC.Height = m_Height
                                        BitmapDataC.Width = m_Width
                                        maxRowBytes = m_Width
                                        BitmapDataC.stride = maxRowBytes
                                        Dim lOffset As Integer = maxRowBytes * m_Height
                                        Dim gray_bytes() As Byte = Nothing
                                        ReDim gray_bytes(lOffset - 1)
                                        BitmapDataC.scan0 = Vb6VarPtr(gray_bytes)
                                        Current_Index = 0
                                        For i = 1 To m_Height
                                            For j = 1 To m_Width
                                                gray_bytes(Current_Index) = LoadData(Current_Index).Blue
                                                Current_Index = Current_Index + 1
                                            Next j
                                        Next i
                                        retStatus = BitmapLockBits(nBitmap, FilterRect, CInt(Imaging.ImageLockMode.UserInputBuffer Or Imaging.ImageLockMode.WriteOnly), Imaging.PixelFormat.Format8bppIndexed, BitmapDataC, True)
                                        If (retStatus = GdPictureStatus.OK) Then
                                            retStatus = BitmapUnlockBits(nBitmap, BitmapDataC)
                                        End If
                                        gray_bytes = Nothing

                                    Else

                                        Dim lPaletteB As ColorPalette = Nothing
                                        ' Non-gray palette case: the filtered pixels are first
                                        ' written into the image with a 32bpp lock. Quantization
                                        ' then builds a new 256-colour image, which
                                        ' UpdateGdPictureImage swaps in when quantization
                                        ' succeeds. If quantization fails, the status stays OK and
                                        ' the image keeps the result of the 32bpp write.
                                        retStatus = BitmapLockBits(nBitmap, FilterRect, CInt(Imaging.ImageLockMode.UserInputBuffer Or Imaging.ImageLockMode.WriteOnly), NEw_PixelFormat, BitmapDataB, True)
                                        If (retStatus = GdPictureStatus.OK) Then
                                            retStatus = BitmapUnlockBits(nBitmap, BitmapDataB)
                                        End If
                                        If (retStatus = GdPictureStatus.OK) Then
                                            If (Quantization(nBitmap, nNewBitmap, 256, lPaletteB, False, Nothing, True) = GdPictureStatus.OK) Then
                                                nBitmap = UpdateGdPictureImage(nBitmap, nNewBitmap)
                                            End If
                                        End If

                                    End If

                                Case Else
                                    ' Any other source format, such as 24bpp or 32bpp, is written
                                    ' back through the 32bpp lock that follows this Select.
                                    bNeedLockUnlock = True
                            End Select
                        End If
                    Else
                        If (retStatus = GdPictureStatus.OK) Then
                            ' Palette path: only the colour table changes. NegativeImageP inverts
                            ' each entry, BrightnessP rescales it, and SetImagePaletteARGB stores
                            ' the table; the pixel indices are untouched.
                            Select Case nFilter
                                Case GdPictureFilter.fNEGATIVE
                                    NegativeImageP(DataPalette)
                                Case GdPictureFilter.fBRIGHTNESS
                                    BrightnessP(CInt(nFactor), DataPalette, LoadData)
                            End Select

                            retStatus = SetImagePaletteARGB(nBitmap, DataPalette)
                            If (retStatus = GdPictureStatus.OK) Then bNeedLockUnlock = True

                        Else
                            bNeedLockUnlock = False
                        End If
                    End If

                    If (bNeedLockUnlock) Then
                        ' On the palette path the lock has no user buffer, so this pair only
                        ' acquires and releases the region. On the pixel path, the user-buffer
                        ' write copies LoadData into the image when the unlock runs.
                        Dim bpp32Lck As Integer = CInt(IIf(bNeedUpdateBmp, Imaging.ImageLockMode.WriteOnly, Imaging.ImageLockMode.UserInputBuffer Or Imaging.ImageLockMode.WriteOnly))
                        retStatus = BitmapLockBits(nBitmap, FilterRect, bpp32Lck, NEw_PixelFormat, BitmapDataB, True)
                        If (retStatus = GdPictureStatus.OK) Then
                            retStatus = BitmapUnlockBits(nBitmap, BitmapDataB)
                        End If
                    End If
                End If
            End If
        End If

        ' Both work arrays are shrunk to zero length once the image has been updated, so the large
        ' pixel arrays are not held any longer. Early failures that reach this point pass through
        ' here too.
        Array.Resize(LoadData, 0)
        Array.Resize(LoadDataC, 0)

        ' Query results become 1 or 0 here. A failed status also reports 0, so a caller must check
        ' the returned status before it trusts a 0.
        If (nFilter = GdPictureFilter.fISGRAYSCALE Or nFilter = GdPictureFilter.fISBLANK Or nFilter = GdPictureFilter.fISBITONAL) Then
            nOutputValue = 0
            Select Case nFilter
                Case GdPictureFilter.fISGRAYSCALE
                    If (retStatus = GdPictureStatus.OK) Then
                        If (performGrayScaleCheck) Then
                            nOutputValue = 1
                        End If
                    End If
                Case GdPictureFilter.fISBLANK
                    If (retStatus = GdPictureStatus.OK) Then
                        If (performBlankCheck) Then
                            nOutputValue = 1
                        End If
                    End If
                Case GdPictureFilter.fISBITONAL
                    If (retStatus = GdPictureStatus.OK) Then
                        If (performBitonalCheck) Then
                            nOutputValue = 1
                        End If
                    End If
            End Select
        End If

        Return retStatus

    End Function


    ''' <summary>
    ''' Inverts a 1bpp region by reading its packed bits into a byte buffer, applying Not to every
    ''' byte and writing the buffer back. Each pixel's index flips between 0 and 1 while the palette
    ''' stays the same, so every pixel changes to the palette's other colour.
    ''' </summary>
    Private Function Negative1BPP(ByVal nBitmap As Integer, ByRef FilterRect As RECT) As GdPictureStatus

        Dim bImageBuffer(0) As Byte
        Dim BitmapData As BitmapData

        Dim BmpHeight As Integer = CInt(FilterRect.Bottom)
        Dim BmpWidth As Integer = CInt(FilterRect.RightRect)
        Dim X As Integer
        Dim retStatus As GdPictureStatus = GdPictureStatus.OK

        BitmapData.PixelFormat = Imaging.PixelFormat.Format1bppIndexed
        ' Row length for 1 bit per pixel; the buffer below holds stride × height bytes.
        BitmapData.stride = GetStrideNext32(BmpWidth, 1)

        retStatus = AllocateArrayOfBytes(bImageBuffer, BitmapData.stride * BmpHeight)
        If (retStatus = GdPictureStatus.OK) Then

            BitmapData.scan0 = Vb6VarPtr(bImageBuffer)
            ' This read lock copies the region's packed bits into bImageBuffer, and the unlock
            ' that follows releases the region before the inversion.
            retStatus = BitmapLockBits(nBitmap, FilterRect, CInt(Imaging.ImageLockMode.UserInputBuffer Or Imaging.ImageLockMode.ReadOnly), Imaging.PixelFormat.Format1bppIndexed, BitmapData, True)

            If (retStatus = GdPictureStatus.OK) Then
                retStatus = BitmapUnlockBits(nBitmap, BitmapData)

                If (retStatus = GdPictureStatus.OK) Then

                    'filter
                    For X = LBound(bImageBuffer) To UBound(bImageBuffer)
                        ' Not on a Byte flips all eight bits, so 11110000 becomes 00001111 and all
                        ' eight pixels in that byte change index.
                        bImageBuffer(X) = CByte((Not bImageBuffer(X)))
                    Next

                    ' The same BitmapData is reused, now pointing at the inverted buffer, as a
                    ' WriteOnly user buffer. The bits are copied back into the image when the
                    ' unlock runs.
                    retStatus = BitmapLockBits(nBitmap, FilterRect, CInt(Imaging.ImageLockMode.UserInputBuffer Or Imaging.ImageLockMode.WriteOnly), Imaging.PixelFormat.Format1bppIndexed, BitmapData, True)

                    If (retStatus = GdPictureStatus.OK) Then
                        retStatus = BitmapUnlockBits(nBitmap, BitmapData)
                    End If

                End If

            End If

        End If

        Return retStatus

    End Function


    ''' <summary>
    ''' Makes pixels close to a given colour fully transparent. The colour is an ARGB Integer split
    ''' through Color.FromArgb, and its alpha is ignored; Col_A holds its green component.
    ''' nThreshold runs from 0 to 100. The tolerance on the summed absolute B, G and R differences
    ''' is Int(768 − 7.68 × nThreshold), so 100 gives 0 and 90 gives Int(76.8) = 76.
    ''' </summary>
    Private Sub TransparencyColor(ByVal TransparencyColor As Integer, ByVal nThreshold As Double, ByRef iDATA() As ColorArgb)

        Dim z As Integer
        Dim nTolerance As Integer
        Dim sValue As Integer
        Dim Col_B As Byte
        Dim Col_A As Byte
        Dim Col_R As Byte

        nTolerance = CInt(Int(768 - (7.68 * nThreshold)))

        Col_R = System.Drawing.Color.FromArgb(TransparencyColor).R
        Col_A = System.Drawing.Color.FromArgb(TransparencyColor).G
        Col_B = System.Drawing.Color.FromArgb(TransparencyColor).B

        ' A zero tolerance compares the channels exactly. A threshold of 0 gives a tolerance of
        ' 768, above the largest possible sum of 765, so every pixel turns transparent.
        If (nTolerance = 0) Then
            For z = 0 To m_Width * m_Height - 1
                With iDATA(z)
                    If (.Blue = Col_B) Then
                        If (.Green = Col_A) Then
                            If (.Red = Col_R) Then
                                .Alpha = 0
                            End If
                        End If
                    End If
                End With
            Next
        Else
            For z = 0 To m_Width * m_Height - 1
                With iDATA(z)
                    ' Example with tolerance 76 and target (R 200, G 100, B 50): the pixel (210,
                    ' 90, 60) differs by 10 + 10 + 10 = 30 and becomes transparent. (250, 100, 50)
                    ' differs by 50 and also does, while (200, 180, 50) differs by 80 and keeps
                    ' its alpha.
                    sValue = (Math.Abs(CInt(.Blue) - Col_B) + Math.Abs(CInt(.Green) - Col_A) + Math.Abs(CInt(.Red) - Col_R))
                    If (sValue <= nTolerance) Then .Alpha = 0
                End With
            Next
        End If

    End Sub

    ''' <summary>
    ''' Counts the pixels exactly equal to ColorValue in all four channels and returns the count as
    ''' a Double; ApplyFilter stores it in nOutputValue. The region holds 32bpp premultiplied data,
    ''' so partly transparent pixels have their colour channels scaled by alpha. ColorValue must be
    ''' given in that form to match them.
    ''' </summary>
    Private Function CountColor(ByVal ColorValue As Integer, ByRef iDATA() As ColorArgb) As Double

        Dim z As Integer
        Dim Col_B, Col_G, Col_R, Col_A As Byte
        Col_R = System.Drawing.Color.FromArgb(ColorValue).R
        Col_G = System.Drawing.Color.FromArgb(ColorValue).G
        Col_B = System.Drawing.Color.FromArgb(ColorValue).B
        Col_A = System.Drawing.Color.FromArgb(ColorValue).A

        CountColor = 0
        For z = 0 To m_Width * m_Height - 1
            With iDATA(z)
                If (.Blue = Col_B) AndAlso (.Green = Col_G) AndAlso (.Red = Col_R) AndAlso (.Alpha = Col_A) Then
                    CountColor = CountColor + 1
                End If
            End With
        Next

    End Function

    ''' <summary>
    ''' Averages each channel over the region and returns the mean colour as an ARGB Integer from
    ''' Color.ToArgb, widened to Double. CByte rounds each mean to the nearest integer with halves
    ''' going to even, so a mean of 127.5 becomes 128 and 126.5 becomes 126. The divisor is positive
    ''' because ApplyFilter runs filters only on a non-empty region.
    ''' </summary>
    Private Function AverageColor(ByRef iDATA() As ColorArgb) As Double

        Dim z As Integer
        Dim TotalB, TotalA, TotalG, TotalR As Double
        Dim iAverageR, iAverageG, iAverageB, iAverageA As Byte
        Dim nPixelsCount As Integer

        nPixelsCount = m_Width * m_Height
        For z = 0 To (nPixelsCount - 1)
            With iDATA(z)
                TotalB = TotalB + .Blue
                TotalG = TotalG + .Green
                TotalR = TotalR + .Red
                TotalA = TotalA + .Alpha
            End With
        Next
        iAverageA = CByte(TotalA / nPixelsCount)
        iAverageR = CByte(TotalR / nPixelsCount)
        iAverageG = CByte(TotalG / nPixelsCount)
        iAverageB = CByte(TotalB / nPixelsCount)

        Return System.Drawing.Color.FromArgb(iAverageA, iAverageR, iAverageG, iAverageB).ToArgb

    End Function

    ''' <summary>
    ''' Replaces the pixels that match nColorSrc with nColorDest, alpha included. The tolerance on
    ''' the summed absolute differences of B, G, R and A is Int(1024 − 10.24 × nThreshold). A
    ''' threshold of 100 means an exact match and 95 gives Int(51.2) = 51. A threshold of 0 gives
    ''' 1024, above the largest possible sum of 1020, so every pixel is replaced. The _A variables
    ''' hold green.
    ''' </summary>
    Private Sub SwapColor(ByVal nColorSrc As Integer, ByVal nColorDest As Integer, ByVal nThreshold As Double, ByRef iDATA() As ColorArgb)

        Dim z, sValue, nTolerance As Integer
        Dim colSrc_B, colSrc_A, colSrc_R, colSrc_Al As Byte
        Dim colDest_B, colDest_A, colDest_R, colDest_Al As Byte

        colSrc_R = System.Drawing.Color.FromArgb(nColorSrc).R
        colSrc_A = System.Drawing.Color.FromArgb(nColorSrc).G
        colSrc_B = System.Drawing.Color.FromArgb(nColorSrc).B
        colSrc_Al = System.Drawing.Color.FromArgb(nColorSrc).A

        colDest_R = System.Drawing.Color.FromArgb(nColorDest).R
        colDest_A = System.Drawing.Color.FromArgb(nColorDest).G
        colDest_B = System.Drawing.Color.FromArgb(nColorDest).B
        colDest_Al = System.Drawing.Color.FromArgb(nColorDest).A

        nTolerance = CInt(Int(1024 - (10.24 * nThreshold)))

        If (nTolerance = 0) Then
            For z = 0 To m_Width * m_Height - 1
                With iDATA(z)
                    If (.Blue = colSrc_B) AndAlso (.Green = colSrc_A) AndAlso (.Red = colSrc_R) AndAlso (.Alpha = colSrc_Al) Then
                        .Blue = colDest_B : .Green = colDest_A : .Red = colDest_R
                        .Alpha = colDest_Al
                    End If
                End With
            Next
        Else
            For z = 0 To m_Width * m_Height - 1
                With iDATA(z)
                    sValue = (Math.Abs(CInt(.Blue) - colSrc_B) + Math.Abs(CInt(.Green) - colSrc_A) + Math.Abs(CInt(.Red) - colSrc_R) + Math.Abs(CInt(.Alpha) - colSrc_Al))
                    If (sValue <= nTolerance) Then
                        .Blue = colDest_B : .Green = colDest_A : .Red = colDest_R
                        .Alpha = colDest_Al
                    End If
                End With
            Next
        End If

    End Sub

    ''' <summary>
    ''' Shifts every pixel's alpha by nTransparency, which may be negative, and clamps the result to
    ''' 0–255. Alpha 200 plus 80 gives 255, and alpha 30 minus 50 gives 0. The colour channels are
    ''' left as they are.
    ''' </summary>
    Private Sub Transparency(ByVal nTransparency As Integer, ByRef iDATA() As ColorArgb)

        Dim Col_A, z As Integer
        For z = 0 To (m_Width * m_Height - 1)
            With iDATA(z)
                Col_A = (.Alpha + nTransparency)
                If (Col_A <= 255) And (Col_A >= 0) Then
                    .Alpha = CByte(Col_A)
                ElseIf (Col_A > 255) Then
                    .Alpha = 255
                Else
                    .Alpha = 0
                End If
            End With
        Next z
    End Sub

    ''' <summary>
    ''' Inverts the colour channels through a lookup table; Not on a Byte gives 255 − x, so 0
    ''' becomes 255 and 100 becomes 155. Alpha is kept. Y only counts the pixels down while z walks
    ''' the array forward.
    ''' </summary>
    Private Sub NegativeImage(ByRef iDATA() As ColorArgb)

        Dim X, Y, z As Integer
        Dim LUT(255) As Byte

        z = 0
        For X = 0 To 255
            LUT(X) = Not CByte(X)
        Next

        For Y = (m_Width * m_Height) To 1 Step -1
            With iDATA(z)
                .Blue = LUT(.Blue)
                .Green = LUT(.Green)
                .Red = LUT(.Red)
            End With
            z = z + 1
        Next

    End Sub

    ''' <summary>
    ''' Paints every fully transparent pixel pure blue (B 255, G 0, R 0) and leaves its alpha at 0.
    ''' Returns how many pixels it changed, which ApplyFilter passes out through nOutputValue.
    ''' </summary>
    Private Function TransparencyToBlue(ByRef iDATA() As ColorArgb) As Double

        Dim z As Integer
        Dim nCount As Double
        For z = 0 To (m_Width * m_Height) - 1
            With iDATA(z)
                If (.Alpha = 0) Then
                    .Blue = 255 : .Green = 0 : .Red = 0
                    nCount = nCount + 1
                End If
            End With
        Next

        Return nCount

    End Function

    ''' <summary>
    ''' Warms the pixels whose Blue is at least their Red. Red first gains the mean of R, G and B;
    ''' Blue then becomes the distance between the new Red and the new mean. For (R 60, G 90, B
    ''' 120), the mean 90 makes R 150, and the new mean of 120 makes B 30, giving (150, 90, 30). All
    ''' other pixels only pass through the clamps, and Green never changes.
    ''' </summary>
    Private Sub Fire(ByRef iDATA() As ColorArgb)
        Dim z As Integer
        Dim Col_B, Col_G, Col_R As Integer
        For z = 0 To (m_Width * m_Height) - 1
            With iDATA(z)
                Col_B = .Blue
                Col_G = .Green
                Col_R = .Red
                If (Col_B >= Col_R) Then
                    Col_R = CInt(Col_R + ((Col_R + Col_G + Col_B) / 3))
                    Col_B = CInt(Math.Abs(Col_R - ((Col_R + Col_G + Col_B) / 3)))
                End If
                If (Col_R < 0) Then Col_R = 0
                If (Col_R > 255) Then Col_R = 255
                If (Col_G < 0) Then Col_G = 0
                If (Col_G > 255) Then Col_G = 255
                If (Col_B < 0) Then Col_B = 0
                If (Col_B > 255) Then Col_B = 255
                .Blue = CByte(Col_B) : .Green = CByte(Col_G) : .Red = CByte(Col_R)
            End With
        Next z

    End Sub

    ''' <summary>
    ''' Palette version of NegativeImage. It inverts R, G and B of the first palette.Count entries
    ''' with the same 255 − x table, so every pixel using an entry changes colour without any pixel
    ''' data being touched.
    ''' </summary>
    Private Sub NegativeImageP(ByRef palette As ColorPaletteArgb)

        Dim X, z As Integer
        Dim LUT(255) As Byte

        z = 0
        For X = 0 To 255
            LUT(X) = Not CByte(X)
        Next
        For z = 0 To palette.Count - 1
            With palette.Entries(z)
                .Blue = LUT(.Blue)
                .Green = LUT(.Green)
                .Red = LUT(.Red)
            End With
        Next

    End Sub

    ''' <summary>
    ''' Multiplies the red channel by nFactor and caps the result at 255. ApplyFilter passes
    ''' CInt(nFactor), so only whole factors arrive here. Factor 2 turns 100 into 200 and 150 into
    ''' 255, and factor 0 clears the channel.
    ''' </summary>
    Private Sub RedComponentScale(ByVal nFactor As Single, ByRef iDATA() As ColorArgb)
        Dim z, iValue As Integer
        For z = 0 To (m_Width * m_Height) - 1
            With iDATA(z)
                iValue = CInt(.Red * nFactor)
                If (iValue > 255) Then iValue = 255
                .Red = CByte(iValue)
            End With
        Next z
    End Sub

    ''' <summary>
    ''' Blue counterpart of RedComponentScale, with the same whole-number factor from ApplyFilter
    ''' and the same cap at 255.
    ''' </summary>
    Private Sub BlueComponentScale(ByVal nFactor As Single, ByRef iDATA() As ColorArgb)
        Dim z, iValue As Integer
        For z = 0 To (m_Width * m_Height) - 1
            With iDATA(z)
                iValue = CInt(.Blue * nFactor)
                If (iValue > 255) Then iValue = 255
                .Blue = CByte(iValue)
            End With
        Next z
    End Sub

    ''' <summary>
    ''' Green counterpart of RedComponentScale, with the same whole-number factor from ApplyFilter
    ''' and the same cap at 255.
    ''' </summary>
    Private Sub GreenComponentScale(ByVal nFactor As Single, ByRef iDATA() As ColorArgb)
        Dim z, iValue As Integer
        For z = 0 To (m_Width * m_Height) - 1
            With iDATA(z)
                iValue = CInt(.Green * nFactor)
                If (iValue > 255) Then iValue = 255
                .Green = CByte(iValue)
            End With
        Next z
    End Sub

    ''' <summary>
    ''' Keeps only red by zeroing blue and green; alpha is untouched. The Green and Blue versions
    ''' below follow the same pattern.
    ''' </summary>
    Private Sub RedComponent(ByRef iDATA() As ColorArgb)
        Dim z As Integer
        For z = 0 To (m_Width * m_Height) - 1
            With iDATA(z)
                .Blue = 0 : .Green = 0
            End With
        Next z
    End Sub

    Private Sub GreenComponent(ByRef iDATA() As ColorArgb)
        Dim z As Integer
        For z = 0 To (m_Width * m_Height) - 1
            With iDATA(z)
                .Blue = 0 : .Red = 0
            End With
        Next z
    End Sub

    Private Sub BlueComponent(ByRef iDATA() As ColorArgb)
        Dim z As Integer
        For z = 0 To (m_Width * m_Height) - 1
            With iDATA(z)
                .Red = 0 : .Green = 0
            End With
        Next z
    End Sub

    ''' <summary>
    ''' Clears only the red channel and keeps green, blue and alpha; the two methods that follow do
    ''' the same for green and blue.
    ''' </summary>
    Private Sub RedComponentRemove(ByRef iDATA() As ColorArgb)
        Dim z As Integer
        For z = 0 To (m_Width * m_Height) - 1
            iDATA(z).Red = 0
        Next z
    End Sub

    Private Sub GreenComponentRemove(ByRef iDATA() As ColorArgb)
        Dim z As Integer
        For z = 0 To (m_Width * m_Height) - 1
            iDATA(z).Green = 0
        Next z
    End Sub

    Private Sub BlueComponentRemove(ByRef iDATA() As ColorArgb)
        Dim z As Integer
        For z = 0 To (m_Width * m_Height) - 1
            iDATA(z).Blue = 0
        Next z
    End Sub

    ''' <summary>
    ''' Neutralises strongly red pixels. A pixel qualifies when Red is at least 60 and exceeds 1.5 ×
    ''' its luminance, the value 0.299 R + 0.587 G + 0.114 B rounded to a byte, and Blue or Green is
    ''' below that luminance. It then becomes gray at the mean of its Blue and Green. For (R 200, G
    ''' 40, B 40), the luminance 87.84 rounds to 88 and 200 &gt; 132, so the pixel becomes (40, 40,
    ''' 40).
    ''' </summary>
    Private Sub RedEyesCorrection(ByRef iDATA() As ColorArgb)

        Dim z As Integer
        Dim lLuminosity As Byte
        For z = 0 To (m_Width * m_Height) - 1
            With iDATA(z)
                If (.Red >= 60) Then
                    lLuminosity = CByte(.Blue * 0.114 + .Green * 0.587 + .Red * 0.299)
                    If (.Red > lLuminosity * 1.5) Then
                        If (.Blue < lLuminosity) Or (.Green < lLuminosity) Then
                            .Red = CByte((CLng(.Blue) + .Green) / 2)
                            .Blue = .Red : .Green = .Red
                        End If
                    End If
                End If
            End With
        Next z

    End Sub

    ''' <summary>
    ''' Returns True when every pixel has Red = Green = Blue, ignoring alpha. On the first mismatch,
    ''' z is set to nPixels, which ends the For loop early because Next then moves z past the limit.
    ''' </summary>
    Private Function IsGrayscale(ByRef iDATA() As ColorArgb) As Boolean
        'check if the image is grayscale or not
        Dim nPixels, z As Integer
        nPixels = m_Width * m_Height
        IsGrayscale = True
        For z = 0 To nPixels - 1
            With iDATA(z)
                If Not ((.Red = .Blue) And (.Red = .Green)) Then
                    IsGrayscale = False
                    z = nPixels
                End If
            End With
        Next
    End Function

    ''' <summary>
    ''' Decides whether the region is essentially black and white, judging each pixel by its R + G +
    ''' B sum, which runs from 0 to 765. Threshold is capped at 765.
    ''' </summary>
    Private Function IsBitonal(ByRef iDATA() As ColorArgb, ByVal Threshold As Integer) As Boolean

        Dim z, Res, nbPixels, Dist, Med As Integer
        Dim CoeffRatio As Double

        z = 0
        IsBitonal = True
        If (Threshold > 765) Then Threshold = 765
        If (Threshold > 765) Then Threshold = 765

        ' A threshold of 0 demands pure pixels: the first sum other than 0 or 765 makes the result
        ' False, and the same z-jump ends the loop.
        If Threshold = 0 Then
            Do While z < (m_Width * m_Height)
                With iDATA(z)
                    Res = CInt(.Red) + .Green + .Blue
                    If (Res <> 0) And (Res <> 765) Then
                        IsBitonal = False : z = m_Width * m_Height
                    End If
                End With
                z = z + 1
            Loop
        Else
            ' Otherwise a pixel counts when its sum lies within Threshold of 0 or of 765. The
            ' region is bitonal when the percentage of counted pixels reaches (765 − Threshold) /
            ' 7.65. With Threshold 153, pixels with sums of 153 or less, or 612 or more, count,
            ' and at least 612 / 7.65 = 80 % of pixels must count.
            nbPixels = 0
            Do While z < (m_Width * m_Height)
                With iDATA(z)
                    Res = CInt(.Red) + .Green + .Blue
                    Dist = Math.Abs(765 - Res)
                    Med = Res
                    If (Dist <= Threshold) Or (Med <= Threshold) Then
                        nbPixels = nbPixels + 1
                    End If
                End With
                z = z + 1
            Loop
            ' CoeffRatio is the percentage of counted pixels, from 0 to 100. A larger Threshold
            ' both widens the two bands and lowers the percentage required.
            CoeffRatio = nbPixels / (m_Width * m_Height) * 100
            IsBitonal = ((765 - Threshold) / 7.65 <= CoeffRatio)
        End If

    End Function

    ''' <summary>
    ''' Reports the region as blank when the share of light pixels, rounded to one decimal, exceeds
    ''' nConfidence percent. In colour, a pixel is dark when its luminance 0.299 R + 0.587 G + 0.114
    ''' B is below 140; for a 1bpp source, when its Red is 0. For example, 10 000 pixels with 150
    ''' dark give 98.5 % light: blank at confidence 98, but not at 98.5 or 99.
    ''' </summary>
    Private Function IsBlank(ByVal nConfidence As Single, ByVal BW As Boolean, ByRef iDATA() As ColorArgb) As Boolean

        'check if the image is blank or not
        'nConfidence = confidence ratio 0 to 100%
        Dim z, y As Integer
        Dim l As Double
        Dim DataEmpty As Boolean
        y = 0
        If Not BW Then
            For z = 0 To (m_Width * m_Height) - 1
                With iDATA(z)
                    l = .Red * 0.299 + .Green * 0.587 + .Blue * 0.114
                    If (l < 140) Then y = y + 1
                End With
            Next
        Else
            For z = 0 To (m_Width * m_Height) - 1
                If (iDATA(z).Red = 0) Then y = y + 1
            Next
        End If
        ' Math.Round here rounds a midpoint to the even digit, so 98.25 becomes 98.2 before the
        ' comparison.
        DataEmpty = (Math.Round(100 - (y / (m_Width * m_Height) * 100), 1) > nConfidence)
        IsBlank = DataEmpty
    End Function

    ''' <summary>
    ''' Applies brightness, contrast, saturation and gamma in that order, each on the previous
    ''' step's output. A step is skipped at its neutral value: 0 for the first three and 100 for
    ''' gamma. The order matters, because the contrast step measures the mean gray after brightness
    ''' has already shifted it.
    ''' </summary>
    Private Sub BrightnessContrastSaturationGamma(ByVal B As Integer, ByVal C As Integer, ByVal S As Integer, ByVal G As Integer, ByRef iDATA() As ColorArgb)
        If (B <> 0) Then Brightness(B, iDATA)
        If (C <> 0) Then contrast(C, iDATA)
        If (S <> 0) Then Saturation(S, iDATA)
        If (G <> 100) Then GammaCorrection(G, iDATA)
    End Sub

    ''' <summary>
    ''' Scales R, G and B by (Factor + 100) / 100 through a 256-entry table, rounding up and
    ''' clamping. Factor 20 gives 1.2, so 100 becomes 120 and 213 becomes ceiling(255.6) = 256,
    ''' clamped to 255. Factor −100 gives 0 and turns every pixel black. Alpha is kept.
    ''' </summary>
    Private Sub Brightness(ByVal Factor As Integer, ByRef iDATA() As ColorArgb)

        'brightness proc
        Dim si_Br As Integer
        Dim X, z As Integer
        Dim fBr As Double
        Dim LUT(255) As Byte

        z = 0 : fBr = (Factor + 100) / 100

        For X = 0 To 255
            si_Br = CInt(Math.Ceiling(X * fBr))
            If (si_Br > 255) Then si_Br = 255
            If (si_Br < 0) Then si_Br = 0
            LUT(X) = CByte(si_Br)
        Next

        ' The order of the width and height loops does not matter here: z simply walks all width ×
        ' height entries once.
        For X = 1 To m_Width
            For Y As Integer = 1 To m_Height
                With iDATA(z)
                    .Red = LUT(.Red)
                    .Green = LUT(.Green)
                    .Blue = LUT(.Blue)
                End With
                z = z + 1
            Next
        Next X

    End Sub

    ''' <summary>
    ''' Builds the same table as Brightness but applies it to the palette entries instead of the
    ''' pixels, so every pixel using an entry is brightened at once.
    ''' </summary>
    Private Sub BrightnessP(ByVal Factor As Integer, ByRef palette As ColorPaletteArgb, ByRef iDATA() As ColorArgb)

        Dim si_Br As Integer
        Dim X, z As Integer
        Dim fBr As Double
        Dim LUT(255) As Byte

        z = 0 : fBr = (Factor + 100) / 100

        For X = 0 To 255
            si_Br = CInt(Math.Ceiling(X * fBr))
            If (si_Br > 255) Then si_Br = 255
            If (si_Br < 0) Then si_Br = 0
            LUT(X) = CByte(si_Br)
        Next

        For z = 0 To palette.Count - 1
            With palette.Entries(z)
                .Red = LUT(.Red)
                .Green = LUT(.Green)
                .Blue = LUT(.Blue)
            End With
        Next z

    End Sub

    ''' <summary>
    ''' Draws alternating light and dark lines. In each pair of rows, the first row is brightened by
    ''' 20 % and the second darkened by 20 %, both through lookup tables. A value of 200 becomes 240
    ''' on the light row and 160 on the dark row, while 250 × 1.2 = 300 is capped at 255.
    ''' </summary>
    Private Sub Scanline(ByRef iDATA() As ColorArgb)

        Dim z, Per As Integer
        Dim nR1, nR2 As Single
        Dim Pixelcol As Integer

        Dim LUT(255) As Byte
        Dim LUT2(255) As Byte

        Pixelcol = 0
        Per = 20
        Dim nFactor As Integer = 20
        nR1 = CSng(1 + (nFactor / 100))
        nR2 = CSng(1 + (-Per / 100))
        For z = 0 To 255
            If (z * nR1) > 255 Then LUT(z) = 255 Else LUT(z) = CByte((z * nR1))
            If (z * nR2) < 0 Then LUT2(z) = 0 Else LUT2(z) = CByte((z * nR2))
        Next

        ' Y steps by 2, and each pass handles a row together with the row below it; Pixelcol then
        ' skips that lower row. With an odd height the last row is left unchanged, so a height of
        ' 5 processes rows 0 to 3.
        For Y As Integer = 1 To (m_Height - 1) Step 2
            For X As Integer = 1 To m_Width
                With iDATA(Pixelcol)
                    .Red = LUT(.Red)
                    .Green = LUT(.Green)
                    .Blue = LUT(.Blue)
                End With
                With iDATA(Pixelcol + m_Width)
                    .Red = LUT2(.Red)
                    .Green = LUT2(.Green)
                    .Blue = LUT2(.Blue)
                End With
                Pixelcol = Pixelcol + 1
            Next X
            Pixelcol = Pixelcol + m_Width
        Next Y

    End Sub

    ''' <summary>
    ''' Recolours the region with a single hue. For each pixel, the brightness (R + G + B) / 765 of
    ''' the unmodified copy, scaled by Luminosity, becomes the lightness passed to HSLtoRGB with the
    ''' fixed Hue and Saturation. A pixel (255, 255, 0) gives 510 / 765 ≈ 0.667. ApplyFilter's
    ''' defaults are hue 0, saturation 0.5 and luminosity 1. Alpha is kept.
    ''' </summary>
    Private Sub Colorize(ByVal Hue As Single, ByVal Saturation As Single, ByVal Luminosity As Single, ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim GrayB As Single
        Dim R, G, b As Byte
        Dim lLng As Integer = 0

        For Y As Integer = 1 To m_Height
            For X As Integer = 1 To m_Width
                GrayB = CSng((CInt(bDATA(lLng).Red) + bDATA(lLng).Green + bDATA(lLng).Blue) / 765)
                HSLtoRGB(Hue, Saturation, GrayB * Luminosity, R, G, b)

                With iDATA(lLng)
                    .Red = R
                    .Green = G
                    .Blue = b
                End With

                lLng = lLng + 1
            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' Blends each interior pixel with its four direct neighbours, weighting the centre by 101 −
    ''' Factor: (weight × centre + up + down + left + right) \ (weight + 4). Factor 100 gives weight
    ''' 1, a plain five-pixel average, and Factor 1 gives weight 100, almost no change. The divisor
    ''' stays positive only for Factor below 105. Work is in place, so the neighbours above and to
    ''' the left are already softened.
    ''' </summary>
    Private Sub Soften(ByVal Factor As Integer, ByRef iDATA() As ColorArgb)

        Dim X, Y, Green, Red, Blue, z, iCoeff As Integer
        z = 0
        iCoeff = (101 - Factor)

        For Y = 2 To m_Height - 1
            For X = 2 To m_Width - 1
                ' Row-major index of the 1-based pixel (X, Y) is (Y − 1) × width + (X − 1). Here z
                ' ± 1 are its left and right neighbours and z ± width the pixels above and below.
                ' Starting at 2 and stopping at height − 1 and width − 1 keeps every neighbour
                ' inside the array.
                z = ((Y - 1) * m_Width) + (X - 1)
                With iDATA(z)
                    Red = ((iCoeff * .Red +
                            iDATA(z + 1).Red +
                            iDATA(z - 1).Red +
                            iDATA(z + m_Width).Red +
                            iDATA(z - m_Width).Red) \ (iCoeff + 4))

                    Green = ((iCoeff * .Green +
                              iDATA(z + 1).Green +
                              iDATA(z - 1).Green +
                              iDATA(z + m_Width).Green +
                              iDATA(z - m_Width).Green) \ (iCoeff + 4))

                    Blue = ((iCoeff * .Blue +
                             iDATA(z + 1).Blue +
                             iDATA(z - 1).Blue +
                             iDATA(z + m_Width).Blue +
                             iDATA(z - m_Width).Blue) \ (iCoeff + 4))

                    .Green = CByte(Green)
                    .Red = CByte(Red)
                    .Blue = CByte(Blue)
                End With
            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' Relief effect from the difference between each pixel and its lower-right diagonal neighbour,
    ''' offset by BackCol's components, made positive with Math.Abs and clamped. Channels are
    ''' crossed: the red difference plus BackCol's third byte becomes Blue, and the blue difference
    ''' plus its lowest byte becomes Red. Red 100 with a diagonal Red of 130 and a third byte of 128
    ''' gives |30 + 128| = 158 in Blue.
    ''' </summary>
    Private Sub Engrave(ByVal BackCol As Integer, ByRef iDATA() As ColorArgb)

        Dim X, Y, Green, Red, Blue, iX, z, iY, iZ As Integer
        z = 0
        GetRGB(BackCol, iX, iY, iZ)

        ' The last row and column are skipped because they have no lower-right neighbour. Working
        ' in place is safe here, since that neighbour comes later in scan order and has not been
        ' changed yet.
        For Y = 1 To m_Height - 1
            For X = 1 To m_Width - 1

                z = ((Y - 1) * m_Width) + (X - 1)
                Blue = Math.Abs(CInt(iDATA(z + 1 + m_Width).Red) - iDATA(z).Red + iZ)
                Green = Math.Abs(CInt(iDATA(z + 1 + m_Width).Green) - iDATA(z).Green + iY)
                Red = Math.Abs(CInt(iDATA(z + 1 + m_Width).Blue) - iDATA(z).Blue + iX)

                If Blue > 255 Then Blue = 255
                If Blue < 0 Then Blue = 0
                If Green > 255 Then Green = 255
                If Green < 0 Then Green = 0
                If Red > 255 Then Red = 255
                If Red < 0 Then Red = 0

                iDATA(z).Red = CByte(Red)
                iDATA(z).Green = CByte(Green)
                iDATA(z).Blue = CByte(Blue)

            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' Scatters pixels by copying into each one the colour of a random nearby pixel. Offsets come
    ''' from CInt(Rnd × Factor − Factor / 2); Factor 0 or less becomes 6, which gives offsets from
    ''' −3 to 3. An offset that would leave the region is set to 0 on that axis. The copy is in
    ''' place, so a pixel may receive a colour that was itself moved earlier.
    ''' </summary>
    Private Sub Diffuse(ByVal Factor As Integer, ByRef iDATA() As ColorArgb)

        'Diffuse proc
        Dim iDir As Integer
        Dim rSourceX As Integer
        Dim rSourceY As Integer
        Dim lLng As Integer
        Dim xpos As Integer

        lLng = 0
        If Factor <= 0 Then Factor = 6
        iDir = CInt(Factor / 2)

        For Y As Integer = 1 To m_Height
            For X As Integer = 1 To m_Width

                rSourceX = CInt(Rnd() * Factor - iDir)
                rSourceY = CInt(Rnd() * Factor - iDir)

                If (X + rSourceX) < 1 Then rSourceX = 0
                If (X + rSourceX) > m_Width Then rSourceX = 0
                If (Y + rSourceY) < 1 Then rSourceY = 0
                If (Y + rSourceY) > m_Height Then rSourceY = 0

                xpos = ((X - 1 + rSourceX) + ((Y - 1 + rSourceY) * m_Width))
                iDATA(lLng).Red = iDATA(xpos).Red
                iDATA(lLng).Green = iDATA(xpos).Green
                iDATA(lLng).Blue = iDATA(xpos).Blue

                lLng = lLng + 1
            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' Replaces each interior pixel with the integer mean of itself and its four direct neighbours;
    ''' the values 10, 20, 30, 40 and 50 give 150 \ 5 = 30. The border stays unchanged, and because
    ''' the update is in place, the neighbours above and to the left are already smoothed.
    ''' </summary>
    Private Sub Smooth(ByRef iDATA() As ColorArgb)

        Dim X As Integer
        Dim Y As Integer
        Dim Green, Red, Blue, z As Integer

        z = 0
        For Y = 2 To m_Height - 1
            For X = 2 To m_Width - 1

                z = ((Y - 1) * m_Width) + (X - 1)
                Red = CInt(iDATA(z).Red) + iDATA(z - 1).Red + iDATA(z - m_Width).Red +
                      iDATA(z + m_Width).Red + iDATA(z + 1).Red

                Green = CInt(iDATA(z).Green) + iDATA(z - 1).Green + iDATA(z - m_Width).Green +
                        iDATA(z + m_Width).Green + iDATA(z + 1).Green

                Blue = CInt(iDATA(z).Blue) + iDATA(z - 1).Blue + iDATA(z - m_Width).Blue +
                       iDATA(z + m_Width).Blue + iDATA(z + 1).Blue

                iDATA(z).Red = CByte((Red \ 5))
                iDATA(z).Green = CByte((Green \ 5))
                iDATA(z).Blue = CByte((Blue \ 5))

            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' Removes single black dots from a black-and-white region. An interior pixel whose Blue is 0
    ''' in the unmodified copy, while its four direct neighbours are all 255, is painted white. Only
    ''' the Blue channel is tested, so the region is expected to hold pure black and white.
    ''' </summary>
    Private Sub RemoveIsolatedBlack(ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim X As Integer
        Dim Y As Integer
        Dim z As Integer

        z = 0
        For Y = 2 To m_Height - 1
            For X = 2 To m_Width - 1
                z = ((Y - 1) * m_Width) + (X - 1)
                If (bDATA(z).Blue = 0 AndAlso bDATA(z - 1).Blue = 255 AndAlso
                    bDATA(z + 1).Blue = 255 AndAlso bDATA(z - m_Width).Blue = 255 AndAlso
                    bDATA(z + m_Width).Blue = 255) Then

                    With iDATA(z)
                        .Blue = 255 : .Green = 255 : .Red = 255
                    End With
                End If
            Next X
        Next Y


    End Sub

    ''' <summary>
    ''' Converts the region to black and white by error diffusion. Gray is (R + G + B) \ 3, and the
    ''' threshold is the region's own mean gray rather than a fixed midpoint, so a dark image is
    ''' split around its average. Each pixel's error is spread to two pixels on its row and five on
    ''' the next row, with weights 8, 4 and 2, 4, 8, 4, 2 out of 32.
    ''' </summary>
    Private Sub BurkeBW(ByRef iDATA() As ColorArgb, ByVal PalWeight As Integer)

        Dim X, Z As Integer
        Dim Avg, Pixel, ImgVal, Error_Renamed As Integer
        ' Precomputed shares of every error from −255 to 255, indexed by error + 255. Integer
        ' division truncates toward zero, so an error of −100 gives 8 × −100 \ 32 = −25 for the
        ' right-hand neighbour.
        Dim res(7, 510) As Integer
        Dim iLut(765) As Integer
        ' Error rows indexed 1 to width. Row 0 holds the errors for the current image row and row
        ' 1 those for the next; after each image row, row 1 moves into row 0 and is cleared.
        Dim bLine(1, m_Width) As Integer

        Z = 0
        For X = 0 To 765
            iLut(X) = CInt(X \ 3)
        Next

        For X = -255 To 255
            res(1, X + 255) = 8 * X \ 32
            res(2, X + 255) = 4 * X \ 32
            res(3, X + 255) = 2 * X \ 32
            res(4, X + 255) = 4 * X \ 32
            res(5, X + 255) = 8 * X \ 32
            res(6, X + 255) = 4 * X \ 32
            res(7, X + 255) = 2 * X \ 32

        Next

        Error_Renamed = 0
        For X = 1 To m_Height
            For YY As Integer = 1 To m_Width
                With iDATA(Z)
                    ImgVal = iLut(CInt(.Blue) + .Green + .Red)
                End With
                Avg = Avg + ImgVal
                Z = Z + 1
            Next YY
        Next X

        ' Average of the color in the image scale
        Avg = CInt(Avg / (m_Width * m_Height))
        Z = 0
        For X = 1 To m_Height       ' one pass for each row
            For XX As Integer = 1 To m_Width    ' Process for each col
                With iDATA(Z)
                    ImgVal = iLut(CInt(.Blue) + .Green + .Red)
                End With
                ' The accumulated error is scaled by 10 / PalWeight: PalWeight 10 applies it fully
                ' and 20 applies half. PalWeight must not be zero.
                ImgVal = ImgVal + (bLine(0, XX) * 10) \ PalWeight      ' multiply the error with fraction and add to pixel
                ' If the pixel becomes < 0 make it 0 if > 255 Make it 255
                If (ImgVal < 0) Then ImgVal = 0 Else If (ImgVal > 255) Then ImgVal = 255
                ' get the nearest color from the given palette (Finds the pair with the min dist from pallete)
                If (ImgVal < Avg) Then Pixel = 0 Else Pixel = 255
                ' Replace the pixel with the color from the palette
                With iDATA(Z)
                    .Red = CByte(Pixel) : .Green = CByte(Pixel) : .Blue = CByte(Pixel)
                End With
                ' The error is taken after clamping, so it always lies within −255 to 255, the
                ' range the res tables cover. A gray of 100 with a mean of 120 becomes black with
                ' error 100, so the next pixel gains 25 and the one after it 12.
                Error_Renamed = (ImgVal - Pixel)        ' Get the error delta
                ' Diffuse the error to surrounding pixels
                If XX < m_Width Then bLine(0, XX + 1) = bLine(0, XX + 1) + res(1, Error_Renamed + 255)
                If XX < (m_Width - 1) Then bLine(0, XX + 2) = bLine(0, XX + 2) + res(2, Error_Renamed + 255)
                If X < m_Height Then
                    If XX > 2 Then bLine(1, XX - 2) = bLine(1, XX - 2) + res(3, Error_Renamed + 255)
                    If XX > 1 Then bLine(1, XX - 1) = bLine(1, XX - 1) + res(4, Error_Renamed + 255)
                    bLine(1, XX) = bLine(1, XX) + res(5, Error_Renamed + 255)
                    If (XX < m_Width) Then bLine(1, XX + 1) = bLine(1, XX + 1) + res(6, Error_Renamed + 255)
                    If (XX < (m_Width - 1)) Then bLine(1, XX + 2) = bLine(1, XX + 2) + res(7, Error_Renamed + 255)
                End If
                Z = Z + 1
            Next XX          ' next column (move to next pixel)
            For XX As Integer = 1 To m_Width       ' Copy next row to current row
                bLine(0, XX) = bLine(1, XX)
                bLine(1, XX) = 0
            Next

        Next X

        bLine = Nothing

    End Sub

    ''' <summary>
    ''' Same scheme as BurkeBW, but spread over three rows: weights 8 and 4 on the current row, 2,
    ''' 4, 8, 4, 2 on the next and 1, 2, 4, 2, 1 on the one after. They add up to 42, the divisor,
    ''' so the whole error is passed on apart from truncation.
    ''' </summary>
    Private Sub StuckiBW(ByRef iDATA() As ColorArgb, ByVal PalWeight As Integer)

        Dim Z As Integer
        Dim Avg, Pixel, ImgVal, Error_Renamed As Integer
        Dim res(12, 510) As Integer
        Dim iLut(765) As Byte
        ' Three error rows, shifted up by one after every image row; the third row is then cleared
        ' for the row two below.
        Dim bLine(2, m_Width) As Integer

        Z = 0
        For XL As Integer = 0 To 765
            iLut(XL) = CByte(XL \ 3)
        Next
        For XL As Integer = -255 To 255
            res(1, XL + 255) = 8 * XL \ 42
            res(2, XL + 255) = 4 * XL \ 42
            res(3, XL + 255) = 2 * XL \ 42
            res(4, XL + 255) = 4 * XL \ 42
            res(5, XL + 255) = 8 * XL \ 42
            res(6, XL + 255) = 4 * XL \ 42
            res(7, XL + 255) = 2 * XL \ 42
            res(8, XL + 255) = 1 * XL \ 42
            res(9, XL + 255) = 2 * XL \ 42
            res(10, XL + 255) = 4 * XL \ 42
            res(11, XL + 255) = 2 * XL \ 42
            res(12, XL + 255) = 1 * XL \ 42
        Next

        Error_Renamed = 0

        For XL As Integer = 1 To m_Width
            bLine(0, XL) = 0
            bLine(1, XL) = 0
            bLine(2, XL) = 0
        Next

        For YL As Integer = 1 To m_Height
            For XL As Integer = 1 To m_Width
                With iDATA(Z)
                    ImgVal = iLut(CInt(.Blue) + .Green + .Red)
                End With
                Avg = Avg + ImgVal
                Z = Z + 1
            Next
        Next

        Avg = CInt(Avg / (m_Width * m_Height))

        Z = 0
        For YL As Integer = 1 To m_Height       ' one pass for each row
            For XL As Integer = 1 To m_Width   ' Process for each col
                With iDATA(Z)
                    ImgVal = iLut(CInt(.Blue) + .Green + .Red)
                End With
                ' If the pixel becomes < 0 make it 0 if > 255 Make it 255
                ImgVal = ImgVal + (bLine(0, XL) * 10) \ PalWeight      ' multiply the error with fraction and add to pixel
                If ImgVal < 0 Then ImgVal = 0 Else If ImgVal > 255 Then ImgVal = 255
                ' get the nearest color from the given palette (Finds the pair with the min dist from pallete)
                If ImgVal < Avg Then Pixel = 0 Else Pixel = 255
                ' Replace the pixel with the color from the palette
                With iDATA(Z)
                    .Blue = CByte(Pixel) : .Green = CByte(Pixel) : .Red = CByte(Pixel)
                End With
                Error_Renamed = (ImgVal - Pixel)        ' Get the error delta
                ' Diffuse the error to surrounding pixels
                If XL < m_Width Then bLine(0, XL + 1) = bLine(0, XL + 1) + res(1, Error_Renamed + 255)
                If XL < (m_Width - 1) Then bLine(0, XL + 2) = bLine(0, XL + 2) + res(2, Error_Renamed + 255)
                If YL < m_Height Then
                    If XL > 2 Then bLine(1, XL - 2) = bLine(1, XL - 2) + res(3, Error_Renamed + 255)
                    If XL > 1 Then bLine(1, XL - 1) = bLine(1, XL - 1) + res(4, Error_Renamed + 255)
                    bLine(1, XL) = bLine(1, XL) + res(5, Error_Renamed + 255)
                    If (XL < m_Width) Then bLine(1, XL + 1) = bLine(1, XL + 1) + res(6, Error_Renamed + 255)
                    If (XL < (m_Width - 1)) Then bLine(1, XL + 2) = bLine(1, XL + 2) + res(7, Error_Renamed + 255)
                End If
                If YL < (m_Height - 1) Then
                    If XL > 2 Then bLine(2, XL - 2) = bLine(2, XL - 2) + res(8, Error_Renamed + 255)
                    If XL > 1 Then bLine(2, XL - 1) = bLine(2, XL - 1) + res(9, Error_Renamed + 255)
                    bLine(2, XL) = bLine(2, XL) + res(10, Error_Renamed + 255)
                    If (XL < m_Width) Then bLine(2, XL + 1) = bLine(2, XL + 1) + res(11, Error_Renamed + 255)
                    If (XL < (m_Width - 1)) Then bLine(2, XL + 2) = bLine(2, XL + 2) + res(12, Error_Renamed + 255)
                End If
                Z = Z + 1
            Next
            For XL As Integer = 1 To m_Width       ' Copy next row to current row
                bLine(0, XL) = bLine(1, XL)
                bLine(1, XL) = bLine(2, XL)
                bLine(2, XL) = 0
            Next
        Next

    End Sub

    ''' <summary>
    ''' Error diffusion with four neighbours: 7/16 to the right, 3/16 down-left, 5/16 straight down
    ''' and 1/16 down-right, the weights summing to 16. The threshold is the region's mean gray and
    ''' PalWeight scales the error, as in BurkeBW.
    ''' </summary>
    Private Sub FloydSteinbergBW(ByRef iDATA() As ColorArgb, ByVal PalWeight As Integer)

        Dim Z As Integer
        Dim Avg, Pixel, ImgVal, Error_Renamed As Integer
        ' Only rows 1 and 2 of bLine are used, holding the current and next image rows' errors;
        ' they shift after each row.
        Dim bLine(2, m_Width) As Integer
        Dim res(4, 510) As Integer
        Dim iLut(765) As Byte

        Z = 0
        For XL As Integer = 0 To 765
            iLut(XL) = CByte(XL \ 3)
        Next XL
        For XL As Integer = -255 To 255
            res(1, XL + 255) = 7 * XL \ 16
            res(2, XL + 255) = 3 * XL \ 16
            res(3, XL + 255) = 5 * XL \ 16
            res(4, XL + 255) = 1 * XL \ 16
        Next

        Error_Renamed = 0
        For XL As Integer = 1 To m_Width
            bLine(1, XL) = 0
            bLine(2, XL) = 0
        Next
        For YL As Integer = 1 To m_Height
            For XL As Integer = 1 To m_Width
                With iDATA(Z)
                    ImgVal = iLut(CInt(.Blue) + .Green + .Red)
                End With
                Avg = Avg + ImgVal
                Z = Z + 1
            Next
        Next
        Avg = CInt(Avg / (m_Width * m_Height))
        Z = 0
        For YL As Integer = 1 To m_Height       ' one pass for each row
            For XL As Integer = 1 To m_Width   ' Process for each col
                With iDATA(Z)
                    ImgVal = iLut(CInt(.Blue) + .Green + .Red)
                End With
                ' If the pixel becomes < 0 make it 0 if > 255 Make it 255
                ImgVal = ImgVal + (bLine(1, XL) * 10) \ PalWeight      ' multiply the error with fraction and add to pixel
                If (ImgVal < 0) Then ImgVal = 0 Else If ImgVal > 255 Then ImgVal = 255
                ' get the nearest color from the given palette (Finds the pair with the min dist from pallete)
                If (ImgVal < Avg) Then Pixel = 0 Else Pixel = 255
                ' Replace the pixel with the color from the palette
                With iDATA(Z)
                    .Red = CByte(Pixel)
                    .Green = CByte(Pixel)
                    .Blue = CByte(Pixel)
                End With
                Error_Renamed = (ImgVal - Pixel)        ' Get the error delta
                If XL < m_Width Then bLine(1, XL + 1) = bLine(1, XL + 1) + res(1, Error_Renamed + 255)
                If YL < m_Height Then
                    If XL > 1 Then bLine(2, XL - 1) = bLine(2, XL - 1) + res(2, Error_Renamed + 255)  ' Left lower pixel 3/16 * Err 2
                    bLine(2, XL) = bLine(2, XL) + res(3, Error_Renamed + 255)
                    If XL < m_Width Then bLine(2, XL + 1) = bLine(2, XL + 1) + res(4, Error_Renamed + 255)
                End If
                Z = Z + 1
            Next
            For XL As Integer = 1 To m_Width
                bLine(1, XL) = bLine(2, XL)
                bLine(2, XL) = 0
            Next
        Next

    End Sub

    ''' <summary>
    ''' Removes isolated 2 × 2 black dots. If the block at z, z + 1, z + width and z + width + 1 is
    ''' black in the copy's Blue channel, and all twelve pixels around it are 255, the four block
    ''' pixels become white. The loops stop one row and column earlier than usual because the ring
    ''' reaches two pixels right of z and two rows below it.
    ''' </summary>
    Private Sub RemoveIsolatedBlack2x2x(ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim X As Integer
        Dim Y As Integer
        Dim z As Integer

        z = 0
        For Y = 2 To m_Height - 2
            For X = 2 To m_Width - 2
                z = ((Y - 1) * m_Width) + (X - 1)
                If (bDATA(z).Blue = 0 AndAlso bDATA(z + 1).Blue = 0 AndAlso
                    bDATA(z + m_Width).Blue = 0 AndAlso bDATA(z + (m_Width + 1)).Blue = 0 AndAlso
                    bDATA(z - (m_Width + 1)).Blue = 255 AndAlso bDATA(z - m_Width).Blue = 255 AndAlso
                    bDATA(z - (m_Width - 1)).Blue = 255 AndAlso bDATA(z - (m_Width - 2)).Blue = 255 AndAlso
                    bDATA(z - 1).Blue = 255 AndAlso bDATA(z + 2).Blue = 255 AndAlso
                    bDATA(z + (m_Width - 1)).Blue = 255 AndAlso bDATA(z + (m_Width + 2)).Blue = 255 AndAlso
                    bDATA(z + ((m_Width * 2) - 1)).Blue = 255 AndAlso bDATA(z + (m_Width * 2)).Blue = 255 AndAlso
                    bDATA(z + ((m_Width * 2) + 1)).Blue = 255 AndAlso bDATA(z + ((m_Width * 2) + 2)).Blue = 255) Then

                    With iDATA(z)
                        .Blue = 255 : .Green = 255 : .Red = 255
                    End With
                    With iDATA(z + 1)
                        .Blue = 255 : .Green = 255 : .Red = 255
                    End With
                    With iDATA(z + m_Width)
                        .Blue = 255 : .Green = 255 : .Red = 255
                    End With
                    With iDATA(z + (m_Width + 1))
                        .Blue = 255 : .Green = 255 : .Red = 255
                    End With
                End If
            Next X
        Next Y


    End Sub

    ''' <summary>
    ''' 3 × 3 median filter. For each interior pixel, the nine values of each channel are taken from
    ''' the unmodified copy, sorted with BubbleSortByte9, and the middle one is written back; bListA
    ''' holds green. The values 10, 12, 11, 200, 13, 9, 12, 14, 10 sort to 9 … 200 with 12 in the
    ''' middle, so the outlier 200 is discarded.
    ''' </summary>
    Private Sub Despeckle(ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim bListB(8) As Byte
        Dim bListA(8) As Byte
        Dim bListR(8) As Byte
        Dim X, Y, z As Integer

        z = 0
        For Y = 2 To m_Height - 1 'Because I don't deal with edges
            For X = 2 To m_Width - 1
                'location, just easier that way.
                z = ((Y - 1) * m_Width) + (X - 1)
                'get the matrix
                bListB(0) = bDATA(z - m_Width - 1).Blue
                bListA(0) = bDATA(z - m_Width - 1).Green
                bListR(0) = bDATA(z - m_Width - 1).Red
                bListB(1) = bDATA(z - m_Width).Blue
                bListA(1) = bDATA(z - m_Width).Green
                bListR(1) = bDATA(z - m_Width).Red
                bListB(2) = bDATA(z - m_Width + 1).Blue
                bListA(2) = bDATA(z - m_Width + 1).Green
                bListR(2) = bDATA(z - m_Width + 1).Red
                bListB(3) = bDATA(z - 1).Blue
                bListA(3) = bDATA(z - 1).Green
                bListR(3) = bDATA(z - 1).Red
                bListB(4) = bDATA(z).Blue
                bListA(4) = bDATA(z).Green
                bListR(4) = bDATA(z).Red
                bListB(5) = bDATA(z + 1).Blue
                bListA(5) = bDATA(z + 1).Green
                bListR(5) = bDATA(z + 1).Red
                bListB(6) = bDATA(z + m_Width - 1).Blue
                bListA(6) = bDATA(z + m_Width - 1).Green
                bListR(6) = bDATA(z + m_Width - 1).Red
                bListB(7) = bDATA(z + m_Width).Blue
                bListA(7) = bDATA(z + m_Width).Green
                bListR(7) = bDATA(z + m_Width).Red
                bListB(8) = bDATA(z + m_Width + 1).Blue
                bListA(8) = bDATA(z + m_Width + 1).Green
                bListR(8) = bDATA(z + m_Width + 1).Red
                'sort each RGB
                BubbleSortByte9(bListB)
                BubbleSortByte9(bListA)
                BubbleSortByte9(bListR)
                'grab the middle one and stick it into Image 1's matching location.
                iDATA(z).Blue = bListB(4)
                iDATA(z).Green = bListA(4)
                iDATA(z).Red = bListR(4)

            Next
        Next

    End Sub

    ''' <summary>
    ''' 5 × 5 median per channel from the copy: 25 values are sorted with Array.Sort and entry 12 is
    ''' the median. A two-pixel border is left as it is, since the window reaches two pixels in
    ''' every direction.
    ''' </summary>
    Private Sub DespeckleMore(ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim byList(24) As Byte
        Dim X, Y, z As Integer
        z = 0
        For Y = 3 To m_Height - 2 'Because I don't deal with edges
            For X = 3 To m_Width - 2
                'Location, just easier that way.
                z = ((Y - 1) * m_Width) + (X - 1)
                'Line 1
                byList(0) = bDATA(z - m_Width * 2 - 2).Blue
                byList(1) = bDATA(z - m_Width * 2 - 1).Blue
                byList(2) = bDATA(z - m_Width * 2).Blue
                byList(3) = bDATA(z - m_Width * 2 + 1).Blue
                byList(4) = bDATA(z - m_Width * 2 + 2).Blue
                'Line 2
                byList(5) = bDATA(z - m_Width - 2).Blue
                byList(6) = bDATA(z - m_Width - 1).Blue
                byList(7) = bDATA(z - m_Width).Blue
                byList(8) = bDATA(z - m_Width + 1).Blue
                byList(9) = bDATA(z - m_Width + 2).Blue
                'Line 3
                byList(10) = bDATA(z - 2).Blue
                byList(11) = bDATA(z - 1).Blue
                byList(12) = bDATA(z).Blue
                byList(13) = bDATA(z + 1).Blue
                byList(14) = bDATA(z + 2).Blue
                'Line 4
                byList(15) = bDATA(z + m_Width - 2).Blue
                byList(16) = bDATA(z + m_Width - 1).Blue
                byList(17) = bDATA(z + m_Width).Blue
                byList(18) = bDATA(z + m_Width + 1).Blue
                byList(19) = bDATA(z + m_Width + 2).Blue
                'Line 5
                byList(20) = bDATA(z + m_Width * 2 - 2).Blue
                byList(21) = bDATA(z + m_Width * 2 - 1).Blue
                byList(22) = bDATA(z + m_Width * 2).Blue
                byList(23) = bDATA(z + m_Width * 2 + 1).Blue
                byList(24) = bDATA(z + m_Width * 2 + 2).Blue
                'sort the list
                Array.Sort(byList)
                'spits the middle pixel.
                iDATA(z).Blue = byList(12)

                'Line 1
                byList(0) = bDATA(z - m_Width * 2 - 2).Green
                byList(1) = bDATA(z - m_Width * 2 - 1).Green
                byList(2) = bDATA(z - m_Width * 2).Green
                byList(3) = bDATA(z - m_Width * 2 + 1).Green
                byList(4) = bDATA(z - m_Width * 2 + 2).Green
                'Line 2
                byList(5) = bDATA(z - m_Width - 2).Green
                byList(6) = bDATA(z - m_Width - 1).Green
                byList(7) = bDATA(z - m_Width).Green
                byList(8) = bDATA(z - m_Width + 1).Green
                byList(9) = bDATA(z - m_Width + 2).Green
                'Line 3
                byList(10) = bDATA(z - 2).Green
                byList(11) = bDATA(z - 1).Green
                byList(12) = bDATA(z).Green
                byList(13) = bDATA(z + 1).Green
                byList(14) = bDATA(z + 2).Green
                'Line 4
                byList(15) = bDATA(z + m_Width - 2).Green
                byList(16) = bDATA(z + m_Width - 1).Green
                byList(17) = bDATA(z + m_Width).Green
                byList(18) = bDATA(z + m_Width + 1).Green
                byList(19) = bDATA(z + m_Width + 2).Green
                'Line 5
                byList(20) = bDATA(z + m_Width * 2 - 2).Green
                byList(21) = bDATA(z + m_Width * 2 - 1).Green
                byList(22) = bDATA(z + m_Width * 2).Green
                byList(23) = bDATA(z + m_Width * 2 + 1).Green
                byList(24) = bDATA(z + m_Width * 2 + 2).Green
                'sort the list.
                Array.Sort(byList)
                'spits the middle pixel.
                iDATA(z).Green = byList(12)

                'Line 1
                byList(0) = bDATA(z - m_Width * 2 - 2).Red
                byList(1) = bDATA(z - m_Width * 2 - 1).Red
                byList(2) = bDATA(z - m_Width * 2).Red
                byList(3) = bDATA(z - m_Width * 2 + 1).Red
                byList(4) = bDATA(z - m_Width * 2 + 2).Red
                'Line 2
                byList(5) = bDATA(z - m_Width - 2).Red
                byList(6) = bDATA(z - m_Width - 1).Red
                byList(7) = bDATA(z - m_Width).Red
                byList(8) = bDATA(z - m_Width + 1).Red
                byList(9) = bDATA(z - m_Width + 2).Red
                'Line 3
                byList(10) = bDATA(z - 2).Red
                byList(11) = bDATA(z - 1).Red
                byList(12) = bDATA(z).Red
                byList(13) = bDATA(z + 1).Red
                byList(14) = bDATA(z + 2).Red
                'Line 4
                byList(15) = bDATA(z + m_Width - 2).Red
                byList(16) = bDATA(z + m_Width - 1).Red
                byList(17) = bDATA(z + m_Width).Red
                byList(18) = bDATA(z + m_Width + 1).Red
                byList(19) = bDATA(z + m_Width + 2).Red
                'Line 5
                byList(20) = bDATA(z + m_Width * 2 - 2).Red
                byList(21) = bDATA(z + m_Width * 2 - 1).Red
                byList(22) = bDATA(z + m_Width * 2).Red
                byList(23) = bDATA(z + m_Width * 2 + 1).Red
                byList(24) = bDATA(z + m_Width * 2 + 2).Red
                'sort the list.
                Array.Sort(byList)
                'spits the middle pixel.
                iDATA(z).Red = byList(12)

            Next
        Next

    End Sub

    ''' <summary>
    ''' Grows black areas. Every interior pixel that is black (Blue 0) in the copy paints neighbours
    ''' black in the output. nDilatation 1 paints all eight neighbours, 2 the four direct ones and 3
    ''' only the pixels above and below; any other value changes nothing. Testing the copy keeps
    ''' newly painted pixels from spreading further within one call.
    ''' </summary>
    Private Sub DilateBlack(ByVal nDilatation As Integer, ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim X As Integer
        Dim Y As Integer
        Dim z As Integer

        z = 0

        Select Case nDilatation

            Case 1
                For Y = 2 To m_Height - 1
                    For X = 2 To m_Width - 1
                        z = ((Y - 1) * m_Width) + (X - 1)
                        If (bDATA(z).Blue = 0) Then
                            With iDATA(z - (m_Width + 1))
                                .Red = 0 : .Green = 0 : .Blue = 0
                            End With
                            With iDATA(z - m_Width)
                                .Red = 0 : .Green = 0 : .Blue = 0
                            End With
                            With iDATA(z - (m_Width - 1))
                                .Red = 0 : .Green = 0 : .Blue = 0
                            End With
                            With iDATA(z - 1)
                                .Red = 0 : .Green = 0 : .Blue = 0
                            End With
                            With iDATA(z + 1)
                                .Red = 0 : .Green = 0 : .Blue = 0
                            End With
                            With iDATA(z + (m_Width - 1))
                                .Red = 0 : .Green = 0 : .Blue = 0
                            End With
                            With iDATA(z + m_Width)
                                .Red = 0 : .Green = 0 : .Blue = 0
                            End With
                            With iDATA(z + (m_Width + 1))
                                .Red = 0 : .Green = 0 : .Blue = 0
                            End With
                        End If
                    Next X
                Next Y
            Case 2
                For Y = 2 To m_Height - 1
                    For X = 2 To m_Width - 1
                        z = ((Y - 1) * m_Width) + (X - 1)
                        If (bDATA(z).Blue = 0) Then

                            With iDATA(z - m_Width)
                                .Red = 0 : .Green = 0 : .Blue = 0
                            End With
                            With iDATA(z - 1)
                                .Red = 0 : .Green = 0 : .Blue = 0
                            End With
                            With iDATA(z + 1)
                                .Red = 0 : .Green = 0 : .Blue = 0
                            End With
                            With iDATA(z + m_Width)
                                .Red = 0 : .Green = 0 : .Blue = 0
                            End With
                        End If
                    Next X
                Next Y
            Case 3
                For Y = 2 To m_Height - 1
                    For X = 2 To m_Width - 1
                        z = ((Y - 1) * m_Width) + (X - 1)
                        If (bDATA(z).Blue = 0) Then
                            With iDATA(z - m_Width)
                                .Red = 0 : .Green = 0 : .Blue = 0
                            End With
                            With iDATA(z + m_Width)
                                .Red = 0 : .Green = 0 : .Blue = 0
                            End With
                        End If
                    Next X
                Next Y

        End Select

    End Sub

    ''' <summary>
    ''' Closes one-pixel gaps by turning a white (Blue 255) pixel that lies between two black pixels
    ''' black. nDirection 1 looks at the left and right neighbours, 2 at the ones above and below,
    ''' and any other value does nothing. Decisions use the copy, so filled pixels do not trigger
    ''' further fills in the same call.
    ''' </summary>
    Private Sub FillHoles(ByVal nDirection As Integer, ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim X As Integer
        Dim Y As Integer
        Dim z As Integer

        z = 0

        Select Case nDirection

            Case 1
                For Y = 1 To m_Height
                    For X = 2 To m_Width - 1
                        z = ((Y - 1) * m_Width) + (X - 1)
                        If (bDATA(z).Blue = 255 AndAlso bDATA(z - 1).Blue = 0 AndAlso bDATA(z + 1).Blue = 0) Then
                            With iDATA(z)
                                .Blue = 0 : .Green = 0 : .Red = 0
                            End With
                        End If
                    Next X
                Next Y

            Case 2
                For Y = 2 To m_Height - 1
                    For X = 1 To m_Width
                        z = ((Y - 1) * m_Width) + (X - 1)
                        If (bDATA(z).Blue = 255 AndAlso bDATA(z - m_Width).Blue = 0 AndAlso bDATA(z + m_Width).Blue = 0) Then
                            With iDATA(z)
                                .Blue = 0 : .Green = 0 : .Red = 0
                            End With
                        End If
                    Next X
                Next Y


        End Select

    End Sub

    ''' <summary>
    ''' Erases thin black strokes exactly nLineSize pixels thick, for sizes 1 to 3. With nDirection
    ''' 1, a run of that many black pixels along a row, white on both sides, turns white; with 2,
    ''' the same is done along a column. For size 3 and direction 1, white, black, black, black,
    ''' white loses its three black pixels. Other sizes or directions change nothing, and only Blue
    ''' is tested.
    ''' </summary>
    Private Sub RemoveLines(ByVal nDirection As Integer, ByVal nLineSize As Integer, ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim X As Integer
        Dim Y As Integer
        Dim z As Integer

        z = 0

        Select Case nLineSize

            Case 1

                Select Case nDirection

                    Case 1
                        For Y = 1 To m_Height
                            For X = 2 To m_Width - 1
                                z = ((Y - 1) * m_Width) + (X - 1)
                                If (bDATA(z).Blue = 0 AndAlso bDATA(z - 1).Blue = 255 AndAlso bDATA(z + 1).Blue = 255) Then
                                    With iDATA(z)
                                        .Blue = 255 : .Green = 255 : .Red = 255
                                    End With
                                End If
                            Next X
                        Next Y

                    Case 2
                        For Y = 2 To m_Height - 1
                            For X = 1 To m_Width
                                z = ((Y - 1) * m_Width) + (X - 1)
                                If (bDATA(z).Blue = 0 AndAlso bDATA(z - m_Width).Blue = 255 AndAlso bDATA(z + m_Width).Blue = 255) Then
                                    With iDATA(z)
                                        .Blue = 255 : .Green = 255 : .Red = 255
                                    End With
                                End If
                            Next X
                        Next Y


                End Select

            Case 2

                Select Case nDirection

                    Case 1
                        For Y = 1 To m_Height
                            For X = 2 To m_Width - 2
                                z = ((Y - 1) * m_Width) + (X - 1)
                                If (bDATA(z).Blue = 0 AndAlso bDATA(z - 1).Blue = 255 AndAlso bDATA(z + 1).Blue = 0 AndAlso bDATA(z + 2).Blue = 255) Then
                                    With iDATA(z)
                                        .Blue = 255 : .Green = 255 : .Red = 255
                                    End With
                                    With iDATA(z + 1)
                                        .Blue = 255 : .Green = 255 : .Red = 255
                                    End With
                                End If
                            Next X
                        Next Y

                    Case 2
                        For Y = 2 To m_Height - 2
                            For X = 1 To m_Width
                                z = ((Y - 1) * m_Width) + (X - 1)
                                If (bDATA(z).Blue = 0 AndAlso bDATA(z - m_Width).Blue = 255 AndAlso bDATA(z + m_Width).Blue = 0 AndAlso bDATA(z + (m_Width * 2)).Blue = 255) Then
                                    With iDATA(z)
                                        .Blue = 255 : .Green = 255 : .Red = 255
                                    End With
                                    With iDATA(z + m_Width)
                                        .Blue = 255 : .Green = 255 : .Red = 255
                                    End With

                                End If
                            Next X
                        Next Y


                End Select

            Case 3

                Select Case nDirection

                    Case 1
                        For Y = 1 To m_Height
                            ' For three-pixel runs the pixel at z + 3 must stay within the row, so
                            ' X stops at width − 3.
                            For X = 3 To m_Width - 3
                                z = ((Y - 1) * m_Width) + (X - 1)
                                If (bDATA(z).Blue = 0 AndAlso bDATA(z - 1).Blue = 255 AndAlso bDATA(z + 1).Blue = 0 AndAlso bDATA(z + 2).Blue = 0 AndAlso bDATA(z + 3).Blue = 255) Then
                                    With iDATA(z)
                                        .Blue = 255 : .Green = 255 : .Red = 255
                                    End With
                                    With iDATA(z + 1)
                                        .Blue = 255 : .Green = 255 : .Red = 255
                                    End With
                                    With iDATA(z + 2)
                                        .Blue = 255 : .Green = 255 : .Red = 255
                                    End With
                                End If
                            Next X
                        Next Y

                    Case 2
                        For Y = 3 To m_Height - 3
                            For X = 1 To m_Width
                                z = ((Y - 1) * m_Width) + (X - 1)
                                If (bDATA(z).Blue = 0 AndAlso bDATA(z - m_Width).Blue = 255 AndAlso bDATA(z + m_Width).Blue = 0 AndAlso bDATA(z + (m_Width * 2)).Blue = 0 AndAlso bDATA(z + (m_Width * 3)).Blue = 255) Then
                                    With iDATA(z)
                                        .Blue = 255 : .Green = 255 : .Red = 255
                                    End With
                                    With iDATA(z + m_Width)
                                        .Blue = 255 : .Green = 255 : .Red = 255
                                    End With
                                    With iDATA(z + (m_Width * 2))
                                        .Blue = 255 : .Green = 255 : .Red = 255
                                    End With
                                End If
                            Next X
                        Next Y

                End Select

        End Select

    End Sub

    ''' <summary>
    ''' Thins black areas. An interior pixel stays as it is only if it and its neighbours are all
    ''' black (Blue 0) in the copy; otherwise it is painted white. nErosion 1 checks the four direct
    ''' neighbours and 2 all eight; any other value changes nothing. White pixels also take the
    ''' white branch, which leaves them as they were.
    ''' </summary>
    Private Sub ErodeBlack(ByVal nErosion As Integer, ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim X As Integer
        Dim Y As Integer
        Dim z As Integer
        Dim bExist As Boolean

        z = 0

        Select Case nErosion

            Case 1
                For Y = 2 To m_Height - 1
                    For X = 2 To m_Width - 1
                        bExist = False
                        z = ((Y - 1) * m_Width) + (X - 1)
                        If (bDATA(z).Blue = 0 AndAlso bDATA(z - m_Width).Blue = 0 AndAlso bDATA(z + m_Width).Blue = 0 AndAlso bDATA(z + 1).Blue = 0 AndAlso bDATA(z - 1).Blue = 0) Then
                            bExist = True
                        End If
                        If (bExist = False) Then
                            With iDATA(z)
                                .Blue = 255 : .Green = 255 : .Red = 255
                            End With
                        End If
                    Next X
                Next Y

            Case 2
                For Y = 2 To m_Height - 1
                    For X = 2 To m_Width - 1
                        bExist = False
                        z = ((Y - 1) * m_Width) + (X - 1)
                        If (bDATA(z).Blue = 0 AndAlso bDATA(z - m_Width).Blue = 0 AndAlso bDATA(z + m_Width).Blue = 0 AndAlso bDATA(z + 1).Blue = 0 AndAlso bDATA(z - 1).Blue = 0 AndAlso bDATA(z - (m_Width + 1)).Blue = 0 AndAlso bDATA(z - (m_Width - 1)).Blue = 0 AndAlso bDATA(z + (m_Width - 1)).Blue = 0 AndAlso bDATA(z + (m_Width + 1)).Blue = 0) Then
                            bExist = True
                        End If
                        If (bExist = False) Then
                            With iDATA(z)
                                .Blue = 255 : .Green = 255 : .Red = 255
                            End With
                        End If
                    Next X
                Next Y

        End Select

    End Sub

    ''' <summary>
    ''' Gamma correction through a table: out = (x / 255)^(100 / Factor) × 255, rounded to a byte.
    ''' Factor 100 keeps values, 200 brightens (64 becomes 128) and 50 darkens (64 becomes 16). A
    ''' Factor of 0 is treated as 1.
    ''' </summary>
    Private Sub GammaCorrection(ByVal Factor As Integer, ByRef iDATA() As ColorArgb)

        Dim XX, z As Integer
        Dim LUT(255) As Byte
        Dim lFactor As Single
        Dim CGamma As Double

        z = 0
        If (Factor = 0) Then Factor = 1
        lFactor = CSng(Factor / 100)
        CGamma = 1 / lFactor

        For XX = 0 To 255
            LUT(XX) = CByte(Math.Pow((XX / 255), CGamma) * 255)
        Next

        For X As Integer = 1 To m_Width
            For Y As Integer = 1 To m_Height
                With iDATA(z)
                    .Red = LUT(.Red)
                    .Green = LUT(.Green)
                    .Blue = LUT(.Blue)
                End With
                z = z + 1
            Next
        Next X

    End Sub

    ''' <summary>
    ''' Pushes each channel away from the pixel's gray (R + G + B) \ 3 by Factor percent, then
    ''' clamps. With Factor 50, the pixel (200, 100, 0) with gray 100 gives R = 250, G = 100 and B =
    ''' 0 − 50, clamped to 0. Factor −100 sets every channel to the gray and so gives a grayscale
    ''' pixel.
    ''' </summary>
    Private Sub Saturation(ByVal Factor As Integer, ByRef iDATA() As ColorArgb)


        Dim Col_R, Col_G, Col_B, z, Gray As Integer
        Dim Coeff As Single
        Dim LUTS(765) As Integer
        z = 0

        For XX As Integer = 0 To 765
            LUTS(XX) = XX \ 3
        Next

        Coeff = CSng(Factor / 100)

        For Y As Integer = 1 To m_Height
            For X As Integer = 1 To m_Width

                With iDATA(z)
                    Col_R = .Red
                    Col_G = .Green
                    Col_B = .Blue
                End With

                Gray = LUTS(Col_R + Col_G + Col_B)
                Col_R = CInt(Col_R + Coeff * (Col_R - Gray))
                Col_G = CInt(Col_G + Coeff * (Col_G - Gray))
                Col_B = CInt(Col_B + Coeff * (Col_B - Gray))

                If (Col_B > 255) Then Col_B = 255
                If (Col_B < 0) Then Col_B = 0
                If (Col_G > 255) Then Col_G = 255
                If (Col_G < 0) Then Col_G = 0
                If (Col_R > 255) Then Col_R = 255
                If (Col_R < 0) Then Col_R = 0

                With iDATA(z)
                    .Red = CByte(Col_R)
                    .Green = CByte(Col_G)
                    .Blue = CByte(Col_B)
                End With
                z = z + 1
            Next X
        Next Y


    End Sub

    ''' <summary>
    ''' Adds independent random noise to each channel. (2 × Factor + 1) × Rnd − Factor lies in
    ''' [−Factor, Factor + 1), CInt rounds the sum and the result is clamped, so Factor 10 moves a
    ''' channel by about ±10. Rnd continues VB's shared random sequence.
    ''' </summary>
    Private Sub AddNoise(ByVal Factor As Integer, ByRef iDATA() As ColorArgb)

        Dim z, iRed, iGreen, iBlue As Integer
        z = 0
        For Y As Integer = 1 To m_Height
            For X As Integer = 1 To m_Width

                iRed = CInt(iDATA(z).Red + ((Factor * 2 + 1) * Rnd() - Factor))
                iGreen = CInt(iDATA(z).Green + ((Factor * 2 + 1) * Rnd() - Factor))
                iBlue = CInt(iDATA(z).Blue + ((Factor * 2 + 1) * Rnd() - Factor))

                If (iBlue > 255) Then iBlue = 255
                If (iBlue < 0) Then iBlue = 0
                If (iGreen > 255) Then iGreen = 255
                If (iGreen < 0) Then iGreen = 0
                If (iRed > 255) Then iRed = 255
                If (iRed < 0) Then iRed = 0

                iDATA(z).Red = CByte(iRed)
                iDATA(z).Green = CByte(iGreen)
                iDATA(z).Blue = CByte(iBlue)
                z = z + 1
            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' Stretches each channel on its own so that its darkest value maps to 0 and its brightest to
    ''' 255, using v → 255 × (v − min) / (max − min). For a red range of 50–200, the value 125 maps
    ''' to 127.5, which CInt rounds to 128. LUTC and LUTF track red, LUTM and LUTZ green, LUTT and
    ''' LUTD blue.
    ''' </summary>
    Private Sub StretchHistogram(ByRef iDATA() As ColorArgb)

        Dim lLng, LUTF, LUTC, LUTM, m_Value, LUTT, LUTP, LUTZ As Integer
        Dim LUTD, LUTY, X, Y As Integer

        LUTC = 255 : LUTF = 0
        LUTM = 255 : LUTZ = 0
        LUTT = 255 : LUTD = 0

        lLng = 0
        For Y = 1 To m_Height
            For X = 1 To m_Width

                With iDATA(lLng)
                    LUTP = .Red
                    LUTY = .Green
                    m_Value = .Blue
                End With

                If (LUTP < LUTC) Then LUTC = LUTP
                If (LUTP > LUTF) Then LUTF = LUTP

                If (LUTY < LUTM) Then LUTM = LUTY
                If (LUTY > LUTZ) Then LUTZ = LUTY

                If (m_Value < LUTT) Then LUTT = m_Value
                If (m_Value > LUTD) Then LUTD = m_Value

                lLng = lLng + 1
            Next X
        Next Y

        ' A channel holding a single value gets min 0 and max 255, which avoids a division by zero
        ' and leaves that channel unchanged. Both assignments belong to the single-line If.
        If (LUTF = LUTC) Then LUTF = 255 : LUTC = 0
        If (LUTZ = LUTM) Then LUTZ = 255 : LUTM = 0
        If (LUTD = LUTT) Then LUTD = 255 : LUTT = 0

        lLng = 0
        For Y = 1 To m_Height
            For X = 1 To m_Width

                With iDATA(lLng)
                    LUTP = .Red
                    LUTY = .Green
                    m_Value = .Blue
                End With

                LUTP = CInt(((255 * (LUTP - LUTC)) / (LUTF - LUTC)))
                LUTY = CInt(((255 * (LUTY - LUTM)) / (LUTZ - LUTM)))
                m_Value = CInt(((255 * (m_Value - LUTT)) / (LUTD - LUTT)))

                ltob(LUTP)
                ltob(LUTY)
                ltob(m_Value)

                iDATA(lLng).Red = CByte(LUTP)
                iDATA(lLng).Green = CByte(LUTY)
                iDATA(lLng).Blue = CByte(m_Value)

                lLng = lLng + 1
            Next X
        Next Y
    End Sub

    ''' <summary>
    ''' Squeezes each row toward the centre so the image looks wrapped onto an ellipse: rows near
    ''' the vertical middle keep almost full width and rows near the top and bottom shrink most.
    ''' Drift is a row's left margin, and Coeff becomes its horizontal scale (width − 2 × Drift) /
    ''' width. With bBlankUnusedPx the region is first filled white, so the margins show white.
    ''' </summary>
    Private Sub MirrorRounded(ByVal bBlankUnusedPx As Boolean, ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim X, Y, XX, Drift, iPos As Integer
        Dim lLng, idepl As Integer
        Dim DX, Coeff As Double

        lLng = 0
        If (bBlankUnusedPx = True) Then
            For Y = 1 To m_Height
                For X = 1 To m_Width
                    With iDATA(lLng)
                        .Red = 255 : .Blue = 255 : .Green = 255
                    End With
                    lLng = lLng + 1
                Next X
            Next Y
            lLng = 0
        End If

        ' DX is half the width and Y is reused as half the height, both rounded by CInt; in the
        ' loop below, X is the row number.
        DX = CInt(m_Width / 2)
        Y = CInt(m_Height / 2)

        For X = 1 To m_Height
            ' For a 100 × 100 region, row 50 gives Coeff 0, Drift −1 and a scale of 1.02. Row 1
            ' gives ((1 − 50) / 50)² = 0.9604 and 1 − √0.0396 ≈ 0.801, so Drift is 40 − 1 = 39 and
            ' the scale 22 / 100, and the row lands in columns 39 to 61.
            Coeff = CDbl((((X - Y) / Y) ^ 2))
            If (Coeff > 1) Then Coeff = 1
            Drift = CInt(DX * (1 - Math.Sqrt(1 - Coeff))) - 1
            Coeff = (m_Width - 2 * Drift) / m_Width
            For XX = 1 To m_Width
                ' iPos is clamped into the row before use. It is updated only after each write, so
                ' every write uses the position from the previous step, starting at 0. Source
                ' pixels come from the copy in row order through lLng.
                If (iPos < 0) Then
                    iPos = 0
                ElseIf (iPos > (m_Width - 1)) Then
                    iPos = m_Width - 1
                End If
                idepl = ((X - 1) * m_Width) + iPos

                With iDATA(idepl)
                    .Red = bDATA(lLng).Red : .Green = bDATA(lLng).Green : .Blue = bDATA(lLng).Blue
                End With

                iPos = CInt(Drift + (XX * Coeff))
                lLng = lLng + 1
            Next XX
        Next X

    End Sub

    ''' <summary>
    ''' Rotates each pixel around the region's centre by an angle that grows with its distance:
    ''' angle = distance / max(width, height) × nFactor / 10 × π, with nFactor clamped to 1–100.
    ''' Each output pixel takes its colour from the rotated position in the copy. With nFactor 10, a
    ''' pixel half the larger side away from the centre turns by π / 2.
    ''' </summary>
    Private Sub Twirl(ByVal nFactor As Double, ByVal bBlankUnusedPx As Boolean, ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim z, Dst, maxRows As Integer
        Dim Rayon As Double

        Dim GfxTwirlX As Integer
        Dim GfxTwirlY As Integer
        Dim lLng As Integer = 0

        If (m_Height > m_Width) Then
            maxRows = m_Height
        Else
            maxRows = m_Width
        End If
        GfxTwirlX = CInt(m_Width / 2)
        GfxTwirlY = CInt(m_Height / 2)
        If (nFactor < 1) Then nFactor = 1
        If (nFactor > 100) Then nFactor = 100

        Dim teta, sinus, cosinus As Double
        Dim Factor As Double = nFactor / 10 * Math.PI

        ' Here X counts rows and Y counts columns, while lLng walks the output in row order.
        For X As Integer = 1 To m_Height
            For Y As Integer = 1 To m_Width

                Rayon = Math.Sqrt((Y - GfxTwirlX) ^ 2 + (X - GfxTwirlY) ^ 2)
                teta = (Rayon / maxRows) * Factor
                sinus = Math.Sin(teta)
                cosinus = Math.Cos(teta)
                ' Dst is the source column and z the source row, both 1-based, after rotating by
                ' teta. A position outside the region whitens the pixel when bBlankUnusedPx is set
                ' and otherwise leaves it unchanged. Only an in-range position becomes an array
                ' index.
                Dst = CInt((GfxTwirlX + (Y - GfxTwirlX) * cosinus) - (X - GfxTwirlY) * sinus)
                If (Dst < 1) Or (Dst > m_Width) Then
                    If bBlankUnusedPx = True Then
                        With iDATA(lLng)
                            .Green = 255 : .Blue = 255 : .Red = 255
                        End With
                    End If
                Else
                    z = CInt((GfxTwirlY + (X - GfxTwirlY) * cosinus) + ((Y - GfxTwirlX) * sinus))
                    If (z < 1) Or (z > m_Height) Then
                        If bBlankUnusedPx = True Then
                            With iDATA(lLng)
                                .Green = 255 : .Blue = 255 : .Red = 255
                            End With
                        End If
                    Else
                        Dst = ((z - 1) * m_Width) + Dst - 1
                        With iDATA(lLng)
                            .Green = bDATA(Dst).Green : .Blue = bDATA(Dst).Blue : .Red = bDATA(Dst).Red
                        End With
                    End If
                End If
                lLng = lLng + 1
            Next Y
        Next X
    End Sub

    ''' <summary>
    ''' Inner edge detector: each channel of an interior pixel becomes its value minus the minimum
    ''' of its 3 × 3 neighbourhood in the copy. Flat areas go to 0, while a 200 next to a 50 keeps
    ''' 150. The result cannot fall below 0, because the window includes the pixel itself, whose
    ''' iDATA value still equals the copy when it is read.
    ''' </summary>
    Private Sub ConnectedContour(ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim X As Integer
        Dim Y As Integer
        Dim z As Integer
        Dim iCoeff, iVal, iImgVal As Integer

        z = 0
        For Y = 2 To m_Height - 1
            For X = 2 To m_Width - 1
                z = ((Y - 1) * m_Width) + (X - 1)
                iCoeff = 255
                iImgVal = bDATA(z - m_Width - 1).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - m_Width).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - m_Width + 1).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - 1).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + m_Width - 1).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + m_Width).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + m_Width + 1).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iVal = iDATA(z).Red
                iVal = iVal - iCoeff
                iDATA(z).Red = CByte(iVal)

                iCoeff = 255
                iImgVal = bDATA(z - m_Width - 1).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - m_Width).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - m_Width + 1).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - 1).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + m_Width - 1).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + m_Width).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + m_Width + 1).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iVal = iDATA(z).Green
                iVal = iVal - iCoeff
                iDATA(z).Green = CByte(iVal)

                iCoeff = 255
                iImgVal = bDATA(z - m_Width - 1).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - m_Width).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - m_Width + 1).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - 1).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + m_Width - 1).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + m_Width).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + m_Width + 1).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iVal = iDATA(z).Blue
                iVal = iVal - iCoeff
                iDATA(z).Blue = CByte(iVal)
            Next X
        Next Y


    End Sub

    ''' <summary>
    ''' Black-and-white conversion with a fixed 4 × 4 threshold matrix holding 1 to 16. Each pixel's
    ''' gray (R + G + B) \ 3 is reduced to a level 1 + gray \ 16, from 1 to 16, and compared with
    ''' the matrix entry chosen by column mod 4 and row mod 4. A level below that entry gives black,
    ''' anything else white.
    ''' </summary>
    Private Sub OrderedDitherBW(ByRef iDATA() As ColorArgb)
        ' scaled dither matrix
        Dim X, Y, XX, YY, ImgVal, Pixel, z As Integer
        Dim DitherArr(4, 4) As Byte
        Dim LUTL(765) As Integer
        z = 0 : Pixel = 0
        DitherArr(1, 1) = CByte(1) : DitherArr(1, 2) = CByte(9) : DitherArr(1, 3) = CByte(3) : DitherArr(1, 4) = CByte(11)
        DitherArr(2, 1) = CByte(13) : DitherArr(2, 2) = CByte(5) : DitherArr(2, 3) = CByte(15) : DitherArr(2, 4) = CByte(7)
        DitherArr(3, 1) = CByte(4) : DitherArr(3, 2) = CByte(12) : DitherArr(3, 3) = CByte(2) : DitherArr(3, 4) = CByte(10)
        DitherArr(4, 1) = CByte(16) : DitherArr(4, 2) = CByte(8) : DitherArr(4, 3) = CByte(14) : DitherArr(4, 4) = CByte(6)
        For X = 0 To 765
            ' Gray 128 gives level 9, so in each 4 × 4 tile the seven pixels whose entries exceed
            ' 9 turn black. Gray 255 gives level 16, and the whole tile stays white.
            LUTL(X) = CInt(1 + (X \ 3) \ 16)
        Next
        For X = 1 To m_Height
            For Y = 1 To m_Width
                With iDATA(z)
                    ' XX, YY and Pixel briefly hold Blue, Green and Red here before XX and YY are
                    ' reused as matrix indices.
                    Pixel = .Red : YY = .Green : XX = .Blue
                End With
                ImgVal = LUTL(XX + YY + Pixel)
                XX = 1 + ((Y - 1) Mod 4)
                YY = 1 + ((X - 1) Mod 4)
                If (ImgVal < DitherArr(XX, YY)) Then
                    With iDATA(z)
                        .Red = 0 : .Green = 0 : .Blue = 0
                    End With
                Else
                    With iDATA(z)
                        .Red = 255 : .Green = 255 : .Blue = 255
                    End With
                End If
                z = z + 1
            Next
        Next X
    End Sub

    ''' <summary>
    ''' Thresholds each pixel against the three bytes of BackCol as split by GetRGB. A pixel turns
    ''' black only when its Blue is below the lowest byte, its Green below the second and its Red
    ''' below the third; every other pixel turns white. With 128 in each byte, (100, 100, 100)
    ''' becomes black and (100, 200, 100) white.
    ''' </summary>
    Private Sub NearestColorBW(ByVal BackCol As Integer, ByRef iDATA() As ColorArgb)

        Dim X, z, iR, iG, iB, iX, iY, iZ As Integer

        z = 0
        GetRGB(BackCol, iR, iG, iB)
        For Y As Integer = 1 To m_Height
            For X = 1 To m_Width
                With iDATA(z)
                    iX = .Red : iY = .Green : iZ = .Blue
                End With

                If (iZ < iR) And (iY < iG) And (iX < iB) Then
                    With iDATA(z)
                        .Red = 0 : .Green = 0 : .Blue = 0
                    End With
                Else
                    With iDATA(z)
                        .Red = 255 : .Green = 255 : .Blue = 255
                    End With
                End If

                z = z + 1
            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' Permutes the channels according to Modo, always reading the original values. Mode 1 moves
    ''' Green into Red, Blue into Green and Red into Blue; mode 2 moves Blue into Red, Red into
    ''' Green and Green into Blue. Mode 3 swaps Red and Green, 4 swaps Red and Blue, and 5 swaps
    ''' Green and Blue. Any other Modo leaves pixels unchanged.
    ''' </summary>
    Private Sub SwapBank(ByVal Modo As Integer, ByRef iDATA() As ColorArgb)

        Dim Red, Green, Blue As Byte
        Dim X, Y, z As Integer

        z = 0

        For Y = 1 To m_Height
            For X = 1 To m_Width
                With iDATA(z)
                    Red = .Red : Green = .Green : Blue = .Blue
                    Select Case Modo

                        Case 1  'Blue/Red/Green
                            .Red = Green : .Green = Blue : .Blue = Red

                        Case 2  'Green/Blue/Red
                            .Red = Blue : .Green = Red : .Blue = Green

                        Case 3  'Red/Green/Blue
                            .Red = Green : .Green = Red : .Blue = Blue

                        Case 4  'Green/Red/Blue
                            .Red = Blue : .Green = Green : .Blue = Red

                        Case 5  'Blue/Green/Red
                            .Red = Red : .Green = Blue : .Blue = Green

                    End Select

                    z = z + 1
                End With
            Next X
        Next Y
    End Sub

    ''' <summary>
    ''' Spreads channel values away from the region's mean gray by a factor of (Factor + 100) / 100.
    ''' The first pass averages (R + G + B) \ 3 over all pixels. The table is then rebuilt as (v −
    ''' mean) × Coeff + mean and applied to each channel.
    ''' </summary>
    Private Sub contrast(ByVal Factor As Integer, ByRef iDATA() As ColorArgb)
        Dim Col_B1, Col_G1, Col_R1, Col_Bp, Col_Gp, Col_Rp, lLng As Integer
        Dim GrayB, TotalB As Double
        Dim NbPx As Double
        Dim Coeff As Single
        Dim LUTL(765) As Integer
        lLng = 0

        For X As Integer = 0 To 765
            LUTL(X) = CInt(X \ 3)
        Next
        GrayB = 0 : TotalB = 0

        For Y As Integer = 1 To m_Height
            For X As Integer = 1 To m_Width
                With iDATA(lLng)
                    Col_R1 = .Red : Col_G1 = .Green : Col_B1 = .Blue
                End With
                TotalB = TotalB + LUTL(Col_B1 + Col_G1 + Col_R1)
                NbPx = NbPx + 1
                lLng = lLng + 1
            Next X
        Next Y

        GrayB = Int(TotalB / NbPx)
        Coeff = CSng((Factor + 100) / 100)

        For Z As Integer = 0 To 255
            ' The array that held the sums divided by 3 is reused, and only entries 0–255 are
            ' rewritten, which covers every per-channel lookup. With Factor 100 (Coeff 2) and a
            ' mean of 100, 200 becomes 300, 100 stays 100 and 50 becomes 0.
            LUTL(Z) = CInt(((Z - GrayB) * Coeff) + GrayB)
        Next Z

        lLng = 0

        For Y As Integer = 1 To m_Height
            For X As Integer = 1 To m_Width

                With iDATA(lLng)
                    Col_Rp = LUTL(CInt(.Red))
                    Col_Gp = LUTL(CInt(.Green))
                    Col_Bp = LUTL(CInt(.Blue))
                End With

                ' Out-of-range channels are not simply clipped. Half of any excess or deficit is
                ' passed to the other two channels and the offending channel is pinned, repeating
                ' until all three fit. The pixel (200, 100, 50) above maps to (300, 100, 0); Red's
                ' excess of 45 adds 22 to the others, giving (255, 122, 22). All three at or below
                ' 0 become black, and all at or above 255 white.
                While (Col_Rp < 0) Or (Col_Rp > 255) Or (Col_Gp < 0) Or (Col_Gp > 255) Or (Col_Bp < 0) Or (Col_Bp > 255)
                    If Col_Rp <= 0 And Col_Gp <= 0 And Col_Bp <= 0 Then
                        Col_Rp = 0 : Col_Gp = 0 : Col_Bp = 0
                    End If
                    If Col_Rp >= 255 And Col_Gp >= 255 And Col_Bp >= 255 Then
                        Col_Rp = 255 : Col_Gp = 255 : Col_Bp = 255
                    End If
                    If (Col_Rp < 0) Then
                        Col_Gp = Col_Gp + (Col_Rp \ 2)
                        Col_Bp = Col_Bp + (Col_Rp \ 2)
                        Col_Rp = 0
                    End If
                    If (Col_Rp > 255) Then
                        Col_Gp = (Col_Gp + ((Col_Rp - 255) \ 2))
                        Col_Bp = (Col_Bp + ((Col_Rp - 255) \ 2))
                        Col_Rp = 255
                    End If
                    If (Col_Gp < 0) Then
                        Col_Rp = Col_Rp + (Col_Gp \ 2)
                        Col_Bp = Col_Bp + (Col_Gp \ 2)
                        Col_Gp = 0
                    End If
                    If (Col_Gp > 255) Then
                        Col_Rp = (Col_Rp + ((Col_Gp - 255) \ 2))
                        Col_Bp = (Col_Bp + ((Col_Gp - 255) \ 2))
                        Col_Gp = 255
                    End If
                    If (Col_Bp < 0) Then
                        Col_Gp = (Col_Gp + (Col_Bp \ 2))
                        Col_Rp = (Col_Rp + (Col_Bp \ 2))
                        Col_Bp = 0
                    End If
                    If (Col_Bp > 255) Then
                        Col_Gp = Col_Gp + ((Col_Bp - 255) \ 2)
                        Col_Rp = Col_Rp + ((Col_Bp - 255) \ 2)
                        Col_Bp = 255
                    End If
                End While

                iDATA(lLng).Red = CByte(Col_Rp)
                iDATA(lLng).Green = CByte(Col_Gp)
                iDATA(lLng).Blue = CByte(Col_Bp)

                lLng = lLng + 1
            Next X
        Next Y
    End Sub

    ''' <summary>
    ''' Mirror of Engrave: the pixel minus its lower-right neighbour, plus BackCol's components,
    ''' made positive and clamped, with the same crossing of the Red and Blue channels. A flat area
    ''' takes exactly the BackCol components, so a third byte of 128 yields Blue 128.
    ''' </summary>
    Private Sub Emboss(ByVal BackCol As Integer, ByRef iDATA() As ColorArgb)

        Dim X, Y, Green, Red, Blue, iX, z, iY, iZ As Integer
        z = 0
        GetRGB(BackCol, iX, iY, iZ)

        For Y = 1 To m_Height - 1
            For X = 1 To m_Width - 1

                z = ((Y - 1) * m_Width) + (X - 1)
                Blue = Math.Abs(CInt(iDATA(z).Red) - iDATA(z + 1 + m_Width).Red + iZ)
                Green = Math.Abs(CInt(iDATA(z).Green) - iDATA(z + 1 + m_Width).Green + iY)
                Red = Math.Abs(CInt(iDATA(z).Blue) - iDATA(z + 1 + m_Width).Blue + iX)

                If Blue > 255 Then Blue = 255
                If Blue < 0 Then Blue = 0
                If Green > 255 Then Green = 255
                If Green < 0 Then Green = 0
                If Red > 255 Then Red = 255
                If Red < 0 Then Red = 0

                iDATA(z).Red = CByte(Red)
                iDATA(z).Green = CByte(Green)
                iDATA(z).Blue = CByte(Blue)

            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' 3 × 3 sharpening: ((24 + Factor) × centre − 2 × sum of the eight neighbours) \ (8 + Factor),
    ''' clamped. Flat areas stay unchanged for any Factor, since (24 + F) × c − 16c = (8 + F) × c.
    ''' With Factor 0, a centre of 120 among neighbours of 100 gives (2880 − 1600) \ 8 = 160. A
    ''' larger Factor weakens the effect, and Factor −8 makes the divisor zero.
    ''' </summary>
    Private Sub Sharpen(ByVal Factor As Integer, ByRef iDATA() As ColorArgb)

        Dim X, Y, Green, Red, Blue, z, iCoeff, iHours As Integer
        z = 0
        iCoeff = 24 + Factor
        iHours = 8 + Factor

        For Y = 2 To m_Height - 1
            For X = 2 To m_Width - 1

                z = ((Y - 1) * m_Width) + (X - 1)
                Red = CInt(iDATA(z - m_Width).Red) + iDATA(z - 1).Red + iDATA(z + 1).Red +
                      iDATA(z + m_Width).Red + iDATA(z + 1 + m_Width).Red +
                      iDATA(z - 1 + m_Width).Red + iDATA(z + 1 - m_Width).Red +
                      iDATA(z - m_Width - 1).Red

                Red = ((iCoeff * (iDATA(z).Red)) - (2 * Red)) \ iHours


                Green = CInt(iDATA(z - m_Width).Green) + iDATA(z - 1).Green + iDATA(z + 1).Green +
                        iDATA(z + m_Width).Green + iDATA(z + 1 + m_Width).Green +
                        iDATA(z - 1 + m_Width).Green + iDATA(z + 1 - m_Width).Green +
                        iDATA(z - m_Width - 1).Green

                Green = ((iCoeff * (iDATA(z).Green)) - (2 * Green)) \ iHours

                Blue = CInt(iDATA(z - m_Width).Blue) + iDATA(z - 1).Blue + iDATA(z + 1).Blue +
                       iDATA(z + m_Width).Blue + iDATA(z + 1 + m_Width).Blue +
                       iDATA(z - 1 + m_Width).Blue + iDATA(z + 1 - m_Width).Blue +
                       iDATA(z - m_Width - 1).Blue

                Blue = ((iCoeff * (iDATA(z).Blue)) - (2 * Blue)) \ iHours

                If Blue > 255 Then Blue = 255
                If Blue < 0 Then Blue = 0
                If Green > 255 Then Green = 255
                If Green < 0 Then Green = 0
                If Red > 255 Then Red = 255
                If Red < 0 Then Red = 0

                iDATA(z).Red = CByte(Red)
                iDATA(z).Green = CByte(Green)
                iDATA(z).Blue = CByte(Blue)

            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' Horizontal edge relief over three rows of the copy: the right column minus the left column
    ''' of the 3 × 3 window, plus BackCol's components, clamped. Red and Blue are crossed as in
    ''' Engrave, and a flat area takes the BackCol components.
    ''' </summary>
    Private Sub EngraveMore(ByVal BackCol As Integer, ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim X, Y, Green, Red, Blue, iX, z, iY, iZ As Integer
        z = 0
        GetRGB(BackCol, iX, iY, iZ)

        For Y = 2 To m_Height - 1
            For X = 2 To m_Width - 1

                z = ((Y - 1) * m_Width) + (X - 1)
                Blue = CInt(bDATA(z + 1 - m_Width).Red) - bDATA(z - 1 - m_Width).Red + bDATA(z + 1).Red - bDATA(z - 1).Red + bDATA(z + 1 + m_Width).Red - bDATA(z - 1 + m_Width).Red + iZ
                Green = CInt(bDATA(z + 1 - m_Width).Green) - bDATA(z - 1 - m_Width).Green + bDATA(z + 1).Green - bDATA(z - 1).Green + bDATA(z + 1 + m_Width).Green - bDATA(z - 1 + m_Width).Green + iY
                Red = CInt(bDATA(z + 1 - m_Width).Blue) - bDATA(z - 1 - m_Width).Blue + bDATA(z + 1).Blue - bDATA(z - 1).Blue + bDATA(z + 1 + m_Width).Blue - bDATA(z - 1 + m_Width).Blue + iX

                If Red > 255 Then Red = 255
                If Red < 0 Then Red = 0
                If Green > 255 Then Green = 255
                If Green < 0 Then Green = 0
                If Blue > 255 Then Blue = 255
                If Blue < 0 Then Blue = 0

                iDATA(z).Red = CByte(Red)
                iDATA(z).Green = CByte(Green)
                iDATA(z).Blue = CByte(Blue)

            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' Same as EngraveMore with the sign reversed, the left column minus the right column, so edges
    ''' come out lit from the opposite side.
    ''' </summary>
    Private Sub EmbossMore(ByVal BackCol As Integer, ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim X, Y, Green, Red, Blue, iX, z, iY, iZ As Integer
        z = 0
        GetRGB(BackCol, iX, iY, iZ)

        For Y = 2 To m_Height - 1
            For X = 2 To m_Width - 1

                z = ((Y - 1) * m_Width) + (X - 1)
                Blue = CInt(bDATA(z - 1 - m_Width).Red) - bDATA(z + 1 - m_Width).Red + bDATA(z - 1).Red - bDATA(z + 1).Red + bDATA(z - 1 + m_Width).Red - bDATA(z + 1 + m_Width).Red + iZ
                Green = CInt(bDATA(z - 1 - m_Width).Green) - bDATA(z + 1 - m_Width).Green + bDATA(z - 1).Green - bDATA(z + 1).Green + bDATA(z - 1 + m_Width).Green - bDATA(z + 1 + m_Width).Green + iY
                Red = CInt(bDATA(z - 1 - m_Width).Blue) - bDATA(z + 1 - m_Width).Blue + bDATA(z - 1).Blue - bDATA(z + 1).Blue + bDATA(z - 1 + m_Width).Blue - bDATA(z + 1 + m_Width).Blue + iX

                If Red > 255 Then Red = 255
                If Red < 0 Then Red = 0
                If Green > 255 Then Green = 255
                If Green < 0 Then Green = 0
                If Blue > 255 Then Blue = 255
                If Blue < 0 Then Blue = 0

                iDATA(z).Red = CByte(Red)
                iDATA(z).Green = CByte(Green)
                iDATA(z).Blue = CByte(Blue)

            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' Replaces blocks of PixSize × PixSize pixels by their average from the source copy. PixSize 0
    ''' or below means 3. A block's average is computed when X is a multiple of PixSize and
    ''' reused for the following columns of that block.
    ''' </summary>
    Private Sub Pixelize(ByVal PixSize As Integer, ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim X, Y, iRed, iGreen, iBlue, z, NbPix, L1, L2, Y3 As Integer
        z = 0
        If (PixSize <= 0) Then PixSize = 3
        iRed = 0
        iGreen = 0
        iBlue = 0
        For Y2 As Integer = 1 To m_Height
            For X = 0 To m_Width - 1
                If (X Mod PixSize) = 0 Then
                    ' L1 is the block's first column (0-based) and L2 its first row (1-based).
                    ' With PixSize 4 and row Y2 = 6, L2 = (5 \ 4) × 4 + 1 = 5, so rows 5 to 8 are
                    ' summed.
                    L1 = (X \ PixSize) * PixSize
                    L2 = (((Y2 - 1) \ PixSize) * PixSize) + 1
                    iRed = 0 : iGreen = 0 : iBlue = 0
                    NbPix = 0
                    For Y = L1 To L1 + (PixSize - 1)
                        For Y3 = L2 To L2 + PixSize - 1
                            ' Blocks at the right or bottom edge are clipped to the region. NbPix
                            ' counts only the pixels actually summed, so a block only two pixels
                            ' wide is averaged over its real size.
                            If (Y < m_Width) And (Y3 <= m_Height) Then
                                iRed = iRed + bDATA(((Y3 - 1) * m_Width) + Y).Red
                                iGreen = iGreen + bDATA(((Y3 - 1) * m_Width) + Y).Green
                                iBlue = iBlue + bDATA(((Y3 - 1) * m_Width) + Y).Blue
                                NbPix = NbPix + 1
                            End If
                        Next Y3
                    Next Y
                    If (NbPix > 0) Then
                        iRed = iRed \ NbPix
                        iGreen = iGreen \ NbPix
                        iBlue = iBlue \ NbPix
                    End If
                End If
                iDATA(z).Blue = CByte(iBlue)
                iDATA(z).Green = CByte(iGreen)
                iDATA(z).Red = CByte(iRed)
                z = z + 1
            Next X
        Next Y2

    End Sub

    ''' <summary>
    ''' Laplacian edge detector on the copy: 8 × centre minus the eight neighbours, plus one BackCol
    ''' component, clamped. Flat areas take that component exactly; Red receives BackCol's third
    ''' byte and Blue its lowest byte. The Blue and Red variables are used crosswise, but the final
    ''' stores put each result back into its own channel.
    ''' </summary>
    Private Sub Contour(ByVal BackCol As Integer, ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim X, Y, Green, Red, Blue, iX, z, iY, iZ As Integer
        z = 0
        GetRGB(BackCol, iX, iY, iZ)

        For Y = 2 To m_Height - 1
            For X = 2 To m_Width - 1

                z = ((Y - 1) * m_Width) + (X - 1)
                Blue = CInt(bDATA(z - 1 - m_Width).Red) + bDATA(z - 1).Red + bDATA(z - 1 + m_Width).Red + bDATA(z - m_Width).Red + bDATA(z + m_Width).Red + bDATA(z + 1 - m_Width).Red + bDATA(z + 1).Red + bDATA(z + 1 + m_Width).Red
                Green = CInt(bDATA(z - 1 - m_Width).Green) + bDATA(z - 1).Green + bDATA(z - 1 + m_Width).Green + bDATA(z - m_Width).Green + bDATA(z + m_Width).Green + bDATA(z + 1 - m_Width).Green + bDATA(z + 1).Green + bDATA(z + 1 + m_Width).Green
                Red = CInt(bDATA(z - 1 - m_Width).Blue) + bDATA(z - 1).Blue + bDATA(z - 1 + m_Width).Blue + bDATA(z - m_Width).Blue + bDATA(z + m_Width).Blue + bDATA(z + 1 - m_Width).Blue + bDATA(z + 1).Blue + bDATA(z + 1 + m_Width).Blue

                Blue = (8 * bDATA(z).Red) - Blue + iZ
                Green = (8 * bDATA(z).Green) - Green + iY
                Red = (8 * bDATA(z).Blue) - Red + iX

                If Red > 255 Then Red = 255
                If Red < 0 Then Red = 0
                If Green > 255 Then Green = 255
                If Green < 0 Then Green = 0
                If Blue > 255 Then Blue = 255
                If Blue < 0 Then Blue = 0

                iDATA(z).Red = CByte(Blue)
                iDATA(z).Green = CByte(Green)
                iDATA(z).Blue = CByte(Red)

            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' Replaces each interior pixel with the mean of its eight neighbours, the centre excluded, so
    ''' neighbours summing to 800 give 100. The Red and Blue variables are crossed only in name;
    ''' each channel's mean returns to that channel. The work is in place, so the neighbours above
    ''' and to the left have already been blurred.
    ''' </summary>
    Private Sub Blurs(ByRef iDATA() As ColorArgb)

        Dim X, Y, Green, Red, Blue, z As Integer
        z = 0

        For Y = 2 To m_Height - 1
            For X = 2 To m_Width - 1

                z = ((Y - 1) * m_Width) + (X - 1)
                Blue = CInt(iDATA(z - 1 - m_Width).Red) + iDATA(z - 1).Red + iDATA(z - 1 + m_Width).Red + iDATA(z - m_Width).Red + iDATA(z + m_Width).Red + iDATA(z + 1 - m_Width).Red + iDATA(z + 1).Red + iDATA(z + 1 + m_Width).Red
                Blue = Blue \ 8

                Green = CInt(iDATA(z - 1 - m_Width).Green) + iDATA(z - 1).Green + iDATA(z - 1 + m_Width).Green + iDATA(z - m_Width).Green + iDATA(z + m_Width).Green + iDATA(z + 1 - m_Width).Green + iDATA(z + 1).Green + iDATA(z + 1 + m_Width).Green
                Green = Green \ 8

                Red = CInt(iDATA(z - 1 - m_Width).Blue) + iDATA(z - 1).Blue + iDATA(z - 1 + m_Width).Blue + iDATA(z - m_Width).Blue + iDATA(z + m_Width).Blue + iDATA(z + 1 - m_Width).Blue + iDATA(z + 1).Blue + iDATA(z + 1 + m_Width).Blue
                Red = Red \ 8

                iDATA(z).Red = CByte(Blue)
                iDATA(z).Green = CByte(Green)
                iDATA(z).Blue = CByte(Red)

            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' Directional gradient on the copy: 2 × upper-left + left + up − down − right − 2 ×
    ''' lower-right, averaged with the centre, raised by 50 and clamped. A flat area of 100 stays
    ''' 100, since (100 + 0) \ 2 + 50 = 100, while a flat 200 becomes 150. Each channel ends up back
    ''' in its own place.
    ''' </summary>
    Private Sub Relief(ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim X, Y, Green, Red, Blue, z As Integer
        z = 0

        For Y = 2 To m_Height - 1
            For X = 2 To m_Width - 1

                z = ((Y - 1) * m_Width) + (X - 1)
                Blue = 2 * bDATA(z - 1 - m_Width).Red + bDATA(z - 1).Red + bDATA(z - m_Width).Red - bDATA(z + m_Width).Red - bDATA(z + 1).Red - 2 * bDATA(z + 1 + m_Width).Red
                Green = 2 * bDATA(z - 1 - m_Width).Green + bDATA(z - 1).Green + bDATA(z - m_Width).Green - bDATA(z + m_Width).Green - bDATA(z + 1).Green - 2 * bDATA(z + 1 + m_Width).Green
                Red = 2 * bDATA(z - 1 - m_Width).Blue + bDATA(z - 1).Blue + bDATA(z - m_Width).Blue - bDATA(z + m_Width).Blue - bDATA(z + 1).Blue - 2 * bDATA(z + 1 + m_Width).Blue

                Blue = (bDATA(z).Red + Blue) \ 2 + 50
                Green = (bDATA(z).Green + Green) \ 2 + 50
                Red = (bDATA(z).Blue + Red) \ 2 + 50

                If Blue > 255 Then Blue = 255
                If Blue < 0 Then Blue = 0
                If Green > 255 Then Green = 255
                If Green < 0 Then Green = 0
                If Red > 255 Then Red = 255
                If Red < 0 Then Red = 0

                iDATA(z).Red = CByte(Blue)
                iDATA(z).Green = CByte(Green)
                iDATA(z).Blue = CByte(Red)

            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' Grayscale erosion: each channel of an interior pixel becomes the minimum of its 3 × 3
    ''' neighbourhood in the copy, so dark areas grow by one pixel and small bright specks vanish.
    ''' </summary>
    Private Sub Erode(ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim X As Integer
        Dim Y As Integer
        Dim z As Integer
        Dim iCoeff, iImgVal As Integer

        z = 0
        For Y = 2 To m_Height - 1
            For X = 2 To m_Width - 1
                z = ((Y - 1) * m_Width) + (X - 1)
                iCoeff = 255
                iImgVal = bDATA(z - 1 - m_Width).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - m_Width).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1 - m_Width).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - 1).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - 1 + m_Width).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + m_Width).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1 + m_Width).Red
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iDATA(z).Red = CByte(iCoeff)

                iCoeff = 255
                iImgVal = bDATA(z - 1 - m_Width).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - m_Width).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1 - m_Width).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - 1).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - 1 + m_Width).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + m_Width).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1 + m_Width).Green
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iDATA(z).Green = CByte(iCoeff)

                iCoeff = 255
                iImgVal = bDATA(z - 1 - m_Width).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - m_Width).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1 - m_Width).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - 1).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - 1 + m_Width).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + m_Width).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1 + m_Width).Blue
                If (iImgVal < iCoeff) Then iCoeff = iImgVal
                iDATA(z).Blue = CByte(iCoeff)
            Next X
        Next Y


    End Sub

    ''' <summary>
    ''' Grayscale dilation: each channel becomes the maximum over the 3 × 3 neighbourhood in the
    ''' copy, so bright areas grow by one pixel and small dark specks vanish.
    ''' </summary>
    Private Sub Dilate(ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim X As Integer
        Dim Y As Integer
        Dim z As Integer
        Dim iCoeff, iImgVal As Integer

        z = 0
        For Y = 2 To m_Height - 1
            For X = 2 To m_Width - 1
                z = ((Y - 1) * m_Width) + (X - 1)
                iCoeff = 0
                iImgVal = bDATA(z - 1 - m_Width).Red
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - m_Width).Red
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1 - m_Width).Red
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - 1).Red
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z).Red
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1).Red
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - 1 + m_Width).Red
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + m_Width).Red
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1 + m_Width).Red
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iDATA(z).Red = CByte(iCoeff)

                iCoeff = 0
                iImgVal = bDATA(z - 1 - m_Width).Green
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - m_Width).Green
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1 - m_Width).Green
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - 1).Green
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z).Green
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1).Green
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - 1 + m_Width).Green
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + m_Width).Green
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1 + m_Width).Green
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iDATA(z).Green = CByte(iCoeff)

                iCoeff = 0
                iImgVal = bDATA(z - 1 - m_Width).Blue
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - m_Width).Blue
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1 - m_Width).Blue
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - 1).Blue
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z).Blue
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1).Blue
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z - 1 + m_Width).Blue
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + m_Width).Blue
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iImgVal = bDATA(z + 1 + m_Width).Blue
                If (iImgVal > iCoeff) Then iCoeff = iImgVal
                iDATA(z).Blue = CByte(iCoeff)
            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' Sets R, G and B to their mean, rounded to the nearest integer: a sum of 100 gives 33 and a
    ''' sum of 101 gives 34. The table covers every possible sum from 0 to 765. Alpha is kept.
    ''' </summary>
    Private Sub Grayscale(ByRef iDATA() As ColorArgb)

        Dim LUTZ(765) As Byte
        Dim LUTX As Byte

        For x As Integer = 0 To 765
            LUTZ(x) = CByte(x / 3)
        Next x

        For Y As Integer = 0 To (m_Width * m_Height - 1)
            With iDATA(Y)
                LUTX = LUTZ(CInt(.Blue) + .Green + .Red)
                .Blue = LUTX
                .Green = LUTX
                .Red = LUTX
            End With
        Next Y

    End Sub

    ''' <summary>
    ''' 3 × 3 edge enhancement: ((9 + Factor) × centre − sum of the eight neighbours) \ (1 +
    ''' Factor), clamped. Flat areas are kept for any Factor, because (9 + F) × c − 8c = (1 + F) ×
    ''' c. Factor 0 gives the strongest setting, and Factor −1 makes the divisor zero. The work is
    ''' in place.
    ''' </summary>
    Private Sub EdgeEnhance(ByVal Factor As Integer, ByRef iDATA() As ColorArgb)

        Dim X, Y, Green, Red, Blue, z, iCoeff, iHours As Integer
        z = 0
        iCoeff = 9 + Factor
        iHours = 1 + Factor

        For Y = 2 To m_Height - 1
            For X = 2 To m_Width - 1

                z = ((Y - 1) * m_Width) + (X - 1)
                Red = CInt(iDATA(z - 1 - m_Width).Red) + iDATA(z - 1).Red + iDATA(z - 1 + m_Width).Red +
                      iDATA(z - m_Width).Red + iDATA(z + m_Width).Red + iDATA(z + 1 - m_Width).Red +
                      iDATA(z + 1).Red + iDATA(z + 1 + m_Width).Red

                Red = ((iCoeff * (iDATA(z).Red)) - Red) \ iHours

                Green = CInt(iDATA(z - 1 - m_Width).Green) + iDATA(z - 1).Green + iDATA(z - 1 + m_Width).Green +
                        iDATA(z - m_Width).Green + iDATA(z + m_Width).Green + iDATA(z + 1 - m_Width).Green +
                        iDATA(z + 1).Green + iDATA(z + 1 + m_Width).Green

                Green = ((iCoeff * (iDATA(z).Green)) - Green) \ iHours

                Blue = CInt(iDATA(z - 1 - m_Width).Blue) + iDATA(z - 1).Blue + iDATA(z - 1 + m_Width).Blue +
                       iDATA(z - m_Width).Blue + iDATA(z + m_Width).Blue + iDATA(z + 1 - m_Width).Blue +
                       iDATA(z + 1).Blue + iDATA(z + 1 + m_Width).Blue

                Blue = ((iCoeff * (iDATA(z).Blue)) - Blue) \ iHours

                If Blue > 255 Then Blue = 255
                If Blue < 0 Then Blue = 0
                If Green > 255 Then Green = 255
                If Green < 0 Then Green = 0
                If Red > 255 Then Red = 255
                If Red < 0 Then Red = 0

                iDATA(z).Blue = CByte(Blue)
                iDATA(z).Green = CByte(Green)
                iDATA(z).Red = CByte(Red)

            Next X
        Next Y


    End Sub

    ''' <summary>
    ''' Edge-preserving smoothing. For each channel, four 3 × 3 windows that each have the pixel as
    ''' a corner (upper-left, upper-right, lower-left, lower-right) are averaged. The pixel takes
    ''' the average of the window whose values deviate least, measured as summed absolute deviation.
    ''' Reading from the copy keeps the choice independent of earlier outputs, and a two-pixel
    ''' border is skipped.
    ''' </summary>
    Private Sub Aqua(ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)

        Dim Col_B, Col_R, X, Y, z, K As Integer
        Dim tmpList(4), tmpDispList(4) As Integer
        z = 0
        For Y = 3 To (m_Height - 2)
            For X = 3 To (m_Width - 2)
                z = ((Y - 1) * m_Width) + (X - 1)
                tmpList(1) = CInt(bDATA(z - 2 - (2 * m_Width)).Red) + bDATA(z - 1 - (2 * m_Width)).Red + bDATA(z - (2 * m_Width)).Red + bDATA(z - 2 - m_Width).Red + bDATA(z - 1 - m_Width).Red + bDATA(z - m_Width).Red + bDATA(z - 2).Red + bDATA(z - 1).Red + bDATA(z).Red
                tmpList(2) = CInt(bDATA(z + 2 - m_Width * 2).Red) + bDATA(z + 1 - m_Width * 2).Red + bDATA(z - m_Width * 2).Red + bDATA(z + 2 - m_Width).Red + bDATA(z + 1 - m_Width).Red + bDATA(z - m_Width).Red + bDATA(z + 2).Red + bDATA(z + 1).Red + bDATA(z).Red
                tmpList(3) = CInt(bDATA(z - 2 + m_Width * 2).Red) + bDATA(z - 1 + m_Width * 2).Red + bDATA(z + m_Width * 2).Red + bDATA(z - 2 + m_Width).Red + bDATA(z - 1 + m_Width).Red + bDATA(z + m_Width).Red + bDATA(z - 2).Red + bDATA(z - 1).Red + bDATA(z).Red
                tmpList(4) = CInt(bDATA(z + 2 + m_Width * 2).Red) + bDATA(z + 1 + m_Width * 2).Red + bDATA(z + m_Width * 2).Red + bDATA(z + 2 + m_Width).Red + bDATA(z + 1 + m_Width).Red + bDATA(z + m_Width).Red + bDATA(z + 2).Red + bDATA(z + 1).Red + bDATA(z).Red
                tmpList(1) = tmpList(1) \ 9
                tmpList(2) = tmpList(2) \ 9
                tmpList(3) = tmpList(3) \ 9
                tmpList(4) = tmpList(4) \ 9
                tmpDispList(1) = Math.Abs(bDATA(z - 2 - (2 * m_Width)).Red - tmpList(1)) + Math.Abs(bDATA(z - 1 - (2 * m_Width)).Red - tmpList(1)) + Math.Abs(bDATA(z - (2 * m_Width)).Red - tmpList(1)) + Math.Abs(bDATA(z - 2 - m_Width).Red - tmpList(1)) + Math.Abs(bDATA(z - 1 - m_Width).Red - tmpList(1)) + Math.Abs(bDATA(z - m_Width).Red - tmpList(1)) + Math.Abs(bDATA(z - 2).Red - tmpList(1)) + Math.Abs(bDATA(z - 1).Red - tmpList(1)) + Math.Abs(bDATA(z).Red - tmpList(1))
                tmpDispList(2) = Math.Abs(bDATA(z + 2 - m_Width * 2).Red - tmpList(2)) + Math.Abs(bDATA(z + 1 - m_Width * 2).Red - tmpList(2)) + Math.Abs(bDATA(z - m_Width * 2).Red - tmpList(2)) + Math.Abs(bDATA(z + 2 - m_Width).Red - tmpList(2)) + Math.Abs(bDATA(z + 1 - m_Width).Red - tmpList(2)) + Math.Abs(bDATA(z - m_Width).Red - tmpList(2)) + Math.Abs(bDATA(z + 2).Red - tmpList(2)) + Math.Abs(bDATA(z + 1).Red - tmpList(2)) + Math.Abs(bDATA(z).Red - tmpList(2))
                tmpDispList(3) = Math.Abs(bDATA(z - 2 + m_Width * 2).Red - tmpList(3)) + Math.Abs(bDATA(z - 1 + m_Width * 2).Red - tmpList(3)) + Math.Abs(bDATA(z + m_Width * 2).Red - tmpList(3)) + Math.Abs(bDATA(z - 2 + m_Width).Red - tmpList(3)) + Math.Abs(bDATA(z - 1 + m_Width).Red - tmpList(3)) + Math.Abs(bDATA(z + m_Width).Red - tmpList(3)) + Math.Abs(bDATA(z - 2).Red - tmpList(3)) + Math.Abs(bDATA(z - 1).Red - tmpList(3)) + Math.Abs(bDATA(z).Red - tmpList(3))
                tmpDispList(4) = Math.Abs(bDATA(z + 2 + m_Width * 2).Red - tmpList(4)) + Math.Abs(bDATA(z + 1 + m_Width * 2).Red - tmpList(4)) + Math.Abs(bDATA(z + m_Width * 2).Red - tmpList(4)) + Math.Abs(bDATA(z + 2 + m_Width).Red - tmpList(4)) + Math.Abs(bDATA(z + 1 + m_Width).Red - tmpList(4)) + Math.Abs(bDATA(z + m_Width).Red - tmpList(4)) + Math.Abs(bDATA(z + 2).Red - tmpList(4)) + Math.Abs(bDATA(z + 1).Red - tmpList(4)) + Math.Abs(bDATA(z).Red - tmpList(4))
                ' Col_R and Col_B are reused to hold the smallest deviation found so far and the
                ' number of its window. 99999 exceeds any real deviation, which is at most 9 × 255
                ' = 2295, so window 1 is always taken first. A later window wins only when its
                ' deviation is strictly smaller.
                Col_R = 99999
                Col_B = 0
                For K = 1 To 4
                    If tmpDispList(K) < Col_R Then
                        Col_R = tmpDispList(K)
                        Col_B = K
                    End If
                Next K
                iDATA(z).Red = CByte(tmpList(Col_B))

                tmpList(1) = CInt(bDATA(z - 2 - (2 * m_Width)).Blue) + bDATA(z - 1 - (2 * m_Width)).Blue + bDATA(z - (2 * m_Width)).Blue + bDATA(z - 2 - m_Width).Blue + bDATA(z - 1 - m_Width).Blue + bDATA(z - m_Width).Blue + bDATA(z - 2).Blue + bDATA(z - 1).Blue + bDATA(z).Blue
                tmpList(2) = CInt(bDATA(z + 2 - m_Width * 2).Blue) + bDATA(z + 1 - m_Width * 2).Blue + bDATA(z - m_Width * 2).Blue + bDATA(z + 2 - m_Width).Blue + bDATA(z + 1 - m_Width).Blue + bDATA(z - m_Width).Blue + bDATA(z + 2).Blue + bDATA(z + 1).Blue + bDATA(z).Blue
                tmpList(3) = CInt(bDATA(z - 2 + m_Width * 2).Blue) + bDATA(z - 1 + m_Width * 2).Blue + bDATA(z + m_Width * 2).Blue + bDATA(z - 2 + m_Width).Blue + bDATA(z - 1 + m_Width).Blue + bDATA(z + m_Width).Blue + bDATA(z - 2).Blue + bDATA(z - 1).Blue + bDATA(z).Blue
                tmpList(4) = CInt(bDATA(z + 2 + m_Width * 2).Blue) + bDATA(z + 1 + m_Width * 2).Blue + bDATA(z + m_Width * 2).Blue + bDATA(z + 2 + m_Width).Blue + bDATA(z + 1 + m_Width).Blue + bDATA(z + m_Width).Blue + bDATA(z + 2).Blue + bDATA(z + 1).Blue + bDATA(z).Blue
                tmpList(1) = tmpList(1) \ 9
                tmpList(2) = tmpList(2) \ 9
                tmpList(3) = tmpList(3) \ 9
                tmpList(4) = tmpList(4) \ 9
                tmpDispList(1) = Math.Abs(bDATA(z - 2 - (2 * m_Width)).Blue - tmpList(1)) + Math.Abs(bDATA(z - 1 - (2 * m_Width)).Blue - tmpList(1)) + Math.Abs(bDATA(z - (2 * m_Width)).Blue - tmpList(1)) + Math.Abs(bDATA(z - 2 - m_Width).Blue - tmpList(1)) + Math.Abs(bDATA(z - 1 - m_Width).Blue - tmpList(1)) + Math.Abs(bDATA(z - m_Width).Blue - tmpList(1)) + Math.Abs(bDATA(z - 2).Blue - tmpList(1)) + Math.Abs(bDATA(z - 1).Blue - tmpList(1)) + Math.Abs(bDATA(z).Blue - tmpList(1))
                tmpDispList(2) = Math.Abs(bDATA(z + 2 - m_Width * 2).Blue - tmpList(2)) + Math.Abs(bDATA(z + 1 - m_Width * 2).Blue - tmpList(2)) + Math.Abs(bDATA(z - m_Width * 2).Blue - tmpList(2)) + Math.Abs(bDATA(z + 2 - m_Width).Blue - tmpList(2)) + Math.Abs(bDATA(z + 1 - m_Width).Blue - tmpList(2)) + Math.Abs(bDATA(z - m_Width).Blue - tmpList(2)) + Math.Abs(bDATA(z + 2).Blue - tmpList(2)) + Math.Abs(bDATA(z + 1).Blue - tmpList(2)) + Math.Abs(bDATA(z).Blue - tmpList(2))
                tmpDispList(3) = Math.Abs(bDATA(z - 2 + m_Width * 2).Blue - tmpList(3)) + Math.Abs(bDATA(z - 1 + m_Width * 2).Blue - tmpList(3)) + Math.Abs(bDATA(z + m_Width * 2).Blue - tmpList(3)) + Math.Abs(bDATA(z - 2 + m_Width).Blue - tmpList(3)) + Math.Abs(bDATA(z - 1 + m_Width).Blue - tmpList(3)) + Math.Abs(bDATA(z + m_Width).Blue - tmpList(3)) + Math.Abs(bDATA(z - 2).Blue - tmpList(3)) + Math.Abs(bDATA(z - 1).Blue - tmpList(3)) + Math.Abs(bDATA(z).Blue - tmpList(3))
                tmpDispList(4) = Math.Abs(bDATA(z + 2 + m_Width * 2).Blue - tmpList(4)) + Math.Abs(bDATA(z + 1 + m_Width * 2).Blue - tmpList(4)) + Math.Abs(bDATA(z + m_Width * 2).Blue - tmpList(4)) + Math.Abs(bDATA(z + 2 + m_Width).Blue - tmpList(4)) + Math.Abs(bDATA(z + 1 + m_Width).Blue - tmpList(4)) + Math.Abs(bDATA(z + m_Width).Blue - tmpList(4)) + Math.Abs(bDATA(z + 2).Blue - tmpList(4)) + Math.Abs(bDATA(z + 1).Blue - tmpList(4)) + Math.Abs(bDATA(z).Blue - tmpList(4))
                Col_R = 99999
                Col_B = 0
                For K = 1 To 4
                    If tmpDispList(K) < Col_R Then
                        Col_R = tmpDispList(K)
                        Col_B = K
                    End If
                Next K
                iDATA(z).Blue = CByte(tmpList(Col_B))

                tmpList(1) = CInt(bDATA(z - 2 - (2 * m_Width)).Green) + bDATA(z - 1 - (2 * m_Width)).Green + bDATA(z - (2 * m_Width)).Green + bDATA(z - 2 - m_Width).Green + bDATA(z - 1 - m_Width).Green + bDATA(z - m_Width).Green + bDATA(z - 2).Green + bDATA(z - 1).Green + bDATA(z).Green
                tmpList(2) = CInt(bDATA(z + 2 - m_Width * 2).Green) + bDATA(z + 1 - m_Width * 2).Green + bDATA(z - m_Width * 2).Green + bDATA(z + 2 - m_Width).Green + bDATA(z + 1 - m_Width).Green + bDATA(z - m_Width).Green + bDATA(z + 2).Green + bDATA(z + 1).Green + bDATA(z).Green
                tmpList(3) = CInt(bDATA(z - 2 + m_Width * 2).Green) + bDATA(z - 1 + m_Width * 2).Green + bDATA(z + m_Width * 2).Green + bDATA(z - 2 + m_Width).Green + bDATA(z - 1 + m_Width).Green + bDATA(z + m_Width).Green + bDATA(z - 2).Green + bDATA(z - 1).Green + bDATA(z).Green
                tmpList(4) = CInt(bDATA(z + 2 + m_Width * 2).Green) + bDATA(z + 1 + m_Width * 2).Green + bDATA(z + m_Width * 2).Green + bDATA(z + 2 + m_Width).Green + bDATA(z + 1 + m_Width).Green + bDATA(z + m_Width).Green + bDATA(z + 2).Green + bDATA(z + 1).Green + bDATA(z).Green
                tmpList(1) = tmpList(1) \ 9
                tmpList(2) = tmpList(2) \ 9
                tmpList(3) = tmpList(3) \ 9
                tmpList(4) = tmpList(4) \ 9
                tmpDispList(1) = Math.Abs(bDATA(z - 2 - (2 * m_Width)).Green - tmpList(1)) + Math.Abs(bDATA(z - 1 - (2 * m_Width)).Green - tmpList(1)) + Math.Abs(bDATA(z - (2 * m_Width)).Green - tmpList(1)) + Math.Abs(bDATA(z - 2 - m_Width).Green - tmpList(1)) + Math.Abs(bDATA(z - 1 - m_Width).Green - tmpList(1)) + Math.Abs(bDATA(z - m_Width).Green - tmpList(1)) + Math.Abs(bDATA(z - 2).Green - tmpList(1)) + Math.Abs(bDATA(z - 1).Green - tmpList(1)) + Math.Abs(bDATA(z).Green - tmpList(1))
                tmpDispList(2) = Math.Abs(bDATA(z + 2 - m_Width * 2).Green - tmpList(2)) + Math.Abs(bDATA(z + 1 - m_Width * 2).Green - tmpList(2)) + Math.Abs(bDATA(z - m_Width * 2).Green - tmpList(2)) + Math.Abs(bDATA(z + 2 - m_Width).Green - tmpList(2)) + Math.Abs(bDATA(z + 1 - m_Width).Green - tmpList(2)) + Math.Abs(bDATA(z - m_Width).Green - tmpList(2)) + Math.Abs(bDATA(z + 2).Green - tmpList(2)) + Math.Abs(bDATA(z + 1).Green - tmpList(2)) + Math.Abs(bDATA(z).Green - tmpList(2))
                tmpDispList(3) = Math.Abs(bDATA(z - 2 + m_Width * 2).Green - tmpList(3)) + Math.Abs(bDATA(z - 1 + m_Width * 2).Green - tmpList(3)) + Math.Abs(bDATA(z + m_Width * 2).Green - tmpList(3)) + Math.Abs(bDATA(z - 2 + m_Width).Green - tmpList(3)) + Math.Abs(bDATA(z - 1 + m_Width).Green - tmpList(3)) + Math.Abs(bDATA(z + m_Width).Green - tmpList(3)) + Math.Abs(bDATA(z - 2).Green - tmpList(3)) + Math.Abs(bDATA(z - 1).Green - tmpList(3)) + Math.Abs(bDATA(z).Green - tmpList(3))
                tmpDispList(4) = Math.Abs(bDATA(z + 2 + m_Width * 2).Green - tmpList(4)) + Math.Abs(bDATA(z + 1 + m_Width * 2).Green - tmpList(4)) + Math.Abs(bDATA(z + m_Width * 2).Green - tmpList(4)) + Math.Abs(bDATA(z + 2 + m_Width).Green - tmpList(4)) + Math.Abs(bDATA(z + 1 + m_Width).Green - tmpList(4)) + Math.Abs(bDATA(z + m_Width).Green - tmpList(4)) + Math.Abs(bDATA(z + 2).Green - tmpList(4)) + Math.Abs(bDATA(z + 1).Green - tmpList(4)) + Math.Abs(bDATA(z).Green - tmpList(4))
                Col_R = 99999
                Col_B = 0
                For K = 1 To 4
                    If tmpDispList(K) < Col_R Then
                        Col_R = tmpDispList(K)
                        Col_B = K
                    End If
                Next K
                iDATA(z).Green = CByte(tmpList(Col_B))

            Next X
        Next Y

    End Sub

    ''' <summary>
    ''' Shifts each column vertically by a sine offset: column X (0-based) moves up by CInt(sin((X +
    ''' 1) / m_HeightWave) × m_WidthWave) rows, and a negative offset moves it down. With 10 and 20,
    ''' column 31 gives sin(1.6) ≈ 0.9996 and moves 10 rows. Both parameters are raised to at least
    ''' 1. Pixels shifted outside the buffer are dropped, and pixels that receive nothing keep their
    ''' earlier content.
    ''' </summary>
    Private Sub hwaves(ByVal m_WidthWave As Double, ByVal m_HeightWave As Double, ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)
        Dim Dst, xpos, ty, z As Integer
        z = 0
        If m_WidthWave < 1 Then m_WidthWave = 1
        If m_HeightWave < 1 Then m_HeightWave = 1
        ty = 0
        For X As Integer = 0 To (m_Width - 1)
            ty = ty + 1
            xpos = CInt(Math.Sin(ty / m_HeightWave) * m_WidthWave)
            For Y As Integer = 1 To m_Height
                z = ((Y - 1) * m_Width) + X
                Dst = ((Y - 1) * m_Width) + X - (xpos * m_Width)
                If (Dst >= 0) And (Dst < (m_Width * m_Height)) Then
                    With iDATA(Dst)
                        .Red = bDATA(z).Red
                        .Green = bDATA(z).Green
                        .Blue = bDATA(z).Blue
                    End With
                End If

            Next Y
        Next X
    End Sub

    ''' <summary>
    ''' Row counterpart of hwaves: row Y (1-based) shifts left by CInt(sin(Y / m_HeightWave) ×
    ''' m_WidthWave) pixels, or right for a negative value. Targets outside the whole buffer are
    ''' dropped.
    ''' </summary>
    Private Sub vWaves(ByVal m_WidthWave As Double, ByVal m_HeightWave As Double, ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)
        Dim Dst, xpos, ty, z As Integer
        z = 0
        If m_WidthWave < 1 Then m_WidthWave = 1
        If m_HeightWave < 1 Then m_HeightWave = 1
        ty = 0
        For Y As Integer = 1 To m_Height
            ty = ty + 1
            xpos = CInt(Math.Sin(ty / m_HeightWave) * m_WidthWave)
            For X As Integer = 0 To Me.m_Width - 1
                z = ((Y - 1) * m_Width) + X
                Dst = ((Y - 1) * m_Width) + X - xpos
                If (Dst >= 0) And (Dst < (m_Width * m_Height)) Then
                    With iDATA(Dst)
                        .Red = bDATA(z).Red
                        .Green = bDATA(z).Green
                        .Blue = bDATA(z).Blue
                    End With
                End If
            Next X
        Next Y
    End Sub

    ''' <summary>
    ''' Splits a colour Integer into its three low bytes: R from bits 0–7, G from bits 8–15 and b
    ''' from bits 16–23. For example, 66051 = 3 + 2 × 256 + 1 × 65536 gives R 3, G 2 and b 1. The
    ''' filters use these values as BackCol offsets or thresholds.
    ''' </summary>
    Private Sub GetRGB(ByVal Col As Integer, ByRef R As Integer, ByRef G As Integer, ByRef b As Integer)
        R = Col Mod 256
        G = ((Col And 65280) \ 256) Mod 256
        b = (Col And 16711680) \ 65536
    End Sub

    ''' <summary>
    ''' Adds a separate offset to each channel, positive or negative, and clamps the result to
    ''' 0–255. Red 250 plus 20 gives 255, and Blue 10 minus 30 gives 0.
    ''' </summary>
    Private Sub AdjustRGB(ByVal nRedAdjust As Integer, ByVal nGreenAdjust As Integer, ByVal nBlueAdjust As Integer, ByRef iDATA() As ColorArgb)

        Dim R, G, b, nPixels, z As Integer
        nPixels = m_Width * m_Height - 1

        For z = 0 To nPixels
            With iDATA(z)
                b = .Blue + nBlueAdjust
                G = .Green + nGreenAdjust
                R = .Red + nRedAdjust
                If b > 255 Then
                    b = 255
                ElseIf b < 0 Then
                    b = 0
                End If
                If R > 255 Then
                    R = 255
                ElseIf R < 0 Then
                    R = 0
                End If
                If G > 255 Then
                    G = 255
                ElseIf G < 0 Then
                    G = 0
                End If

                .Blue = CByte(b)
                .Green = CByte(G)
                .Red = CByte(R)
            End With
        Next z
    End Sub

    ''' <summary>
    ''' Pattern replacement. Wherever the 3 × 3 window in the copy equals Matrix3x3xIN exactly in R,
    ''' G and B, with entries 0–8 in row order from the upper left, all nine output pixels are
    ''' overwritten with Matrix3x3xOUT. Alpha is neither compared nor written. Matching against the
    ''' copy keeps replacements from creating new matches, but overlapping matches write in scan
    ''' order, so the later window wins.
    ''' </summary>
    Private Sub MatrixFilter(ByRef oMatrix3x3xFilter As Matrix3x3xFilter, ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)
        Dim X, Y, z As Integer
        Dim bMatch As Boolean
        z = 0
        'ici on verifie que l'image comporte la mêmedescription des couleurs du filtre
        'c'est seulement si toutes les couleurs du filtre y sont présentesque l'on procède
        'au remplacement du motif
        For Y = 2 To m_Height - 1
            For X = 2 To m_Width - 1
                bMatch = False
                z = ((Y - 1) * m_Width) + (X - 1)
                ' if the upper left pixel match (R,G,B) value
                If ((bDATA(z - 1 - m_Width).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(0).Red) And (bDATA(z - 1 - m_Width).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(0).Green) And (bDATA(z - 1 - m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(0).Blue)) Then
                    ' if the upper pixel match (R,G,B) value
                    If ((bDATA(z - m_Width).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(1).Red) And (bDATA(z - m_Width).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(1).Green) And (bDATA(z - m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(1).Blue)) Then
                        ' if the upper right pixel match (R,G,B) value
                        If ((bDATA(z + 1 - m_Width).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(2).Red) And (bDATA(z + 1 - m_Width).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(2).Green) And (bDATA(z + 1 - m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(2).Blue)) Then
                            ' if the left pixel match (R,G,B) value
                            If ((bDATA(z - 1).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(3).Red) And (bDATA(z - 1).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(3).Green) And (bDATA(z - 1).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(3).Blue)) Then
                                ' if the middle pixel Match (R,G,B) value
                                If ((bDATA(z).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(4).Red) And (bDATA(z).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(4).Green) And (bDATA(z).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(4).Blue)) Then
                                    ' if the right pixel match (R,G,B) value
                                    If ((bDATA(z + 1).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(5).Red) And (bDATA(z + 1).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(5).Green) And (bDATA(z + 1).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(5).Blue)) Then
                                        ' if the lower left pixel match (R,G,B) value
                                        If ((bDATA(z - 1 + m_Width).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(6).Red) And (bDATA(z - 1 + m_Width).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(6).Green) And (bDATA(z - 1 + m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(6).Blue)) Then
                                            ' if the lower pixel match (R,G,B) value
                                            If ((bDATA(z + m_Width).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(7).Red) And (bDATA(z + m_Width).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(7).Green) And (bDATA(z + m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(7).Blue)) Then
                                                'if the lower right pixel Match (R,G,B) value
                                                If ((bDATA(z + 1 + m_Width).Red = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(8).Red) And (bDATA(z + 1 + m_Width).Green = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(8).Green) And (bDATA(z + 1 + m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xIN.n3xPixelsMatrix(8).Blue)) Then
                                                    bMatch = True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' if 3x3matrix And 8 arround pixels Matchs
                If (bMatch = True) Then
                    iDATA(z - 1 - m_Width).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(0).Red
                    iDATA(z - 1 - m_Width).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(0).Green
                    iDATA(z - 1 - m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(0).Blue
                    iDATA(z - m_Width).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(1).Red
                    iDATA(z - m_Width).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(1).Green
                    iDATA(z - m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(1).Blue
                    iDATA(z + 1 - m_Width).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(2).Red
                    iDATA(z + 1 - m_Width).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(2).Green
                    iDATA(z + 1 - m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(2).Blue
                    iDATA(z - 1).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(3).Red
                    iDATA(z - 1).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(3).Green
                    iDATA(z - 1).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(3).Blue
                    iDATA(z).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(4).Red
                    iDATA(z).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(4).Green
                    iDATA(z).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(4).Blue
                    iDATA(z + 1).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(5).Red
                    iDATA(z + 1).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(5).Green
                    iDATA(z + 1).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(5).Blue
                    iDATA(z - 1 + m_Width).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(6).Red
                    iDATA(z - 1 + m_Width).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(6).Green
                    iDATA(z - 1 + m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(6).Blue
                    iDATA(z + m_Width).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(7).Red
                    iDATA(z + m_Width).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(7).Green
                    iDATA(z + m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(7).Blue
                    iDATA(z + 1 + m_Width).Red = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(8).Red
                    iDATA(z + 1 + m_Width).Green = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(8).Green
                    iDATA(z + 1 + m_Width).Blue = oMatrix3x3xFilter.Matrix3x3xOUT.n3xPixelsMatrix(8).Blue
                End If
            Next X
        Next Y
    End Sub

    ''' <summary>
    ''' Twists the region around its centre. A pixel at distance r below rMax takes the colour found
    ''' in the copy at the same distance, rotated by r / (rMax / Koeff). An rMax of 0 means half the
    ''' diagonal, and Koeff is clamped to 1–100. In a 100 × 100 region with Koeff 10, rMax ≈ 70.7,
    ''' so a pixel 35 from the centre turns by about 5 radians. Source positions are clamped to the
    ''' region, and alpha is copied too.
    ''' </summary>
    Private Sub Swirl(ByVal Koeff As Double, ByVal rMax As Double, ByVal TranspColor As Integer, ByRef iDATA() As ColorArgb, ByRef bDATA() As ColorArgb)
        Dim x1 As Double
        Dim y1 As Double
        Dim lPixel As Integer
        Dim x2 As Integer
        Dim y2 As Integer
        Dim z As Integer
        Dim Rayon As Double

        Dim nwidth As Integer = m_Width
        Dim nheight As Integer = m_Height

        z = 0
        If rMax = 0 Then
            rMax = (Math.Sqrt(nwidth * nwidth + nheight * nheight)) / 2
        End If
        If Koeff < 1 Then Koeff = 1
        If Koeff > 100 Then Koeff = 100

        Koeff = rMax / Koeff

        For px0 As Integer = 1 To nwidth
            For py0 As Integer = 1 To nheight
                x2 = CInt(nwidth / 2 - px0)
                y2 = CInt(nheight / 2 - py0)
                Rayon = Math.Sqrt(x2 * x2 + y2 * y2)
                ' z is the output index of column px0 and row py0. The loops run column by column,
                ' but each index is computed directly, so the visiting order does not matter.
                z = (px0 + ((py0 - 1) * m_Width)) - 1
                If Rayon < rMax Then
                    x1 = Atan2(y2, x2)
                    y1 = x1 + Rayon / Koeff
                    x2 = CInt(nwidth / 2 - Rayon * Math.Cos(y1))
                    y2 = CInt(nheight / 2 - Rayon * Math.Sin(y1))
                    If x2 < 1 Then x2 = 1
                    If y2 < 1 Then y2 = 1
                    If x2 > nwidth Then x2 = nwidth
                    If y2 > nheight Then y2 = nheight
                    lPixel = (x2 - 1) + ((y2 - 1) * m_Width)

                    With iDATA(z)
                        .Blue = bDATA(lPixel).Blue : .Green = bDATA(lPixel).Green : .Red = bDATA(lPixel).Red : .Alpha = bDATA(lPixel).Alpha
                    End With

                End If
            Next py0
        Next px0
    End Sub

    ''' <summary>
    ''' Histogram equalisation driven by intensity. The method counts each pixel's (R + G + B) / 3
    ''' level, builds the cumulative count and maps level k to 255 × cumulative(k) / pixel count;
    ''' the table is then applied to R, G and B separately. With intensities 0, 0, 128 and 255,
    ''' level 0 maps to 127.5, rounded to 128, level 128 to 191.25, giving 191, and level 255 to
    ''' 255.
    ''' </summary>
    Private Sub EqualizeHistoIntensity(ByRef iDATA() As ColorArgb)
        Dim abHisto(255), z, K As Integer
        Dim abEqualHisto(255), fSumOfHistos, fHistoValue As Double
        Dim abTable(255) As Byte
        z = 0
        ' GetHistoIntensity returns its loop variable, which after a completed For loop equals
        ' width × height. That pixel count is the divisor here.
        fSumOfHistos = GetHistoIntensity(abHisto, iDATA)
        abEqualHisto(0) = abHisto(0)
        For K = 1 To 255
            abEqualHisto(K) = abEqualHisto(K - 1) + abHisto(K)
        Next K
        For K = 0 To 255
            fHistoValue = 255 * abEqualHisto(K) / fSumOfHistos
            dtob(fHistoValue)
            abTable(K) = CByte(fHistoValue)
        Next K
        z = 0
        For X As Integer = 1 To m_Height
            For Y As Integer = 1 To m_Width
                With iDATA(z)
                    .Blue = abTable(.Blue)
                    .Green = abTable(.Green)
                    .Red = abTable(.Red)
                End With
                z = z + 1
            Next
        Next X
    End Sub

    ''' <summary>
    ''' Adds a light spot. Within Ray of (X, Y), each channel gains 255 − Truncate(255 × distance /
    ''' Ray), capped at 255. The centre gains 255 and turns white, and a pixel half a radius away
    ''' gains 255 − 127 = 128. i and j start at max(0, …) while the index treats them as 1-based, so
    ''' positions that would map below index 0 are skipped by the range check.
    ''' </summary>
    Private Sub HALO(ByRef iDATA() As ColorArgb, ByVal X As Integer, ByVal Y As Integer, ByVal Ray As Integer)
        Dim z, MaxPos As Integer
        Dim nColor As Integer
        MaxPos = (m_Width * m_Height) - 1

        z = 0
        For i As Integer = Math.Max(0, Y - Ray) To Math.Min(Y + Ray, m_Height - 1)
            For j As Integer = Math.Max(0, X - Ray) To Math.Min(X + Ray, m_Width - 1)
                z = ((i - 1) * m_Width) + (j - 1)
                If ((z >= 0) And (z <= MaxPos)) Then
                    nColor = CInt(255 - Math.Min(Math.Truncate((255 * ((Math.Sqrt((j - X) ^ 2 + (i - Y) ^ 2)) / Ray))), 255))
                    With iDATA(z)
                        .Red = CByte(Math.Min(255, .Red + nColor))
                        .Green = CByte(Math.Min(255, .Green + nColor))
                        .Blue = CByte(Math.Min(255, .Blue + nColor))
                    End With
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Clamps an Integer in place to the byte range 0–255, so −4 becomes 0 and 300 becomes 255;
    ''' StretchHistogram calls it before each CByte.
    ''' </summary>
    Private Sub ltob(ByRef lVal As Integer)
        If lVal < 0 Then
            lVal = 0
        ElseIf lVal > 255 Then
            lVal = 255
        End If
    End Sub

    ''' <summary>
    ''' Double version of ltob, used by EqualizeHistoIntensity before each CByte, so 255.4 becomes
    ''' 255 and −0.5 becomes 0.
    ''' </summary>
    Private Sub dtob(ByRef lVal As Double)
        If lVal < 0 Then
            lVal = 0
        ElseIf lVal > 255 Then
            lVal = 255
        End If
    End Sub

    ''' <summary>
    ''' Returns the largest of three values; GetHistoMax uses it to pick the brightest channel of a
    ''' pixel.
    ''' </summary>
    Private Function Maximum(ByVal rR As Single, ByVal rG As Single, ByVal rB As Single) As Single
        If (rR > rG) Then
            If (rR > rB) Then
                Maximum = rR
            Else
                Maximum = rB
            End If
        Else
            If (rB > rG) Then
                Maximum = rB
            Else
                Maximum = rG
            End If
        End If
    End Function

    ''' <summary>
    ''' Adds one count per pixel to abHisto at its rounded mean of R, G and B, so a sum of 2 gives
    ''' CInt(0.667) = 1. abHisto needs 256 entries, and counts add onto what it already holds, so
    ''' pass a zeroed array. Returns width × height, the value z has after the loop.
    ''' </summary>
    Private Function GetHistoIntensity(ByRef abHisto() As Integer, ByRef iDATA() As ColorArgb) As Integer
        Dim z, p As Integer
        z = 0
        For z = 0 To (m_Width * m_Height) - 1
            p = CInt((CInt(iDATA(z).Red) + iDATA(z).Green + iDATA(z).Blue) / 3)
            abHisto(p) = abHisto(p) + 1
        Next
        Return z
    End Function

    ''' <summary>
    ''' Same counting as GetHistoIntensity, but by the Red value alone; the array must again be
    ''' zeroed and hold 256 entries.
    ''' </summary>
    Private Function GetHistoRed(ByRef abHisto() As Integer, ByRef iDATA() As ColorArgb) As Integer
        Dim z, p As Integer
        z = 0
        For z = 0 To (m_Width * m_Height) - 1
            p = iDATA(z).Red
            abHisto(p) = abHisto(p) + 1
        Next
        Return z
    End Function

    ''' <summary>
    ''' Green counterpart of GetHistoRed, returning the pixel count in the same way.
    ''' </summary>
    Private Function GetHistoGreen(ByRef abHisto() As Integer, ByRef iDATA() As ColorArgb) As Integer
        Dim z, p As Integer
        z = 0
        For z = 0 To (m_Width * m_Height) - 1
            p = iDATA(z).Green
            abHisto(p) = abHisto(p) + 1
        Next
        Return z
    End Function

    ''' <summary>
    ''' Blue counterpart of GetHistoRed, returning the pixel count in the same way.
    ''' </summary>
    Private Function GetHistoBlue(ByRef abHisto() As Integer, ByRef iDATA() As ColorArgb) As Integer
        Dim z, p As Integer
        z = 0
        For z = 0 To (m_Width * m_Height) - 1
            p = iDATA(z).Blue
            abHisto(p) = abHisto(p) + 1
        Next
        Return z
    End Function

    ''' <summary>
    ''' Counts each pixel at the largest of its three channels, as found by Maximum, and returns the
    ''' pixel count.
    ''' </summary>
    Private Function GetHistoMax(ByRef abHisto() As Integer, ByRef iDATA() As ColorArgb) As Integer
        Dim z, p As Integer
        z = 0
        For z = 0 To (m_Width * m_Height) - 1
            p = CInt(Maximum(iDATA(z).Red, iDATA(z).Green, iDATA(z).Blue))
            abHisto(p) = abHisto(p) + 1
        Next
        Return z
    End Function

    ''' <summary>
    ''' Returns 0 at the origin and replaces X = 0 by 0.0001 so the division below cannot fail.
    ''' CShort(True) is −1 in VB, so for negative X this adds pi to Math.Atan(y / X).
    ''' </summary>
    Private Function Atan2(ByVal y As Double, ByVal X As Double) As Double
        ' For y = 1 and X = −1, Math.Atan(−1) = −π/4, and subtracting π × (−1) gives 3π/4. For y =
        ' −1 and X = −1 the result is π/4 + π = 5π/4, so results lie between −π/2 and 3π/2 rather
        ' than between −π and π.
        If (X = 0) And (y = 0) Then
            Atan2 = 0
        Else
            If (X = 0) Then X = 0.0001
            Atan2 = Math.Atan(y / X) - (Math.PI * CShort(X < 0))
        End If
    End Function

    ''' <summary>
    ''' Sorts the first nine bytes ascending in place. After each pass, the position of the last
    ''' swap bounds the next pass, because everything beyond it is already in order. The loop stops
    ''' when a pass makes no swap or its last swap was at position 0. The array needs at least nine
    ''' entries.
    ''' </summary>
    Public Sub BubbleSortByte9(ByRef arValues() As Byte)
        Dim Change, i As Integer
        Dim count As Integer = 8
        Dim Temp As Byte
        Do
            Change = 0
            For i = 0 To count - 1
                If arValues(i) > arValues(i + 1) Then
                    Change = i
                    Temp = arValues(i)
                    arValues(i) = arValues(i + 1)
                    arValues(i + 1) = Temp
                End If
            Next i
            count = Change
        Loop While Change <> 0
    End Sub

End Class
