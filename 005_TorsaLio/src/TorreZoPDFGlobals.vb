' Shared PDF helpers: a raster target enum, a rotation-degree mapping, a pixel cap chosen by
' process bitness, and the screen DPI.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Friend Module TorreZoPDFGlobals

#Region "Public FUNCTION"

    Public Enum PdfRasterDestinationDev
        PRDDontCare
        PRDScreen
        PRDPrinter
        PRDPrinterGrayScale
    End Enum

    ''' <summary>
    ''' Keeps only the rotation angle and drops any flip, so values with no rotation return 0; for
    ''' example, Rotate270FlipX gives 270.
    ''' </summary>
    Public Function GDPDFPLUGToPDFRotation(ByVal Rotation As RotateFlipType) As Integer
        Dim result As Integer = 0I
        Select Case Rotation
            Case RotateFlipType.Rotate90FlipNone, RotateFlipType.Rotate90FlipX
                result = 90I
            Case RotateFlipType.Rotate270FlipNone, RotateFlipType.Rotate270FlipX
                result = 270I
            Case RotateFlipType.Rotate180FlipNone, RotateFlipType.Rotate180FlipX
                result = 180I
        End Select
        Return result
    End Function

    Public Function Get_MAX_MAX_PIXEL_FOR_PDF_RENDERING() As Integer
        ' A 4-byte pointer means a 32-bit process, which gets the lower cap of 10000; a 64-bit
        ' process gets 20000.
        If IntPtr.Size = 4I Then
            Return 10000I
        Else
            Return 20000I
        End If
    End Function

#End Region

#Region "Public CONST"

    Public Const DPI_SCREEN As Integer = 96
#End Region

End Module
