' Exposes Win32 drawing calls from gdi32 and user32 to managed code through Declare statements,
' with the numeric constants those calls take. Handles go in and out as IntPtr. The usual GDI
' order applies: create a compatible DC and a bitmap or DIB section, select it into the DC, draw,
' blit, then restore the earlier selection and delete what was created.
Imports System.Runtime.InteropServices

Module modGdi32
    ''' <summary>
    ''' Raster operation for BitBlt and StretchBlt that copies source pixels straight to the
    ''' destination.
    ''' </summary>
    Public Const SRCCOPY As Integer = &HCC0020
    ''' <summary>
    ''' Values for the iUsage or fuColorUse argument of CreateDIBSection and SetDIBits, telling
    ''' whether the colour table holds RGB values or palette indices.
    ''' </summary>
    Public Const DIB_RGB_COLORS As Short = 0
    Public Const DIB_PAL_COLORS As Short = &H1S
    Public Const DIB_PAL_INDICES As Short = &H2S
    Public Const DIB_PAL_LOGINDICES As Short = &H4S
    Public Const DIB_PAL_PHYSINDICES As Short = &H2S

    ''' <summary>
    ''' Compression codes for a bitmap header; BI_RGB marks uncompressed pixel data.
    ''' </summary>
    Public Const BI_RGB As Short = 0
    Public Const BI_RLE8 As Short = 1
    Public Const BI_RLE4 As Short = 2
    Public Const BI_BITFIELDS As Short = 3

    ''' <summary>
    ''' Standard Windows clipboard format numbers; OBJ_BITMAP is an object type code of the kind
    ''' GetCurrentObject takes.
    ''' </summary>
    Public Const CF_BITMAP As Short = 2
    Public Const CF_PALETTE As Short = 9
    Public Const OBJ_BITMAP As Short = 7

    ''' <summary>
    ''' These are declared as 64-bit Long, while CreatePen and ExtCreatePen take Integer, so a
    ''' combined style must be narrowed. For example PS_GEOMETRIC Or PS_ENDCAP_FLAT Or PS_SOLID
    ''' gives 65536 + 512 = 66048.
    ''' </summary>
    Public Const PS_GEOMETRIC As Long = 65536
    Public Const PS_ENDCAP_ROUND As Long = 0
    Public Const PS_ENDCAP_SQUARE As Long = 256
    Public Const PS_ENDCAP_FLAT As Long = 512
    Public Const PS_SOLID As Long = 0

    ''' <summary>
    ''' For ExtFloodFill: BORDER fills outward until it meets crColor, and SURFACE fills the
    ''' connected area that already has crColor.
    ''' </summary>
    Public Const FLOODFILLBORDER As Integer = 0
    Public Const FLOODFILLSURFACE As Integer = 1

    Public Const CF_ENHMETAFILE As Integer = 14

    Declare Function BitBlt Lib "gdi32" (ByVal hDestDC As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal dwRop As Integer) As Integer
    Declare Function CreateCompatibleBitmap Lib "gdi32" (ByVal hdc As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
    Declare Function CreateCompatibleDC Lib "gdi32" (ByVal hdc As IntPtr) As IntPtr
    ''' <summary>
    ''' The two overloads are chosen by argument type: this one takes the header address as a plain
    ''' Integer, and the next one marshals a BITMAPINFO by reference.
    ''' </summary>
    Declare Function CreateDIBSection Lib "gdi32" (ByVal hdc As IntPtr, ByVal pbmi As Integer, ByVal iUsage As Integer, ByRef ppvBits As IntPtr, ByVal hSection As Integer, ByVal dwOffset As Integer) As IntPtr
    Declare Function CreateDIBSection Lib "gdi32" (ByVal hdc As IntPtr, ByRef pbmi As BITMAPINFO, ByVal iUsage As Integer, ByRef ppvBits As IntPtr, ByVal hSection As IntPtr, ByVal dwOffset As Integer) As IntPtr
    Declare Function CreateBrushIndirect Lib "gdi32" (ByRef lpLogBrush As LOGBRUSH) As IntPtr
    Declare Function CreatePen Lib "gdi32" (ByVal PenStyles As Integer, ByVal width As Integer, ByVal color As Integer) As IntPtr
    Declare Function CreateSolidBrush Lib "gdi32" (ByVal crColor As Integer) As IntPtr
    Declare Function DeleteDC Lib "gdi32" (ByVal hdc As IntPtr) As Integer
    Declare Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As Integer
    Declare Function ExtCreatePen Lib "gdi32" (ByVal dwPenStyle As Integer, ByVal dwWidth As Integer, ByRef lplb As LOGBRUSH, ByVal dwStyleCount As Integer, ByVal lpStyle As Integer) As IntPtr
    Declare Function FillRect Lib "user32" (ByVal hdc As IntPtr, ByRef lpRect As RECT, ByVal lplb As IntPtr) As Integer
    Declare Function GetCurrentObject Lib "gdi32" (ByVal hdc As IntPtr, ByVal uObjectType As Integer) As Integer
    Declare Function GetDC Lib "user32" (ByVal HANDLE As IntPtr) As IntPtr
    Declare Function GetDeviceCaps Lib "gdi32" (ByVal hdc As IntPtr, ByVal nIndex As Integer) As Integer
    ''' <summary>
    ''' The ANSI form fills lpStr as a writable buffer, and dw carries the buffer length in and the
    ''' needed length out.
    ''' </summary>
    Declare Function GetICMProfile Lib "gdi32" Alias "GetICMProfileA" (ByVal hdc As IntPtr, ByRef dw As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpStr As String) As Integer
    Declare Function LineTo Lib "gdi32" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer) As Integer
    ''' <summary>
    ''' lpPoint receives the position that held before the move, and LineTo then draws from the new
    ''' position.
    ''' </summary>
    Declare Function MoveToEx Lib "gdi32" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByRef lpPoint As POINTAPI) As Integer
    ''' <summary>
    ''' Returns the object that was selected before. It has to be selected back before the new
    ''' object or the DC is deleted.
    ''' </summary>
    Declare Function SelectObject Lib "gdi32" (ByVal hdc As IntPtr, ByVal hObject As IntPtr) As IntPtr
    Declare Function SetDIBits Lib "gdi32" (ByVal hdc As IntPtr, ByVal hBMP As IntPtr, ByVal uStartScan As Integer, ByVal cScanLines As Integer, ByVal lpvBits As IntPtr, ByRef lpbmi As BITMAPINFO, ByVal fuColorUse As Integer) As Integer
    Declare Function SetBkColor Lib "gdi32" (ByVal hdc As IntPtr, ByVal crColor As Integer) As Integer
    Declare Function SetBkMode Lib "gdi32" (ByVal hdc As IntPtr, ByVal nBkMode As Integer) As Integer
    Declare Unicode Function SetICMProfile Lib "gdi32" Alias "SetICMProfileW" (ByVal hdc As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpStr As String) As Integer
    Declare Function SetICMMode Lib "gdi32" (ByVal hdc As IntPtr, ByVal n As Integer) As Integer
    Declare Function SetROP2 Lib "gdi32" (ByVal hdc As IntPtr, ByVal nDrawMode As Integer) As Integer
    Declare Function StretchBlt Lib "gdi32" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, ByVal dwRop As Integer) As Integer
    ''' <summary>
    ''' Called with cbdata 0 and a null buf, it returns the buffer size that a second call needs.
    ''' </summary>
    Declare Function GetOutlineTextMetrics Lib "gdi32" Alias "GetOutlineTextMetricsA" (ByVal hdc As IntPtr, ByVal cbdata As Integer, ByVal buf As IntPtr) As Integer
    Declare Function ExtFloodFill Lib "Gdi32" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal crColor As Integer, ByVal wFillType As Integer) As Integer
End Module
