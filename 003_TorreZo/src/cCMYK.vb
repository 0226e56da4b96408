' Holds one colour as RGB and as CMYK with a black channel, each 0..255. Setting any RGB channel,
' the packed value or FromCMY recomputes all four CMYK values through calcCMYK. Setting C, M, Y or
' K recomputes only RGB through calcRGB, so the given CMYK values are kept as set rather than
' renormalized. The conversions divide in floating point and round when stored into the Integer
' fields.
#If Not NOGDIPALL Then

Friend Class cCMYK

    Private m_lR As Integer
    Private m_lG As Integer
    Private m_lB As Integer
    Private m_lC As Integer
    Private m_lM As Integer
    Private m_lY As Integer
    Private m_lK As Integer

    ''' <summary>
    ''' Same byte layout as cCMY: red low, green next, blue third.
    ''' </summary>
    Public Property GetRGB() As Integer
        Get
            Dim lTmp As Integer
            lTmp = (m_lR And &HFF&) + CType((m_lG And &HFF&) * &H100, Integer) +
                CType((m_lB And &HFF&) * &H10000, Integer)
            Return lTmp
        End Get
        Set(ByVal nValue As Integer)
            ' The fields are written directly so that calcCMYK runs once for all three channels.
            m_lR = nValue And &HFF
            m_lG = (nValue And &HFF00) \ &H100
            m_lB = (nValue And &HFF0000) \ &H10000
            calcCMYK()
        End Set
    End Property

    Public Property R() As Integer
        Get
            R = m_lR
        End Get
        Set(ByVal nValue As Integer)
            m_lR = nValue And &HFF
            calcCMYK()
        End Set
    End Property

    Public Property G() As Integer
        Get
            G = m_lG
        End Get
        Set(ByVal nValue As Integer)
            m_lG = nValue And &HFF
            calcCMYK()
        End Set
    End Property

    Public Property b() As Integer
        Get
            b = m_lB
        End Get
        Set(ByVal nValue As Integer)
            m_lB = nValue And &HFF
            calcCMYK()
        End Set
    End Property

    Public Property C() As Integer
        Get
            C = m_lC
        End Get
        Set(ByVal nValue As Integer)
            m_lC = nValue And &HFF
            calcRGB()
        End Set
    End Property

    Public Property M() As Integer
        Get
            M = m_lM
        End Get
        Set(ByVal nValue As Integer)
            m_lM = nValue And &HFF
            calcRGB()
        End Set
    End Property

    Public Property y() As Integer
        Get
            y = m_lY
        End Get
        Set(ByVal nValue As Integer)
            m_lY = nValue And &HFF
            calcRGB()
        End Set
    End Property

    Public Property K() As Integer
        Get
            K = m_lK
        End Get
        Set(ByVal nValue As Integer)
            m_lK = nValue And &HFF
            calcRGB()
        End Set
    End Property

    ''' <summary>
    ''' CMY input becomes RGB by complement and is then split into CMYK, so FromCMY(127, 127, 127)
    ''' yields C=M=Y=0 and K=127.
    ''' </summary>
    Public Sub FromCMY(ByVal cValue As Integer, ByVal mValue As Integer, ByVal yValue As Integer)
        m_lR = 255 - (cValue And &HFF)
        m_lG = 255 - (mValue And &HFF)
        m_lB = 255 - (yValue And &HFF)
        calcCMYK()
    End Sub

    ''' <summary>
    ''' Only the packed RGB value is passed, so the result holds plain complements with no black
    ''' channel.
    ''' </summary>
    Public Function ToCMY() As TorreZo.cCMY
        Dim cTmp As New cCMY
        cTmp.GetRGB = GetRGB
        ToCMY = cTmp
    End Function

    Public Sub FromCMYK(ByVal cValue As Integer, ByVal mValue As Integer, ByVal yValue As Integer, ByVal kValue As Integer)
        m_lC = cValue And &HFF
        m_lM = mValue And &HFF
        m_lY = yValue And &HFF
        m_lK = kValue And &HFF
        calcRGB()
    End Sub

    ''' <summary>
    ''' Each channel is 255 minus K plus the colour's share of the range K leaves, so C=0 with K=127
    ''' gives R = 255 - 127 = 128, and C=255 with K=0 gives R=0.
    ''' </summary>
    Private Sub calcRGB()
        m_lR = m_lK + (m_lC * (255 - m_lK)) / 255
        If (m_lR > 255) Then m_lR = 255
        m_lR = 255 - m_lR

        m_lG = m_lK + (m_lM * (255 - m_lK)) / 255
        If (m_lG > 255) Then m_lG = 255
        m_lG = 255 - m_lG

        m_lB = m_lK + (m_lY * (255 - m_lK)) / 255
        If (m_lB > 255) Then m_lB = 255
        m_lB = 255 - m_lB
    End Sub

    ''' <summary>
    ''' K is the smallest of the raw complements, and the remainder of each channel is rescaled to
    ''' 0..255. For R=255, G=128, B=0 the complements are 0, 127 and 255, so K=0 and they stay
    ''' unchanged; for grey 128 all three are 127, so K=127 and C, M, Y become 0.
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

        ' Pure black (K=255) would divide by zero below, so C, M and Y are set to 255 directly.
        If m_lK = 255 Then
            m_lC = 255
            m_lM = 255
            m_lY = 255
        Else
            m_lC = ((255 - m_lR - m_lK) * 255) / (255 - m_lK)
            m_lM = ((255 - m_lG - m_lK) * 255) / (255 - m_lK)
            m_lY = ((255 - m_lB - m_lK) * 255) / (255 - m_lK)
        End If
    End Sub

End Class

#End If
