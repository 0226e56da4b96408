Option Strict Off
Option Explicit On

Imports System.Linq
Imports System.Windows.Forms
Imports GdPictureStatus = TorreZo.GdPictureStatus

''' <summary>
''' ThumbnailEx beside a viewer under Xvfb. Its public Load* calls begin with the ThumbnailEx licence
''' check (a message box with no key), so the tests load through the code behind it.
''' </summary>
<Collection("Viewer")>
Public Class ThumbnailExTests
    Implements IDisposable

    Private ReadOnly m_Host As New ViewerHost()
    Private ReadOnly m_Thumbs As New ThumbnailEx()

    Public Sub New()
        m_Host.AddLeft(m_Thumbs, 150)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Dispose()
    End Sub

    ''' <summary>The captions of the items, in their order.</summary>
    Private Function Captions() As String()
        Return m_Thumbs.Controls.OfType(Of ListView)().First().Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray()
    End Function

    ''' <summary>Lets the control's timer and worker make the thumbnails.</summary>
    Private Sub WaitLoaded()
        Dim deadline As Date = Date.Now.AddSeconds(20)
        While Not m_Thumbs.AllItemsLoaded AndAlso Date.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Assert.True(m_Thumbs.AllItemsLoaded)
    End Sub

    <Fact>
    Public Sub ViewerDocumentGivesOneThumbnailPerPageAndSelectionTurnsThePage()
        m_Host.Open(m_Host.MakePdf("thumbs.pdf", 3))
        Assert.Equal(GdPictureStatus.OK, m_Thumbs.LoadFromGdViewer_Internal(m_Host.Viewer))
        Assert.Equal(3, m_Thumbs.ItemCount)
        WaitLoaded()
        Assert.Equal(New String() {"Page 1", "Page 2", "Page 3"}, Captions())
        Dim selected As New List(Of Integer)
        AddHandler m_Thumbs.SelectedThumbnailChanged, Sub(i) selected.Add(i)
        Assert.Equal(GdPictureStatus.OK, m_Thumbs.SetItemSelectState(2, True))
        Application.DoEvents()
        Assert.Equal(3, m_Host.Viewer.CurrentPage)
        Assert.Contains(2, selected)
        ' A page turned in the viewer selects its thumbnail.
        m_Host.Viewer.DisplayPage(2)
        Application.DoEvents()
        Assert.True(m_Thumbs.GetItemSelectState(1))
    End Sub

    <Fact>
    Public Sub DirectoryAndFilesAreListedAndItemsMove()
        Dim a = m_Host.MakeImageFile("a.png", Color.Red, ImageFormat.Png)
        Dim b = m_Host.MakeImageFile("b.png", Color.Lime, ImageFormat.Png)
        File.WriteAllText(Path.Combine(m_Host.Dir, "notes.txt"), "not a picture")
        Assert.Equal(GdPictureStatus.OK, m_Thumbs.LoadFromDirectory_Internal(m_Host.Dir, False, New String() {"*.png"}))
        Assert.Equal(2, m_Thumbs.ItemCount)
        WaitLoaded()

        Dim c = m_Host.MakeImageFile("c.png", Color.Blue, ImageFormat.Png)
        Assert.Equal(GdPictureStatus.OK, m_Thumbs.LoadFromFiles_Internal(New String() {a, b, c}))
        Assert.Equal(3, m_Thumbs.ItemCount)
        WaitLoaded()
        Assert.Equal(New String() {"a.png", "b.png", "c.png"}, Captions())
        ' Moving the first item to the end shifts the others up (the move's licence check shows
        ' its message with no key, answered like a user).
        LicenceMessage.AnswerWhenShown()
        m_Thumbs.MoveItem_Internal(0, 2, True)
        Assert.Equal(New String() {"b.png", "c.png", "a.png"}, Captions())
        Dim changes As New List(Of Integer)
        AddHandler m_Thumbs.ItemSelectionChanged, Sub(i, s) If s Then changes.Add(i)
        m_Thumbs.SetItemSelectState(0, True)
        Application.DoEvents()
        Assert.Equal(New Integer() {0}, changes.ToArray())
    End Sub

    <Fact>
    Public Sub DragLeavingTheListStopsTheEdgeScrollAndTheHoverTint()
        Dim a = m_Host.MakeImageFile("a.png", Color.Red, ImageFormat.Png)
        Dim b = m_Host.MakeImageFile("b.png", Color.Lime, ImageFormat.Png)
        Assert.Equal(GdPictureStatus.OK, m_Thumbs.LoadFromFiles_Internal(New String() {a, b}))
        WaitLoaded()
        m_Thumbs.AllowMoveItems = True
        Dim lv As ListView = m_Thumbs.Controls.OfType(Of ListView)().First()
        Dim item As ListViewItem = lv.Items(1)
        Dim back As Color = item.BackColor
        Dim data As New DataObject("System.Windows.Forms.ListView+SelectedListViewItemCollection", lv.SelectedItems)
        Dim raise = Sub(name As String, e As EventArgs) GetType(Control).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lv, {e})
        Dim over = Function(p As Point) New DragEventArgs(data, 0, lv.PointToScreen(p).X, lv.PointToScreen(p).Y, DragDropEffects.Move, DragDropEffects.None)
        ' Over the second item it is tinted; then in the top edge band the list scrolls up.
        raise("OnDragOver", over(New Point(item.Bounds.X + 5, item.Bounds.Y + 5)))
        Assert.NotEqual(back, item.BackColor)
        raise("OnDragOver", over(New Point(item.Bounds.X + 5, 1)))
        Dim direction As Reflection.FieldInfo = lv.GetType().GetField("m_ScrollDirection", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Assert.Equal(0, CInt(direction.GetValue(lv)))
        raise("OnDragLeave", EventArgs.Empty)
        Assert.Equal(-1, CInt(direction.GetValue(lv)))
        Assert.Equal(back, item.BackColor)
        ' Back over the same item it is tinted again, and a drop in the edge band ends both too.
        raise("OnDragOver", over(New Point(item.Bounds.X + 5, item.Bounds.Y + 5)))
        Assert.NotEqual(back, item.BackColor)
        raise("OnDragOver", over(New Point(item.Bounds.X + 5, 1)))
        raise("OnDragDrop", over(New Point(item.Bounds.X + 5, 1)))
        Assert.Equal(-1, CInt(direction.GetValue(lv)))
        Assert.Equal(back, item.BackColor)
    End Sub

    <Fact>
    Public Sub ThumbnailListFreesItsPicturesAndItsWindowWhenDisposed()
        ' Disposed with the form that holds it, the list frees the pictures it keeps.
        Dim lv As New ListViewEx()
        Dim pic As New Bitmap(10, 10)
        lv.addBitmap(pic)
        Using f As New Form()
            f.Controls.Add(lv)
            f.Show()
            Application.DoEvents()
        End Using
        Assert.True(lv.IsDisposed)
        Assert.ThrowsAny(Of Exception)(Function() pic.Width)
        ' Disposed by its own call, the list is disposed as a control too.
        Dim alone As New ListViewEx()
        alone.Dispose()
        Assert.True(alone.IsDisposed)
    End Sub
End Class
