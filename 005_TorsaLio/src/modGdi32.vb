''' <summary>
''' Declares GDI entry points from gdi32, plus GetDC from user32, with IntPtr handles, along with
''' the constants their parameters take. The calls follow the usual GDI order: SelectObject puts a
''' bitmap or pen into a device context from GetDC or CreateCompatibleDC. BeginPath and EndPath
''' bracket drawing before StrokePath, and BitBlt copies pixels with SRCCOPY. DIB_ values go to the
''' color-usage arguments of CreateDIBSection and SetDIBits, and BI_ values go to the compression in
''' their BITMAPINFO. PS_ flags are OR-ed into the ExtCreatePen style, and FLOODFILLBORDER or
''' FLOODFILLSURFACE picks the ExtFloodFill mode. SetICMProfile is declared Unicode, so its String
''' is passed as UTF-16.
''' </summary>
Friend Module modGdi32

    Friend Declare Function BeginPath Lib "gdi32" (ByVal hdc As IntPtr) As Integer
    Friend Declare Function BitBlt Lib "gdi32" (ByVal hDestDC As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal dwRop As Integer) As Integer
    Friend Declare Function CreateCompatibleBitmap Lib "gdi32" (ByVal hdc As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
    Friend Declare Function CreateCompatibleDC Lib "gdi32" (ByVal hdc As IntPtr) As IntPtr
    Friend Declare Function CreateDIBSection Lib "gdi32" (ByVal hdc As IntPtr, ByRef pbmi As modTypes.BITMAPINFO, ByVal iUsage As Integer, ByRef ppvBits As IntPtr, ByVal hSection As IntPtr, ByVal dwOffset As Integer) As IntPtr
    Friend Declare Function CreateSolidBrush Lib "gdi32" (ByVal crColor As Integer) As IntPtr
    Friend Declare Function DeleteDC Lib "gdi32" (ByVal hdc As IntPtr) As Integer
    Friend Declare Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As Integer
    Friend Declare Function ExtCreatePen Lib "gdi32" (ByVal dwPenStyle As Integer, ByVal dwWidth As Integer, ByRef lplb As modTypes.LOGBRUSH, ByVal dwStyleCount As Integer, ByVal lpStyle As Integer) As IntPtr
    Friend Declare Function EndPath Lib "gdi32" (ByVal hdc As IntPtr) As Integer
    Friend Declare Function GetDC Lib "user32" (ByVal HANDLE As IntPtr) As IntPtr
    Friend Declare Function GetDeviceCaps Lib "gdi32" (ByVal hdc As IntPtr, ByVal nIndex As Integer) As Integer
    Friend Declare Function GetPixel Lib "gdi32" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer) As Integer
    Friend Declare Function LineTo Lib "gdi32" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer) As Integer
    Friend Declare Function MoveToEx Lib "gdi32" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByRef lpPoint As modTypes.POINTAPI) As Integer
    Friend Declare Function SelectObject Lib "gdi32" (ByVal hdc As IntPtr, ByVal hObject As IntPtr) As IntPtr
    Friend Declare Function SetDIBits Lib "gdi32" (ByVal hdc As IntPtr, ByVal hBMP As IntPtr, ByVal uStartScan As Integer, ByVal cScanLines As Integer, ByVal lpvBits As IntPtr, ByRef lpbmi As modTypes.BITMAPINFO, ByVal fuColorUse As Integer) As Integer
    Friend Declare Unicode Function SetICMProfile Lib "gdi32" Alias "SetICMProfileW" (ByVal hdc As IntPtr, ByVal lpStr As String) As Integer
    Friend Declare Function SetICMMode Lib "gdi32" (ByVal hdc As IntPtr, ByVal n As Integer) As Integer
    Friend Declare Function SetROP2 Lib "gdi32" (ByVal hdc As IntPtr, ByVal nDrawMode As Integer) As Integer
    Friend Declare Function StrokePath Lib "gdi32" (ByVal hdc As IntPtr) As Integer
    Friend Declare Function ExtFloodFill Lib "Gdi32" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal crColor As Integer, ByVal wFillType As Integer) As Integer

    Friend Const DIB_RGB_COLORS As Short = 0
    Friend Const DIB_PAL_COLORS As Short = 1
    Friend Const DIB_PAL_INDICES As Short = 2
    Friend Const DIB_PAL_LOGINDICES As Short = 4
    Friend Const DIB_PAL_PHYSINDICES As Short = 2
    Friend Const BI_RGB As Short = 0
    Friend Const BI_RLE8 As Short = 1
    Friend Const BI_RLE4 As Short = 2
    Friend Const BI_BITFIELDS As Short = 3

    Friend Const CF_BITMAP As Short = 2
    Friend Const CF_PALETTE As Short = 9
    Friend Const CF_ENHMETAFILE As Integer = 14

    Friend Const OBJ_BITMAP As Short = 7
    Friend Const PS_GEOMETRIC As Long = &H10000
    Friend Const PS_ENDCAP_ROUND As Long = 0
    Friend Const PS_ENDCAP_SQUARE As Long = 256
    Friend Const PS_ENDCAP_FLAT As Long = 512
    Friend Const PS_SOLID As Long = 0
    Friend Const SRCCOPY As Integer = 13369376

    Friend Const FLOODFILLBORDER As Integer = 0
    Friend Const FLOODFILLSURFACE As Integer = 1

End Module
