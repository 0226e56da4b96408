Imports System.Runtime.InteropServices.Marshal
Imports System.IO.Path
Imports System.IO
Imports System.Drawing.Printing
Imports System.Windows.Forms.Form
Imports TorsaLio.GdPictureImaging
Imports TorsaLio.TorreZoPDF
Imports System.Drawing

Partial Public Class GdViewer
    Inherits System.Windows.Forms.UserControl

#Region "Event"
#End Region

End Class
