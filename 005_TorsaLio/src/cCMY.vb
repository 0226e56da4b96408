''' <summary>
''' Holds one color as RGB and its CMY complement, each channel 0 to 255, and keeps both in step:
''' every setter masks its input to the low byte and writes the complement, so setting R to 200
''' gives C = 55.
''' </summary>
Friend NotInheritable Class cCMY

    Private m_lR As Integer
    Private m_lG As Integer
    Private m_lB As Integer

    Private m_lC As Integer
    Private m_lM As Integer
    Private m_lY As Integer

    ''' <summary>
    ''' Packs R in the low byte, G in the next and B in the third, so R 0x12, G 0x34 and B 0x56 give
    ''' 0x563412; the setter goes through the channel setters so CMY updates too.
    ''' </summary>
    Friend Property GetRGB() As Integer
        Get 'RGB
            Return m_lR And &HFF& Or (m_lG And &HFF&) * &H100& Or (m_lB And &HFF&) * &H10000
        End Get
        Set(ByVal newValue As Integer)
            R = newValue And &HFF&
            G = (newValue And &HFF00&) \ &H100&
            b = (newValue And &HFF0000) \ &H10000
        End Set
    End Property

    Friend Property R() As Integer
        Get
            R = m_lR
        End Get
        Set(ByVal newValue As Integer)
            ' Values above 255 keep only their low byte, so 300 becomes 44.
            m_lR = newValue And &HFF&
            m_lC = 255 - m_lR
        End Set
    End Property
    Friend Property G() As Integer
        Get
            G = m_lG
        End Get
        Set(ByVal newValue As Integer)
            m_lG = newValue And &HFF&
            m_lM = 255 - m_lG
        End Set
    End Property
    Friend Property b() As Integer
        Get
            b = m_lB
        End Get
        Set(ByVal newValue As Integer)
            m_lB = newValue And &HFF&
            m_lY = 255 - m_lB
        End Set
    End Property
    Friend Property C() As Integer
        Get
            C = m_lC
        End Get
        Set(ByVal newValue As Integer)
            m_lC = newValue And &HFF&
            m_lR = 255 - m_lC
        End Set
    End Property
    Friend Property M() As Integer
        Get
            M = m_lM
        End Get
        Set(ByVal newValue As Integer)
            m_lM = newValue And &HFF&
            m_lG = 255 - m_lM
        End Set
    End Property
    Friend Property y() As Integer
        Get
            y = m_lY
        End Get
        Set(ByVal newValue As Integer)
            m_lY = newValue And &HFF&
            m_lB = 255 - m_lY
        End Set
    End Property

    ''' <summary>
    ''' Sets all three CMY channels at once, then derives RGB as their complements.
    ''' </summary>
    Friend Sub FromCMY(ByVal cValue As Integer, ByVal mValue As Integer, ByVal yValue As Integer)

        m_lC = cValue And &HFF&
        m_lM = mValue And &HFF&
        m_lY = yValue And &HFF&

        m_lR = 255 - m_lC
        m_lG = 255 - m_lM
        m_lB = 255 - m_lY
    End Sub

End Class
