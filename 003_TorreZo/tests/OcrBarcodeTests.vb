Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging
Imports TorreZo

''' <summary>
''' 003's OCR, begun behind its plug-in licence check (which shows a message box and refuses with
''' no key): the test calls the declared plug-in function and cTesseractOCR's own code that the
''' public call runs after the check.
''' </summary>
Public Class OcrBarcodeTests

    <Fact>
    Public Sub OCR_OfADrawnPage_GivesItsText()
        ' The page is drawn straight on a new image (LoadFromBitmap reads the stride through a
        ' licence-checked lock).
        Dim id As Integer
        Using New Bitmap(1, 1) ' starts GDI+ (System.Drawing does on first use)
        End Using
        Assert.Equal(TorreZoStatus.OK, modMain.CreateBitmapFromScan0(900, 160, 0, PixelFormat.Format24bppRgb, IntPtr.Zero, id, False, False))
        Using g As Graphics = Graphics.FromImage(modMain.GetGdiplusBitmap(id)), f As New Font(FontFamily.GenericSansSerif, 56, FontStyle.Regular, GraphicsUnit.Pixel)
            g.Clear(Color.White)
            g.DrawString("HELLO OCR 42", f, Brushes.Black, 30, 40)
        End Using
        Try
            ' What cTesseractOCR.TesseractOCR does after CheckLicenseOCRTesseract: the page locked
            ' as 24 bpp rows, handed to the declared plug-in, its characters read back and formatted.
            Dim bm As Bitmap = modMain.GetGdiplusBitmap(id)
            Dim data As System.Drawing.Imaging.BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
            Dim res As IntPtr, errCode, count, ret As Integer
            Try
                ret = modTesseractOCR.TesseractOCR_("eng", "/usr/share/tesseract-ocr/5/tessdata/", "", res, errCode, data.Width, data.Height, data.Scan0, 24, data.Stride, count, 0, data.Width, 0, data.Height, 0, 0, 0, 0, 0, 0, 0, 0)
            Finally
                bm.UnlockBits(data)
            End Try
            Assert.Equal(0, errCode)
            Assert.True(count > 0)
            Dim ocr As New cTesseractOCR()
            Dim chars() As modTesseractOCR.TESSERACTOCRPLUG_CHAR = Nothing
            ocr.DerefTesseractChars(res, count, chars, New modTesseractOCR.TESSERACTOCRPLUG_CHAR_FILTERS())
            Assert.Equal("HELLO OCR 42", ocr.GetFormatedText(chars, count).Trim())
            modTesseractOCR.TesseractCLEAR_()
        Finally
            modMain.DisposeImage(id)
        End Try
    End Sub

End Class
