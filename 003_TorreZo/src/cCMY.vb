' Holds one colour as both RGB and CMY, each channel kept to 0..255, where each CMY channel is the
' complement of its RGB partner (C = 255 - R, M = 255 - G, Y = 255 - B). Every setter masks to the
' low byte and updates the partner at once, so both views agree.
#If Not NOGDIPALL Then

Friend Class cCMY

    Private m_lR As Integer
    Private m_lG As Integer
    Private m_lB As Integer
    Private m_lC As Integer
    Private m_lM As Integer
    Private m_lY As Integer

    ''' <summary>
    ''' Packs red into the low byte, green into the next and blue into the third, so R=&amp;H12,
    ''' G=&amp;H34, B=&amp;H56 gives &amp;H563412. The setter unpacks through R, G and b so CMY
    ''' follows.
    ''' </summary>
    Public Property GetRGB() As Integer
        Get
            Dim lTmp As Integer
            lTmp = (m_lR And &HFF&) + CType((m_lG And &HFF&) * &H100, Integer) +
                CType((m_lB And &HFF&) * &H10000, Integer)
            Return lTmp
        End Get
        Set(ByVal nValue As Integer)
            R = nValue And &HFF
            G = (nValue And &HFF00) \ &H100
            b = (nValue And &HFF0000) \ &H10000
        End Set
    End Property

    Public Property R() As Integer
        Get
            R = m_lR
        End Get
        Set(ByVal nValue As Integer)
            ' Only the low byte is kept, so 300 becomes 44 and -1 becomes 255.
            m_lR = nValue And &HFF
            m_lC = 255 - m_lR
        End Set
    End Property

    Public Property G() As Integer
        Get
            G = m_lG
        End Get
        Set(ByVal nValue As Integer)
            m_lG = nValue And &HFF
            m_lM = 255 - m_lG
        End Set
    End Property

    Public Property b() As Integer
        Get
            b = m_lB
        End Get
        Set(ByVal nValue As Integer)
            m_lB = nValue And &HFF
            m_lY = 255 - m_lB
        End Set
    End Property

    Public Property C() As Integer
        Get
            C = m_lC
        End Get
        Set(ByVal nValue As Integer)
            m_lC = nValue And &HFF
            m_lR = 255 - m_lC
        End Set
    End Property

    Public Property M() As Integer
        Get
            M = m_lM
        End Get
        Set(ByVal nValue As Integer)
            m_lM = nValue And &HFF
            m_lG = 255 - m_lM
        End Set
    End Property

    Public Property y() As Integer
        Get
            y = m_lY
        End Get
        Set(ByVal nValue As Integer)
            m_lY = nValue And &HFF
            m_lB = 255 - m_lY
        End Set
    End Property

    ''' <summary>
    ''' Masks each CMY value to a byte and derives RGB as complements, so C=255, M=0, Y=0 gives R=0,
    ''' G=255, B=255.
    ''' </summary>
    Public Sub FromCMY(ByVal cValue As Integer, ByVal mValue As Integer, ByVal yValue As Integer)
        m_lC = cValue And &HFF
        m_lM = mValue And &HFF
        m_lY = yValue And &HFF
        m_lR = 255 - m_lC
        m_lG = 255 - m_lM
        m_lB = 255 - m_lY
    End Sub

End Class

#End If
