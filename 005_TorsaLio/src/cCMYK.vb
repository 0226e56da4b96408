''' <summary>
''' Holds a color as RGB and CMYK and recomputes the other model on every write: RGB setters call
''' calcCMYK and CMYK setters call calcRGB. Inputs are masked to 0 to 255, and both conversions
''' round, so a round trip can differ by one unit.
''' </summary>
Friend NotInheritable Class cCMYK

    Private m_lR As Integer
    Private m_lG As Integer
    Private m_lB As Integer

    Private m_lC As Integer
    Private m_lM As Integer
    Private m_lY As Integer
    Private m_lK As Integer

    Friend Property GetRGB() As Integer
        Get 'RGB
            Return m_lR And &HFF& Or (m_lG And &HFF&) * &H100& Or (m_lB And &HFF&) * &H10000
        End Get
        Set(ByVal newValue As Integer)
            m_lR = newValue And &HFF&
            m_lG = (newValue And &HFF00&) \ &H100&
            m_lB = (newValue And &HFF0000) \ &H10000

            calcCMYK()
        End Set
    End Property
    Friend Property R() As Integer
        Get
            R = m_lR
        End Get
        Set(ByVal newValue As Integer)
            m_lR = newValue And &HFF&
            calcCMYK()
        End Set
    End Property
    Friend Property G() As Integer
        Get
            G = m_lG
        End Get
        Set(ByVal newValue As Integer)
            m_lG = newValue And &HFF&
            calcCMYK()
        End Set
    End Property
    Friend Property b() As Integer
        Get
            b = m_lB
        End Get
        Set(ByVal newValue As Integer)
            m_lB = newValue And &HFF&
            calcCMYK()
        End Set
    End Property

    Friend Property C() As Integer
        Get
            C = m_lC
        End Get
        Set(ByVal newValue As Integer)
            m_lC = newValue And &HFF&
            calcRGB()
        End Set
    End Property
    Friend Property M() As Integer
        Get
            M = m_lM
        End Get
        Set(ByVal newValue As Integer)
            m_lM = newValue And &HFF&
            calcRGB()
        End Set
    End Property
    Friend Property y() As Integer
        Get
            y = m_lY
        End Get
        Set(ByVal newValue As Integer)
            m_lY = newValue And &HFF&
            calcRGB()
        End Set
    End Property

    Friend Property K() As Integer
        Get
            K = m_lK
        End Get
        Set(ByVal newValue As Integer)
            m_lK = newValue And &HFF&
            calcRGB()
        End Set
    End Property

    ''' <summary>
    ''' Converts CMY to RGB first and then derives CMYK from it, so the common part is moved into K
    ''' rather than left in the three inks.
    ''' </summary>
    Friend Sub FromCMY(ByVal cValue As Integer, ByVal mValue As Integer, ByVal yValue As Integer)
        m_lR = 255 - (cValue And &HFF&)
        m_lG = 255 - (mValue And &HFF&)
        m_lB = 255 - (yValue And &HFF&)
        calcCMYK()
    End Sub

    ''' <summary>
    ''' The result's CMY is the plain complement of the RGB, with no separate K.
    ''' </summary>
    Friend Function ToCMY() As cCMY
        Dim cmy As New cCMY
        cmy.GetRGB = GetRGB
        Return cmy
    End Function

    Friend Sub FromCMYK(ByVal cValue As Integer, ByVal mValue As Integer, ByVal yValue As Integer,
                                    ByVal kValue As Integer)
        m_lC = cValue And &HFF&
        m_lM = mValue And &HFF&
        m_lY = yValue And &HFF&
        m_lK = kValue And &HFF&
        calcRGB()
    End Sub

    ''' <summary>
    ''' Each channel is 255 minus (K plus the ink scaled by the remaining 255 - K); for C 128 and K
    ''' 55, 55 + 128*200/255 is about 155.4, rounded to 155, so R = 100. The cap keeps the sum at
    ''' most 255.
    ''' </summary>
    Private Sub calcRGB()
        m_lR = CInt(m_lK + m_lC * (255 - m_lK) / 255)
        If m_lR > 255 Then m_lR = &HFF&
        m_lR = 255 - m_lR
        m_lG = CInt(m_lK + m_lM * (255 - m_lK) / 255)
        If m_lG > 255 Then m_lG = &HFF&
        m_lG = 255 - m_lG
        m_lB = CInt(m_lK + m_lY * (255 - m_lK) / 255)
        If m_lB > 255 Then m_lB = &HFF&
        m_lB = 255 - m_lB
    End Sub

    ''' <summary>
    ''' K is the smallest of the three complements C, M and Y.
    ''' </summary>
    Private Sub calcCMYK()
        m_lC = 255 - m_lR
        m_lM = 255 - m_lG
        m_lY = 255 - m_lB

        If m_lC < m_lM Then
            If m_lC < m_lY Then
                m_lK = m_lC
            Else
                m_lK = m_lY
            End If
        Else
            If m_lM < m_lY Then
                m_lK = m_lM
            Else
                m_lK = m_lY
            End If
        End If

        ' Pure black (K = 255) would make the divisor zero, so all three inks are set to 255.
        If m_lK = &HFF& Then
            m_lC = &HFF&
            m_lM = &HFF&
            m_lY = &HFF&
        Else
            ' The remaining ink is rescaled to 0 to 255 and rounded on assignment; R 100, G 150, B
            ' 200 give K 55, C 127.5 rounded to 128, M 63.75 rounded to 64 and Y 0.
            m_lC = (255 - m_lR - m_lK) * 255 / (255 - m_lK)
            m_lM = (255 - m_lG - m_lK) * 255 / (255 - m_lK)
            m_lY = (255 - m_lB - m_lK) * 255 / (255 - m_lK)
        End If
    End Sub
End Class
