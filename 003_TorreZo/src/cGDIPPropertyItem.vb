''' <summary>
''' One image property (tag): its id, length in bytes, value type and raw bytes, set once through
''' fInit. The data is kept pinned while the item lives, so DataPtr stays valid for native calls.
''' </summary>
Friend NotInheritable Class cGDIPPropertyItem
    Private m_lId As Integer
    Private m_lLength As Integer
    Private m_itemType As TagType
    Private m_Data() As Byte = New Byte() {}
    Private m_GC As Runtime.InteropServices.GCHandle

    Friend Sub fInit(ByVal lId As Integer, ByVal lLength As Integer, ByVal eItemType As TagType, ByVal data() As Byte)
        m_lId = lId
        m_lLength = lLength
        m_itemType = eItemType
        If data IsNot Nothing Then m_Data = data
    End Sub

    Friend ReadOnly Property ID() As Integer
        Get
            Return m_lId
        End Get
    End Property

    Friend ReadOnly Property ItemType() As TagType
        Get
            Return m_itemType
        End Get
    End Property

    Friend ReadOnly Property Length() As Integer
        Get
            Return m_lLength
        End Get
    End Property

    ''' <summary>
    ''' Address of the raw bytes, pinned until the item is collected.
    ''' </summary>
    Friend ReadOnly Property DataPtr() As Long
        Get
            If Not m_GC.IsAllocated Then m_GC = Runtime.InteropServices.GCHandle.Alloc(m_Data, Runtime.InteropServices.GCHandleType.Pinned)
            Return m_GC.AddrOfPinnedObject.ToInt64
        End Get
    End Property

    Protected Overrides Sub Finalize()
        If m_GC.IsAllocated Then m_GC.Free()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' Copy of the raw bytes.
    ''' </summary>
    Friend Sub GetDataB(ByRef b() As Byte)
        b = CType(m_Data.Clone, Byte())
    End Sub

    ''' <summary>
    ''' Tag name: the Tags member name without its Tag prefix, or the id in hexadecimal.
    ''' </summary>
    Friend Function GetName() As String
        Dim sName As String = CType(m_lId, Tags).ToString
        If sName.StartsWith("Tag") Then Return sName.Substring(3)
        Return "&H" & Hex(m_lId)
    End Function

    Private Function ItemSize() As Integer
        Select Case m_itemType
            Case TagType.TagTypeShort, TagType.TagTypeSShort : Return 2
            Case TagType.TagTypeLong, TagType.TagTypeSLong, TagType.TagTypeFloat : Return 4
            Case TagType.TagTypeRational, TagType.TagTypeSRational, TagType.TagTypeDouble : Return 8
            Case Else : Return 1
        End Select
    End Function

    ''' <summary>
    ''' Number of values: an ASCII item counts as one.
    ''' </summary>
    Friend Function ValueCount() As Integer
        If m_itemType = TagType.TagTypeASCII Then Return 1
        Return m_lLength \ ItemSize()
    End Function

    ''' <summary>
    ''' The 1-based Index-th value as a number (a rational gives numerator / denominator).
    ''' </summary>
    Friend Function Value(ByVal Index As Integer) As Double
        Dim nOfs As Integer = (Index - 1) * ItemSize()
        If Index < 1 OrElse nOfs + ItemSize() > m_Data.Length Then Return 0
        Select Case m_itemType
            Case TagType.TagTypeShort : Return BitConverter.ToUInt16(m_Data, nOfs)
            Case TagType.TagTypeSShort : Return BitConverter.ToInt16(m_Data, nOfs)
            Case TagType.TagTypeLong : Return BitConverter.ToUInt32(m_Data, nOfs)
            Case TagType.TagTypeSLong : Return BitConverter.ToInt32(m_Data, nOfs)
            Case TagType.TagTypeFloat : Return BitConverter.ToSingle(m_Data, nOfs)
            Case TagType.TagTypeDouble : Return BitConverter.ToDouble(m_Data, nOfs)
            Case TagType.TagTypeRational
                Dim d As UInteger = BitConverter.ToUInt32(m_Data, nOfs + 4)
                Return If(d = 0, 0, BitConverter.ToUInt32(m_Data, nOfs) / d)
            Case TagType.TagTypeSRational
                Dim d As Integer = BitConverter.ToInt32(m_Data, nOfs + 4)
                Return If(d = 0, 0, BitConverter.ToInt32(m_Data, nOfs) / d)
            Case TagType.TagTypeSByte : Return CSByte(If(m_Data(nOfs) > 127, CInt(m_Data(nOfs)) - 256, m_Data(nOfs)))
            Case Else : Return m_Data(nOfs)
        End Select
    End Function
End Class
