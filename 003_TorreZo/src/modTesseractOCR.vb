''' <summary>
''' Declares the managed entry points into a native Tesseract OCR plugin DLL, along with the
''' structures that describe recognised characters, size filters and a character array with its
''' count. Each import binds by exact name to a stdcall-decorated export, and passes strings as
''' ANSI. The number after the @ in each export name is the byte count of its arguments. For _OCR@92
''' that is 23 four-byte arguments, so 23 × 4 = 92, and adding, removing or widening a parameter
''' means the name must change too. The three string parameters of that call use VBByRefStr, so text
''' the native side writes into them is copied back into the caller's variables.
''' </summary>
Friend Module modTesseractOCR

    Public Const OCR_FIXED_FONT As String = "Courier New"
    ''' <summary>
    ''' Every import below names this one DLL, so renaming or moving it breaks all five imports. The
    ''' failure appears at the first call at run time, not at compile time.
    ''' </summary>
    Private Const PLUGIN_FILE As String = "TorreZo.NET.ocr.tesseract.dll"

    ''' <summary>
    ''' An Integer code followed by ten Shorts, giving 24 bytes in sequential layout (4 + 10 × 2).
    ''' The box edges and the line number are 16-bit, so they cannot hold values above 32767.
    ''' </summary>
    Public Structure TESSERACTOCRPLUG_CHAR
        Public char_code As Integer
        Public Line As Short
        Public Left As Short
        Public Right As Short
        Public Top As Short
        Public Bottom As Short
        Public font_index As Short
        Public confidence As Short
        Public point_size As Short
        Public blanks As Short
        Public formatting As Short
    End Structure


    ''' <summary>
    ''' Four Integer bounds on a character's width and height, 16 bytes in sequential layout.
    ''' </summary>
    Public Structure TESSERACTOCRPLUG_CHAR_FILTERS
        Public MinWidth As Integer
        Public MinHeight As Integer
        Public MaxWidth As Integer
        Public MaxHeight As Integer
    End Structure

    ''' <summary>
    ''' The array and CharCount are set separately and nothing here keeps them equal. Any code that
    ''' reads both must check CharCount against the array's bounds, and the array is Nothing until
    ''' it is assigned.
    ''' </summary>
    Public Structure ARRAY_TESSERACTOCRPLUG_CHAR
        Public TESSERACTOCRPLUG_CHARACTER() As TESSERACTOCRPLUG_CHAR
        Public CharCount As Integer
    End Structure

    ' High level OCR Function, only one call is needed
    ' to output the OCRTEXT one the specified output
    <Runtime.InteropServices.DllImport(PLUGIN_FILE, EntryPoint:="_OCR@92", ExactSpelling:=True, CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
    Public Function TesseractOCR_(
                                <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lang As String,
                                <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef datapath As String,
                                <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef charlist As String,
                                ByRef [out] As IntPtr,
                                ByRef ocrerrcode As Integer,
                                ByVal Width As Integer,
                                ByVal Height As Integer,
                                ByVal bits As IntPtr,
                                ByVal bpp As Integer,
                                ByVal stride As Integer,
                                ByRef wcount As Integer,
                                ByVal LeftPos As Integer,
                                ByVal RightPos As Integer,
                                ByVal Top As Integer,
                                ByVal Bottom As Integer,
                                ByVal res1 As Integer,
                                ByVal res2 As Integer,
                                ByVal res3 As Integer,
                                ByVal res4 As Integer,
                                ByVal res5 As Integer,
                                ByVal res6 As Integer,
                                ByVal res7 As Integer,
                                ByVal res8 As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport(PLUGIN_FILE, EntryPoint:="_REINIT@0", ExactSpelling:=True, CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
    Public Sub TesseractREINIT_()
    End Sub

    <Runtime.InteropServices.DllImport(PLUGIN_FILE, EntryPoint:="_PASSCOUNT@4", ExactSpelling:=True, CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
    Public Function TesseractPASSCOUNT_(ByVal PassCount As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport(PLUGIN_FILE, EntryPoint:="_CLEAR@0", ExactSpelling:=True, CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
    Public Sub TesseractCLEAR_()
    End Sub

    <Runtime.InteropServices.DllImport(PLUGIN_FILE, EntryPoint:="_UNLOCK@16", ExactSpelling:=True, CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
    Public Sub TesseractUNLOCK_(ByVal k1 As Integer, ByVal k2 As Integer, ByVal k3 As Integer, ByVal k4 As Integer)
    End Sub

End Module
