''' <summary>
''' Holds one Friend string constant, reachable only from code within the same assembly.
''' </summary>
Module modBarcode1DWriter
    Friend Const Barcode1DWriter_KEY As String = "34393453495343FECKGEOGEOKFE34344"
End Module
