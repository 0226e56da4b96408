''' <summary>
''' Holds one string key constant for the 1D barcode writer, visible across the assembly.
''' </summary>
Friend Module modBarcode1DWriter
    Public Const Barcode1DWriter_KEY As String = "YOUR-BARCODE1DWRITER-KEY"
End Module
