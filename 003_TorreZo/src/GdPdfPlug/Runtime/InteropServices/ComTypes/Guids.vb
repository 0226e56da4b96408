' Holds one interface identifier as a constant string in GUID text form.
Namespace GdPdfPlug.Runtime.InteropServices.ComTypes
    Public NotInheritable Class Guids
        Public Const IID_Guid As String = "00000001-0000-0000-C000-000000000046"
    End Class
End Namespace
