''' <summary>
''' Exposes a COM-visible class that registers a license key through modUnlock.Unlock and reports a
''' fixed version number.
''' </summary>
<Microsoft.VisualBasic.ComClass("92348ADD-4EA9-417B-9F2B-710A9EF08546", "D1F9874B-0291-4BD9-9576-51E3836BAF5C", "268461FA-AD21-43F9-8D07-49CCEA457ECC")> _
Public NotInheritable Class LicenseManager
    ' Class Plumbing
    Public Const ClassId As String = "92348ADD-4EA9-417B-9F2B-710A9EF08546"
    Public Const InterfaceId As String = "D1F9874B-0291-4BD9-9576-51E3836BAF5C"
    ''' <summary>
    ''' These three GUIDs repeat the ComClass attribute's class, interface and events IDs in that
    ''' order.
    ''' </summary>
    Public Const EventsId As String = "268461FA-AD21-43F9-8D07-49CCEA457ECC"

    ''' <summary>
    ''' Returns whatever modUnlock.Unlock reports for the key, unchanged.
    ''' </summary>
    Public Function RegisterKEY(ByVal Key As String) As Boolean
        Return modUnlock.Unlock(Key)
    End Function

    Public Function GetVersion() As Double
        Return 9.2004
    End Function
End Class
