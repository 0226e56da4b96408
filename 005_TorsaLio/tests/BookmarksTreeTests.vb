Option Strict Off
Option Explicit On

Imports System.Linq
Imports System.Windows.Forms

''' <summary>
''' BookmarksTree bound to a viewer showing a PDF with an outline. Binding a viewer through the
''' public property begins with the BookmarksTree licence check, so the tree is bound through the
''' code behind it.
''' </summary>
<Collection("Viewer")>
Public Class BookmarksTreeTests
    Implements IDisposable

    Private ReadOnly m_Host As New ViewerHost()
    Private ReadOnly m_Tree As New BookmarksTree()

    Public Sub New()
        m_Host.AddLeft(m_Tree, 150)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Dispose()
    End Sub

    <Fact>
    Public Sub OutlineIsListedAndEachOfItsEntriesTurnsToItsPage()
        m_Host.Open(m_Host.MakePdf("outline.pdf", 3, True))
        m_Tree.LoadFromGdViewer_Internal(m_Host.Viewer)
        Dim tv As TreeView = m_Tree.Controls.OfType(Of TreeView)().First()
        Assert.Equal(New String() {"Chapter 1", "Chapter 2", "Chapter 3"}, tv.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
        ' Expanding a chapter swaps its placeholder for the sections.
        tv.Nodes(0).Expand()
        Application.DoEvents()
        Assert.Equal(New String() {"Section 1.1", "Section 1.2"}, tv.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
        For Each nodePage In {Tuple.Create(tv.Nodes(2), 3), Tuple.Create(tv.Nodes(0).Nodes(0), 2), Tuple.Create(tv.Nodes(0), 1), Tuple.Create(tv.Nodes(0).Nodes(1), 3)}
            tv.SelectedNode = nodePage.Item1
            Application.DoEvents()
            Assert.Equal(nodePage.Item2, m_Host.Viewer.CurrentPage)
        Next
    End Sub

    <Fact>
    Public Sub DocumentWithoutOutlineListsItsPages()
        m_Host.Open(m_Host.MakeImageFile("page.png", Color.White, ImageFormat.Png))
        m_Tree.LoadFromGdViewer_Internal(m_Host.Viewer)
        Dim tv As TreeView = m_Tree.Controls.OfType(Of TreeView)().First()
        Assert.Equal("Pages", tv.Nodes(0).Text)
        Assert.Equal("Page 1", tv.Nodes(0).Nodes(0).Text)
    End Sub
End Class
