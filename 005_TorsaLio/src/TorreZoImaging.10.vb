' Adds a progress event for Tesseract OCR to the partial imaging class.
Option Strict On
Option Explicit On
Imports TorsaLio.TorreZoPDFGlobals

Partial Public NotInheritable Class GdPictureImaging


#Region "COM IMaging"

    Public Event OCRTesseractProgress As OCRTesseractProgressEventHandler

#End Region


End Class
