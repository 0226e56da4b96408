' Compares ListView items by their current position, so sorting with it keeps the list's existing
' order.
Imports System.Windows.Forms

Friend NotInheritable Class ListViewItemComparer
    Implements IComparer

    Public Function Compare(x As Object, y As Object) As Integer Implements System.Collections.IComparer.Compare
        ' Index difference gives the sign; items at 2 and 5 yield -3, so 2 sorts first.
        Return CType(x, ListViewItem).Index - CType(y, ListViewItem).Index
    End Function

End Class
