' Opening a WIA source by its ID, writing device and item properties, the list of values an item
' property accepts, and the acquisition to a file in a chosen format.
Partial Friend NotInheritable Class cWIADevice

    ''' <summary>
    ''' Connects to the source whose device ID is SourceID and makes it the current one (item 1
    ''' selected). False, with the status set, when no source has that ID or it cannot be reached.
    ''' </summary>
    Friend Function OpenSourceByID(ByVal SourceID As String) As Boolean
        CloseSource()
        Try
            Dim objDevMng As TorsaLio.Internal.WIA.DeviceManager = CType(Activator.CreateInstance(GetTypeFromCLSID(New Guid("E1C5D730-7E97-4D8A-9E42-BBAE87C2059F"))), TorsaLio.Internal.WIA.DeviceManager)
            For i As Integer = 1 To objDevMng.DeviceInfos.Count
                Dim info As TorsaLio.Internal.WIA.DeviceInfo = objDevMng.DeviceInfos(i)
                If info.DeviceID = SourceID Then
                    m_CurrentSource = info.Connect()
                    m_SourceOpen = m_CurrentSource IsNot Nothing
                    Exit For
                End If
            Next
            If Not m_SourceOpen Then m_LastWiaStatus = WiaStatus.WIA_SCANNER_NOT_AVAILABLE
        Catch
            m_LastWiaStatus = modWIA.HResult2WiaStatus(Err.Number)
            m_SourceOpen = False
        End Try
        Return m_SourceOpen
    End Function

    ''' <summary>
    ''' Writes a property of the device; False when it has no such property or refuses the value.
    ''' </summary>
    Private Function SetDevicePropertyInt(ByVal PropertyID As Integer, ByVal PropertyValue As Integer) As Boolean
        SetDevicePropertyInt = False
        If Not m_SourceOpen Then
            m_LastWiaStatus = WiaStatus.WIA_OPEN_SOURCE_FIRST
            Exit Function
        End If
        Try
            For Each p As TorsaLio.Internal.WIA.Property In m_CurrentSource.Properties
                If p.PropertyID = PropertyID Then
                    p.Value = PropertyValue
                    SetDevicePropertyInt = True
                    Exit For
                End If
            Next
        Catch
            SetDevicePropertyInt = False
            m_LastWiaStatus = modWIA.HResult2WiaStatus(Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' Writes a property of the first item (the one GetItemPropertyInt reads).
    ''' </summary>
    Private Function SetItemPropertyInt(ByVal PropertyID As Integer, ByVal PropertyValue As Integer) As Boolean
        SetItemPropertyInt = False
        If Not m_SourceOpen Then
            m_LastWiaStatus = WiaStatus.WIA_OPEN_SOURCE_FIRST
            Exit Function
        End If
        Try
            For Each p As TorsaLio.Internal.WIA.Property In m_CurrentSource.Items(1).Properties
                If p.PropertyID = PropertyID Then
                    p.Value = PropertyValue
                    SetItemPropertyInt = True
                    Exit For
                End If
            Next
        Catch
            SetItemPropertyInt = False
            m_LastWiaStatus = modWIA.HResult2WiaStatus(Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' Loads into m_LastLoadedCAPNum the values a property of the first item accepts: its list,
    ''' or every step of its range. False when the property is missing or takes any value.
    ''' </summary>
    Private Function LoadItemCapArrayNum(ByVal PropertyID As Integer) As Boolean
        LoadItemCapArrayNum = False
        m_LastLoadedCAPNum = Nothing
        m_LastLoadedCAPArrayNum = 0
        If Not m_SourceOpen Then
            m_LastWiaStatus = WiaStatus.WIA_OPEN_SOURCE_FIRST
            Exit Function
        End If
        Try
            For Each p As TorsaLio.Internal.WIA.Property In m_CurrentSource.Items(1).Properties
                If p.PropertyID = PropertyID Then
                    Dim values As New List(Of Double)
                    Select Case p.SubType
                        Case TorsaLio.Internal.WIA.WiaSubType.ListSubType, TorsaLio.Internal.WIA.WiaSubType.FlagSubType
                            For Each v As Object In p.SubTypeValues
                                values.Add(CDbl(v))
                            Next
                        Case TorsaLio.Internal.WIA.WiaSubType.RangeSubType
                            Dim stepValue As Integer = Math.Max(p.SubTypeStep, 1)
                            For v As Integer = p.SubTypeMin To p.SubTypeMax Step stepValue
                                values.Add(v)
                            Next
                    End Select
                    If values.Count > 0 Then
                        m_LastLoadedCAPNum = values.ToArray()
                        m_LastLoadedCAPArrayNum = values.Count
                        LoadItemCapArrayNum = True
                    End If
                    Exit For
                End If
            Next
        Catch
            LoadItemCapArrayNum = False
            m_LastWiaStatus = modWIA.HResult2WiaStatus(Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' Acquires a page and writes it to FilePath in ImageFormat (the transfer asks the device for
    ''' that format).
    ''' </summary>
    Friend Function AcquireToFile(ByRef FilePath As String, ByVal ImageFormat As WiaImageFormat) As GdPictureStatus
        AcquireToFile = GdPictureStatus.OK
        If Not m_SourceOpen Then
            m_LastWiaStatus = WiaStatus.WIA_OPEN_SOURCE_FIRST
            Return GdPictureStatus.WIAGenericError
        End If
        If m_CurrentSource.Items.Count = 0 Then
            m_LastWiaStatus = WiaStatus.WIA_ERROR_PAPER_EMPTY
            Return GdPictureStatus.WIAGenericError
        End If
        m_LastWiaStatus = WiaStatus.WIA_OK
        Try
            Dim Item As TorsaLio.Internal.WIA.Item = m_CurrentSource.Items(m_ItemIdx)
            Dim o As Object
            If m_ShowProgressIndicator Then
                o = CType(m_CommonDialog, TorsaLio.Internal.WIA.ICommonDialog).ShowTransfer(Item, GetWiaImageFormatString(ImageFormat), True)
            Else
                o = CType(Item, TorsaLio.Internal.WIA.IItem).Transfer(GetWiaImageFormatString(ImageFormat))
            End If
            If o Is Nothing Then Return GdPictureStatus.WIAGenericError
            CType(o, TorsaLio.Internal.WIA.ImageFile).SaveFile(FilePath)
        Catch
            m_LastWiaStatus = modWIA.HResult2WiaStatus(Err.Number)
            If m_LastWiaStatus <> WiaStatus.WIA_ERROR_PAPER_EMPTY Then AcquireToFile = GdPictureStatus.WIAGenericError
        End Try
    End Function

End Class
