Module modOcTree

    ' ***************************************************************************
    '
    ' Module Name:  OcTree
    '
    ' Abstract:     Fast implementation of an OcTree algorithm for
    '               24 to 4/8 bit conversion
    '
    ' Parameters:
    '
    '   Image containing source data
    '   Pad bytes per image scan line (aligned on 32 bit boundary)
    '
    ' Returns:
    '
    '   Optimal Palette
    '   Palette indexes to source pixels
    ' ***************************************************************************

    Private Const ITER As Integer = 1023
    '
    ' The node structure.
    '
    ' Can be expanded to include other information, but this is
    ' the minimum we need.
    '
    Private Structure tNode
        ''' <summary>
        ''' A leaf uses cClrs as its pixel count and vRed, vGreen and vBlue as channel sums. For an
        ''' inner node, cClrs counts the children created. iNext links the node into a reducible
        ''' list or the free list.
        ''' </summary>
        Dim bIsLeaf As Boolean
        Dim bAddedReduce As Boolean
        ' Leaf info
        Dim cClrs As Integer
        Dim vRed As Double : Dim vGreen As Double : Dim vBlue As Double
        ''' <summary>
        ''' iChildren holds node indexes, with 0 meaning no child, so node 0 is never used. Nodes
        ''' made by ReDim Preserve have no array until Initialize runs.
        ''' </summary>
        <VBFixedArray(7)> Dim iChildren() As Integer
        Dim iNext As Integer
        Dim iPaletteIndex As Byte
        Public Sub Initialize()
            ReDim iChildren(7)
        End Sub
    End Structure

    ' ***************************************************************************
    '
    ' The masking values and the value array.
    '
    Private mask(7) As Integer
    ''' <summary>
    ''' value(b) is 1 only when b is a power of two, so value(c And mask(k)) is bit 7 - k of c as 0
    ''' or 1. The upper bound 128 keeps index 128 valid.
    ''' </summary>
    Private value(128) As Byte
    '
    ' The total number of nodes in the array.
    ' Also used to acess the array index.
    Private cNodes As Integer

    ' Variables global to these functions
    Private m_tPal() As ColorARGB
    ''' <summary>
    ''' Node 1 is the root.
    ''' </summary>
    Private aNodes() As tNode

    ' Node garbage recycler
    Private TopGarbage As Integer

    ' Reducible nodes per level.
    Private aReduce(8) As Integer

    ' ***************************************************************************
    '
    ' Returns an approximate index to the memorized palette
    ' inverse array, which is in palette format.
    Public Function ClosestIndex(Red As Byte, Green As Byte, Blue As Byte) As Byte
        ' Follows the colour's bits from the root to a leaf and returns that leaf's palette index.
        ' This is valid only after CreateOptimal has set iPaletteIndex, and a missing child is
        ' replaced by a non-empty sibling. Example: at level 1 (mask 128), R=200, G=100, B=130
        ' selects child 4 + 0 + 1 = 5.
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim iBranch As Integer
        Dim iDBranch As Integer
        Dim iDNode As Integer

        ' Returned when no child can be found.
        ClosestIndex = 0

        iBranch = 1
        Do
            l = 7 - k
            iDBranch = mask(k)
            iDNode = value(Blue And iDBranch) * 4 Or
                     value(Green And iDBranch) * 2 Or
                     value(Red And iDBranch)
            j = iBranch
            iBranch = aNodes(iBranch).iChildren(iDNode)

            i = 0
            Do While iBranch = 0
                iBranch = aNodes(j).iChildren(i)
                i = i + 1
                ' No node found.
                If i = 8 AndAlso iBranch = 0 Then
                    Exit Function
                End If
            Loop
            k = k + 1
        Loop While Not aNodes(iBranch).bIsLeaf

        ClosestIndex = aNodes(iBranch).iPaletteIndex
    End Function
    ''' <summary>
    ''' Works like ClosestIndex but replaces the colour with its palette entry. If no child is
    ''' found, the colour is left unchanged.
    ''' </summary>
    Public Sub ClosestIndexColors(ByRef Red As Byte, ByRef Green As Byte, ByRef Blue As Byte)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim iBranch As Integer
        Dim iDBranch As Integer
        Dim iDNode As Integer
        Dim index As Integer

        iBranch = 1
        Do
            l = 7 - k
            iDBranch = mask(k)
            iDNode = value(Blue And iDBranch) * 4 Or
                     value(Green And iDBranch) * 2 Or
                     value(Red And iDBranch)
            j = iBranch
            iBranch = aNodes(iBranch).iChildren(iDNode)

            i = 0
            Do While iBranch = 0
                iBranch = aNodes(j).iChildren(i)
                i = i + 1
                ' No node found.
                If i = 8 AndAlso iBranch = 0 Then
                    Exit Sub
                End If
            Loop
            k = k + 1
        Loop While Not aNodes(iBranch).bIsLeaf

        index = aNodes(iBranch).iPaletteIndex
        Red = m_tPal(index).Red
        Green = m_tPal(index).Green
        Blue = m_tPal(index).Blue
    End Sub

    ' ***************************************************************************
    '
    ' Add one color to the OcTree
    '
    Private Sub AddColor(ByVal iBranch As Integer, ByVal nLevel As Integer,
                         ByVal nDepth As Integer, ByRef cClr As Integer,
                         ByVal R As Byte, ByVal G As Byte, ByVal b As Byte)
        ' Descends one level per call, from the root at nLevel 1 down to nDepth, creating nodes as
        ' needed; nodes at nDepth are leaves. cClr counts distinct leaves and rises only when a
        ' leaf gets its first pixel.
        Dim iDBranch As Integer
        Dim iDNode As Integer
        Dim iCurBranch As Integer

        ' Find the child node for this level.
        iDBranch = mask(nLevel - 1)
        iDNode = value(b And iDBranch) * 4 Or
          value(G And iDBranch) * 2 Or
          value(R And iDBranch)

        ' Needed for nodes that gained no array when the node array grew.
        If aNodes(iBranch).iChildren Is Nothing Then aNodes(iBranch).Initialize()

        If aNodes(iBranch).iChildren(iDNode) = 0 Then
            iCurBranch = GetFreeNode()
            aNodes(iBranch).iChildren(iDNode) = iCurBranch
            aNodes(iBranch).cClrs = aNodes(iBranch).cClrs + 1

            With aNodes(iCurBranch)
                .bIsLeaf = (nLevel = nDepth)
                ' Recycled nodes keep their old sums and counts, so every new node is cleared
                ' here.
                .cClrs = 0
                .vRed = 0 : .vGreen = 0 : .vBlue = 0
                .iNext = 0
            End With
        Else
            iCurBranch = aNodes(iBranch).iChildren(iDNode)
        End If

        If Not aNodes(iCurBranch).bIsLeaf Then ' Recurse a level deeper if the branch is not a leaf.
            ' Add the branch to the reducible list.
            With aNodes(iCurBranch)
                ' Each inner node enters the list for its level once; bAddedReduce prevents a
                ' second insertion.
                If Not .bAddedReduce Then
                    .iNext = aReduce(nLevel)
                    aReduce(nLevel) = iCurBranch
                    .bAddedReduce = True
                End If
            End With

            AddColor(iCurBranch, nLevel + 1, nDepth, cClr, R, G, b)
        Else
            ' Add to the reducible pixel count if it's a leaf node.
            With aNodes(iCurBranch)
                If .cClrs = 0 Then cClr = cClr + 1
                .cClrs = .cClrs + 1

                .vRed = .vRed + R
                .vGreen = .vGreen + G
                .vBlue = .vBlue + b
            End With
        End If
    End Sub

    ' ***************************************************************************
    '
    ' Combine leaf nodes by reducing the color volume.
    '
    Private Function CombineNodes(ByRef lColors As Integer, ByVal nDepth As Integer) As Boolean
        ' Merges all children of one inner node into it and makes it a leaf. Returns False when no
        ' reducible node is left.
        Dim bAdded As Boolean
        Dim iBestNode As Integer

        bAdded = False

        ' The deepest level is taken first, so every child merged is already a leaf with final
        ' sums and count.
        For nDepth = nDepth To 1 Step -1
            If aReduce(nDepth) Then
                Exit For
            End If
        Next

        If nDepth Then
            ' Get the next reducible node
            iBestNode = aReduce(nDepth)
            aReduce(nDepth) = aNodes(iBestNode).iNext

            ' Loop through all the children
            Dim i As Integer
            Dim cChildren As Integer

            Dim vRed As Double
            Dim vGreen As Double
            Dim vBlue As Double
            Dim cClrs As Integer

            For i = 0 To 7
                If aNodes(iBestNode).iChildren(i) Then
                    vRed = vRed + aNodes(aNodes(iBestNode).iChildren(i)).vRed
                    vGreen = vGreen + aNodes(aNodes(iBestNode).iChildren(i)).vGreen
                    vBlue = vBlue + aNodes(aNodes(iBestNode).iChildren(i)).vBlue
                    cClrs = cClrs + aNodes(aNodes(iBestNode).iChildren(i)).cClrs

                    FreeNode(aNodes(iBestNode).iChildren(i))
                    cChildren = cChildren + 1
                    aNodes(iBestNode).iChildren(i) = 0
                End If
            Next i

            ' Adjust the color count by the number of children - 1.
            lColors = lColors - (cChildren - 1)

            ' Reset the leaf node
            With aNodes(iBestNode)
                ' Example: merging 3 leaves holding 2, 5 and 1 pixels gives one leaf of 8 pixels
                ' and lowers lColors by 2.
                .cClrs = cClrs
                .bIsLeaf = True
                .vRed = vRed : .vBlue = vBlue : .vGreen = vGreen
            End With

            CombineNodes = True
        End If
    End Function

    ' Free a node
    Private Sub FreeNode(ByVal iNode As Integer)
        ' Pushes the node onto the free list. Its children are cleared by GetFreeNode and its sums
        ' by AddColor when it is reused.
        With aNodes(iNode)
            .iNext = TopGarbage
            TopGarbage = iNode
            .bIsLeaf = False
            .bAddedReduce = False
        End With
        cNodes = cNodes - 1
    End Sub

    ' Get the next available node
    Private Function GetFreeNode() As Integer
        ' Freed nodes are reused first. While the free list is empty, cNodes equals the highest
        ' index handed out, so the incremented value is the next fresh index.
        Dim i As Integer

        cNodes = cNodes + 1

        If TopGarbage = 0 Then
            ' The array grows by 1024 whenever cNodes reaches a multiple of 1024. Example: after
            ' ResetTree the bounds are 0 to 1024; at cNodes 1024 they become 0 to 2048, so the new
            ' index always fits.
            If (cNodes And ITER) = 0 Then  'ReDim array periodically
                ReDim Preserve aNodes(cNodes + ITER + 1)
                aNodes(cNodes + ITER + 1).Initialize()
            End If
            GetFreeNode = cNodes
        Else
            GetFreeNode = TopGarbage
            TopGarbage = aNodes(TopGarbage).iNext

            For i = 0 To 7
                If aNodes(GetFreeNode).iChildren Is Nothing Then
                    aNodes(GetFreeNode).Initialize()
                Else
                    aNodes(GetFreeNode).iChildren(i) = 0
                End If
            Next i
        End If
    End Function

    ''' <summary>
    ''' After CreateOptimal this holds the highest palette index used (leaf count - 1), not the
    ''' number of entries. It is 0 after ResetTree.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return m_iPalette
        End Get
    End Property
    ' ***************************************************************************
    '
    ' Get the color palette from the existing tree, required to fill the palette
    ' colors that we truncated.
    '
    Public Sub GetPaletteColors(ByVal lIndex As Integer, ByRef Red As Byte, ByRef Green As Byte, ByRef Blue As Byte)
        Red = m_tPal(lIndex).Red
        Green = m_tPal(lIndex).Green
        Blue = m_tPal(lIndex).Blue
    End Sub

    ' Empty all nodes from the OcTree
    Public Sub ResetTree()
        ' Must run before AddColor or any lookup. cNodes starts at 1 because node 1 is the root,
        ' and 0 means none in iChildren, aReduce and TopGarbage.
        Array.Clear(aReduce, 0, aReduce.Length)
        ReDim aNodes(ITER + 1)

        Dim i As Integer

        For i = 0 To ITER + 1
            aNodes(i).Initialize()
        Next

        ' Reset the garbage pointer
        TopGarbage = 0
        m_iPalette = 0
        cNodes = 1

        ' Initialize the bit masks
        For i = 0 To 7
            ' Example: mask runs 128, 64 down to 1, so level k tests bit 7 - k.
            mask(i) = CInt(2 ^ (7 - i))
        Next i

        For i = 0 To 7
            value(CInt(2 ^ i)) = 1
        Next i

    End Sub

    ' Build the palette recursively.
    Private Sub SetPalette(ByRef Node() As tNode, ByRef tpal() As ColorARGB, ByRef lColorIndex As Integer, ByRef lNodeIndex As Integer)
        ' Walks depth-first with children in order 0 to 7, giving leaves consecutive indexes from
        ' lColorIndex. Each entry is the leaf's average colour, truncated: 3 pixels with a red sum
        ' of 500 give red 166. Every leaf holds at least one pixel, so lCount is never 0.
        Dim lCount As Integer
        Dim lChildIndex As Integer

        With Node(lNodeIndex)
            If .bIsLeaf Then
                lCount = .cClrs
                ' Got to the node
                tpal(lColorIndex).Red = Int(.vRed / lCount)
                tpal(lColorIndex).Green = Int(.vGreen / lCount)
                tpal(lColorIndex).Blue = Int(.vBlue / lCount)
                .iPaletteIndex = lColorIndex
                lColorIndex = lColorIndex + 1
            Else
                For lCount = 0 To 7
                    lChildIndex = Node(lNodeIndex).iChildren(lCount)
                    If lChildIndex Then
                        SetPalette(Node, tpal, lColorIndex, lChildIndex)
                    End If
                Next lCount
            End If
        End With
    End Sub

    Private m_iPalette As Integer

    ' Create an Optimal Palette
    Public Sub CreateOptimal(lWidth As Integer, lHeight As Integer, lPad As Integer, ByRef lImage() As Byte, Optional PalSize As Integer = 236, Optional nLevels As Integer = 6)
        ' lImage holds 3 bytes per pixel, with lWidth used as the row length in bytes and lPad as
        ' the padding bytes at the row end. The lowest byte of each group is taken as red, and
        ' only the top nLevels bits of each channel place a colour. Rows are read from last to
        ' first and pixels from right to left.
        ResetTree() 'reset Octree
        Dim lColors As Integer
        Dim x As Integer
        Dim position As Integer

        ' Example: with lWidth 12, lPad 3 and lHeight 2, position starts at 11 and x at 9, so the
        ' first pixel read is bytes 18 to 20. The first row is read with position -1, as bytes 6
        ' to 8, then 3 to 5, then 0 to 2.
        position = lWidth * (lHeight - 1) - 1 ' curscan
        Do
            x = lWidth - lPad                                           ' curx
            Do
                AddColor(1, 1, nLevels, lColors, lImage(x + position - 2), lImage(x + position - 1), lImage(x + position))
                ' Reducing after each pixel keeps at most PalSize leaves. PalSize must therefore
                ' be at most 256 so every index fits iPaletteIndex, a Byte, and m_tPal.
                Do While lColors > PalSize
                    If Not CombineNodes(lColors, nLevels) Then
                        'Should never happen
                        Exit Do
                    End If
                Loop
                x = x - 3
            Loop While x > 0
            position = position - lWidth
        Loop While position >= -1
        ' pallette must be not more 16 if the number of colors is <= 16
        If lColors > 16 Then lColors = 256 Else lColors = 16
        ReDim m_tPal(lColors - 1)

        SetPalette(aNodes, m_tPal, m_iPalette, 1)

        ' m_iPalette counted leaves and now holds the highest index. Example: 200 leaves give 199.
        m_iPalette = m_iPalette - 1
    End Sub

End Module
