''' <summary>
''' Copies resolution and metadata tags between an image in GdPictureBitmapManager and a
''' BitmapProperties value. GetBitmapProperties reads both resolutions and, when asked, every
''' property item. SetBitmapProperties writes resolution and tags back to an image ID, so calling
''' the first on one image and the second on another carries them across.
''' </summary>
Friend Module ImageMGRGlobals
    Friend Function GetBitmapProperties(ByVal ImageID As Integer, ByVal keepTags As Boolean) As BitmapProperties

        Dim iCount As Integer
        Dim oFile As cGDIPPropertyItem

        GetBitmapProperties = New BitmapProperties

        GdPictureBitmapManager.GetHorizontalResolution(ImageID, GetBitmapProperties.HorizontalResolution)
        GdPictureBitmapManager.GetVerticalResolution(ImageID, GetBitmapProperties.VerticalResolution)

        If keepTags Then

            iCount = GdPictureBitmapManager.PropertyCount(ImageID)


            If iCount > 0 Then

                ' The array is zero-based with exactly one slot per property item.
                ReDim GetBitmapProperties.tags(iCount - 1)

                For i As Integer = 0 To iCount - 1

                    ' PropertyItem is indexed from one, so with three items tags(0..2) receive
                    ' items 1..3.
                    oFile = GdPictureBitmapManager.PropertyItem(ImageID, i + 1, iCount)
                    GetBitmapProperties.tags(i) = oFile

                Next i

            Else

                ' Nothing rather than an empty array, which is what SetBitmapProperties checks
                ' before writing tags.
                GetBitmapProperties.tags = Nothing

            End If

        Else

            GetBitmapProperties.tags = Nothing

        End If

    End Function


    Friend Sub SetBitmapProperties(ByVal ImageID As Integer, ByVal properties As BitmapProperties)

        Dim i As Integer
        Dim vertRes As Single
        Dim horRes As Single
        Dim alData() As Byte

        ReDim alData(0)

        GdPictureBitmapManager.GetVerticalResolution(ImageID, vertRes)
        GdPictureBitmapManager.GetHorizontalResolution(ImageID, horRes)

        ' Resolution is rewritten only when either axis differs from the image's current value.
        If properties.HorizontalResolution <> horRes Or properties.VerticalResolution <> vertRes Then
            GdPictureBitmapManager.SetResolution(ImageID, properties.HorizontalResolution, properties.VerticalResolution, True)
        End If

        If Not properties.tags Is Nothing Then

            For i = 0 To properties.tags.Length - 1

                ' Tags whose GetData returns False are skipped and not written.
                If properties.tags(i).GetData(alData) Then
                    GdPictureBitmapManager.TagsSetValueB(ImageID, CType(properties.tags(i).ID, Tags), properties.tags(i).ItemType, alData, False)
                End If

            Next i

        End If

    End Sub
End Module
