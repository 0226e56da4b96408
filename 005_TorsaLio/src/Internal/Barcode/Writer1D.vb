Imports System.Drawing.Drawing2D

Namespace Internal.Barcode.Writer1D

    ''' <summary>
    ''' The 1D barcode writer: encodes the data of a symbology into its modules (the served
    ''' ZXing.Net one-dimensional encoders give the bar/space pattern) and draws them with
    ''' System.Drawing. A failure throws an exception whose message is the writer's error number
    ''' (the callers add 1000 to make it a status): 1 the data cannot be encoded in that
    ''' symbology, 2 a size too small for the modules, 3 a symbology it does not write.
    ''' The Key parameter is the writer's unlock key of the callers' interface; it is not used here.
    ''' </summary>
    Friend NotInheritable Class Barcode

        Private Const ERR_INVALID_DATA As Integer = 1
        Private Const ERR_TOO_SMALL As Integer = 2
        Private Const ERR_UNSUPPORTED_TYPE As Integer = 3

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The modules of the barcode, True for a bar, quiet zones not included.
        ''' </summary>
        Private Shared Function Encode(ByVal BarcodeType As Barcode1DWriterType, ByVal Data As String) As Boolean()
            If Data Is Nothing OrElse Data.Length = 0 Then Throw New Exception(ERR_INVALID_DATA.ToString())
            Dim writer As ZXing.OneD.OneDimensionalCodeWriter
            Select Case BarcodeType
                Case Barcode1DWriterType.Barcode1DWriterCode39 : writer = New ZXing.OneD.Code39Writer()
                Case Barcode1DWriterType.Barcode1DWriterCode128 : writer = New ZXing.OneD.Code128Writer()
                Case Barcode1DWriterType.Barcode1DWriterEAN13 : writer = New ZXing.OneD.EAN13Writer()
                Case Barcode1DWriterType.Barcode1DWriterEAN8 : writer = New ZXing.OneD.EAN8Writer()
                Case Barcode1DWriterType.Barcode1DWriterUPCA
                    ' A UPC-A symbol is the EAN-13 symbol of the same digits behind a leading 0.
                    writer = New ZXing.OneD.EAN13Writer()
                    Data = "0" & Data
                Case Barcode1DWriterType.Barcode1DWriterInterleaved2of5 : writer = New ZXing.OneD.ITFWriter()
                Case Else
                    Throw New Exception(ERR_UNSUPPORTED_TYPE.ToString())
            End Select
            Dim modules() As Boolean
            Try
                modules = writer.encode(Data)
            Catch ex As ArgumentException
                Throw New Exception(ERR_INVALID_DATA.ToString())
            End Try
            ' The encoders pad with quiet-zone modules; only the span from the first to the last bar
            ' is the symbol.
            Dim first As Integer = Array.IndexOf(modules, True)
            Dim last As Integer = Array.LastIndexOf(modules, True)
            If first < 0 Then Throw New Exception(ERR_INVALID_DATA.ToString())
            Dim symbol(last - first) As Boolean
            Array.Copy(modules, first, symbol, 0, symbol.Length)
            Return symbol
        End Function

        ''' <summary>
        ''' The modules as text: "1" for a bar module, "0" for a space module.
        ''' </summary>
        Friend Shared Function BarcodeEncodedValue(ByVal BarcodeType As Barcode1DWriterType, ByVal Data As String, ByVal Key As String) As String
            Dim modules() As Boolean = Encode(BarcodeType, Data)
            Dim sb As New System.Text.StringBuilder(modules.Length)
            For Each m As Boolean In modules
                sb.Append(If(m, "1"c, "0"c))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' The smallest width, in pixels, that draws every module at least one pixel wide.
        ''' </summary>
        Friend Shared Function BarcodeWidth(ByVal BarcodeType As Barcode1DWriterType, ByVal Data As String, ByVal Key As String) As Integer
            Return Encode(BarcodeType, Data).Length
        End Function

        ''' <summary>
        ''' Draws the barcode on a new 32 bpp bitmap of Width x Height: the background, then the
        ''' bars in ForeColor. The symbol is stretched by a whole number of pixels a module and
        ''' placed as Alignment says (a BarcodeAlign value: 0 near, 1 centre, 2 far); ShowText
        ''' writes the data under the bars in FontName at FontSize points.
        ''' </summary>
        Friend Shared Function BarcodeCreator(ByVal BarcodeType As Barcode1DWriterType, ByVal Data As String, ByVal ShowText As Boolean, ByVal ForeColor As Color, ByVal BackColor As Color, ByVal Width As Integer, ByVal Height As Integer, ByVal Key As String, ByVal FontName As String, ByVal FontSize As Single, ByVal Alignment As Integer) As Image
            Dim modules() As Boolean = Encode(BarcodeType, Data)
            If Width < modules.Length OrElse Height < 1 Then Throw New Exception(ERR_TOO_SMALL.ToString())
            Dim moduleWidth As Integer = Width \ modules.Length
            Dim symbolWidth As Integer = moduleWidth * modules.Length
            Dim x0 As Integer
            Select Case Alignment
                Case 0 : x0 = 0
                Case 2 : x0 = Width - symbolWidth
                Case Else : x0 = (Width - symbolWidth) \ 2
            End Select
            Dim bmp As New Bitmap(Width, Height, Imaging.PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.SmoothingMode = SmoothingMode.None
                g.Clear(BackColor)
                Dim barHeight As Integer = Height
                Dim textFont As Font = Nothing
                If ShowText Then
                    textFont = New Font(If(String.IsNullOrEmpty(FontName), "Arial", FontName), Math.Max(FontSize, 1), FontStyle.Regular, GraphicsUnit.Point)
                    barHeight = Math.Max(1, Height - CInt(Math.Ceiling(textFont.GetHeight(g))))
                End If
                Using b As New SolidBrush(ForeColor)
                    Dim i As Integer = 0
                    While i < modules.Length
                        If modules(i) Then
                            Dim runStart As Integer = i
                            While i < modules.Length AndAlso modules(i)
                                i += 1
                            End While
                            g.FillRectangle(b, x0 + runStart * moduleWidth, 0, (i - runStart) * moduleWidth, barHeight)
                        Else
                            i += 1
                        End If
                    End While
                    If textFont IsNot Nothing Then
                        Using sf As New StringFormat()
                            sf.Alignment = StringAlignment.Center
                            g.DrawString(Data, textFont, b, New RectangleF(x0, barHeight, symbolWidth, Height - barHeight), sf)
                        End Using
                        textFont.Dispose()
                    End If
                End Using
            End Using
            Return bmp
        End Function

    End Class

End Namespace
