Option Strict On

''' <summary>
''' One image property (tag), made of its id, declared length, value type and raw bytes. Values are
''' set once through fInit, and the class then reads them back, gives sizes and builds a display
''' name.
''' </summary>
Friend NotInheritable Class cGDIPPropertyItem


    ''' <summary>
    ''' Holds any Integer passed to fInit, including ids that are not members of Tags, because CType
    ''' to an enum does not check the value.
    ''' </summary>
    Private m_lId As Tags
    ''' <summary>
    ''' Declared size in bytes, kept exactly as fInit received it and never checked against m_Data.
    ''' DataBufferSize, Length, ValueCount and GetData all read this field, so they follow the
    ''' declared size even when the stored array is shorter, longer or absent.
    ''' </summary>
    Private m_lLength As Integer
    ''' <summary>
    ''' ElementDataSize and ValueCount choose their branch from this value through the ItemType
    ''' property. A value that matches none of their cases makes both return 0.
    ''' </summary>
    Private m_itemType As TagType
    ''' <summary>
    ''' Stays Nothing until fInit receives a non-empty array together with a positive length. The
    ''' array is the caller's own, so the caller, anyone given it by GetData, and native code
    ''' reading through LockData all see the same bytes.
    ''' </summary>
    Private m_Data() As Byte
    ''' <summary>
    ''' LockData sets this and UnlockData releases it. Only one handle is held, so each LockData
    ''' needs its UnlockData before the next LockData. Otherwise the earlier handle is replaced and
    ''' can no longer be freed.
    ''' </summary>
    Private m_GC As Runtime.InteropServices.GCHandle

    ''' <summary>
    ''' Returns the raw id as stored, so unknown ids keep their value through a read and write round
    ''' trip.
    ''' </summary>
    Friend ReadOnly Property ID() As Integer

        Get
            ' CInt turns the enum back into its number without any lookup, so an id such as 4660
            ' that matches no Tags member comes back as 4660.
            Return CInt(m_lId)
        End Get

    End Property

    ''' <summary>
    ''' Pins m_Data so the garbage collector cannot move it while native code reads through the
    ''' returned address. The address is valid only until UnlockData.
    ''' </summary>
    Friend Function LockData() As IntPtr

        ' The handle is kept in the field so that UnlockData can free it later, and assigning here
        ' overwrites any handle still held. A Byte array has a fixed layout, which is why a pinned
        ' handle to it is allowed.
        m_GC = Runtime.InteropServices.GCHandle.Alloc(m_Data, Runtime.InteropServices.GCHandleType.Pinned)
        ' The address points at the first byte of m_Data. Native code should read no more than the
        ' array's real size, which may differ from Length because fInit does not compare the two.
        Return m_GC.AddrOfPinnedObject

    End Function

    ''' <summary>
    ''' Call exactly once after each LockData. GCHandle.Free throws InvalidOperationException when
    ''' the handle was never allocated or has already been freed.
    ''' </summary>
    Friend Sub UnlockData()

        ' The call acts on the field itself, so the stored handle is marked freed and a second
        ' call throws. Once it returns, the garbage collector may move the array, so any address
        ' taken from LockData must no longer be used.
        m_GC.Free()

    End Sub

    ''' <summary>
    ''' Returns the type stored by fInit unchanged. ElementDataSize and ValueCount both select on
    ''' this property rather than on the field.
    ''' </summary>
    Friend ReadOnly Property ItemType() As TagType

        Get
            Return m_itemType
        End Get

    End Property


    ''' <summary>
    ''' Gives the same value as DataBufferSize: the declared size from fInit, which may be 0 or
    ''' negative if the caller passed such a value.
    ''' </summary>
    Friend ReadOnly Property Length() As Integer

        Get
            Return m_lLength
        End Get

    End Property

    ''' <summary>
    ''' Readable name for the tag. The strings are written out case by case and do not always equal
    ''' the enum member name without its Tag prefix, so replacing this with Tags.ToString would
    ''' change some results.
    ''' </summary>
    Friend Function GetName() As String

        ' Cases are tested in order and the first match returns, so if two Tags members ever
        ' shared a number, only the earlier Case would be reached. Each branch returns directly,
        ' and nothing after the Select runs.
        Select Case m_lId

            Case Tags.TagExifIFD

                Return "ExifIFD"

            Case Tags.TagNewSubfileType

                Return "NewSubfileType"

            Case Tags.TagSubfileType

                ' The returned text has a capital F, while the member name has a lowercase f. Code
                ' that compares names must use this exact spelling.
                Return "SubFileType"

            Case Tags.TagImageWidth

                Return "ImageWidth"

            Case Tags.TagImageHeight

                Return "ImageHeight"

            Case Tags.TagBitsPerSample

                Return "BitsPerSample"

            Case Tags.TagCompression

                Return "Compression"

            Case Tags.TagPhotometricInterp

                Return "PhotometricInterp"

            Case Tags.TagThreshHolding

                Return "ThreshHolding"

            Case Tags.TagCellWidth

                Return "CellWidth"

            Case Tags.TagCellHeight

                Return "CellHeight"

            Case Tags.TagFillOrder

                Return "FillOrder"

            Case Tags.TagDocumentName

                Return "DocumentName"

            Case Tags.TagImageDescription

                Return "ImageDescription"

            Case Tags.TagEquipMake

                Return "EquipMake"

            Case Tags.TagEquipModel

                Return "EquipModel"

            Case Tags.TagStripOffsets

                Return "StripOffsets"

            Case Tags.TagOrientation

                Return "Orientation"

            Case Tags.TagSamplesPerPixel

                Return "SamplesPerPixel"

            Case Tags.TagRowsPerStrip

                Return "RowsPerStrip"

            Case Tags.TagStripBytesCount

                Return "StripBytesCount"

            Case Tags.TagMinSampleValue

                Return "MinSampleValue"

            Case Tags.TagMaxSampleValue

                Return "MaxSampleValue"

            ' Visual Basic names are case-insensitive, so the lowercase t still refers to the same
            ' Tags member that the other spelling would.
            Case Tags.tagXResolution

                Return "XResolution"

            Case Tags.TagYResolution

                Return "YResolution"

            Case Tags.TagPlanarConfig

                Return "PlanarConfig"

            Case Tags.TagPageName

                Return "PageName"

            Case Tags.TagXPosition

                Return "XPosition"

            Case Tags.TagYPosition

                Return "YPosition"

            Case Tags.TagFreeOffset

                Return "FreeOffset"

            Case Tags.TagFreeByteCounts

                Return "FreeByteCounts"

            Case Tags.TagGrayResponseUnit

                Return "GrayResponseUnit"

            Case Tags.TagGrayResponseCurve

                Return "GrayResponseCurve"

            Case Tags.TagT4Option

                Return "T4Option"

            Case Tags.TagT6Option

                Return "T6Option"

            Case Tags.TagResolutionUnit

                Return "ResolutionUnit"

            Case Tags.TagPageNumber

                Return "PageNumber"

            Case Tags.TagTransferFuncition

                ' The string keeps the member's spelling letter for letter, so a lookup by this
                ' name must use the same spelling.
                Return "TransferFuncition"

            Case Tags.TagSoftwareUsed

                Return "SoftwareUsed"

            Case Tags.TagDateTime

                Return "DateTime"

            Case Tags.TagArtist

                Return "Artist"

            Case Tags.TagHostComputer

                Return "HostComputer"

            Case Tags.TagPredictor

                Return "Predictor"

            Case Tags.TagWhitePoint

                Return "WhitePoint"

            Case Tags.TagPrimaryChromaticities

                Return "PrimaryChromaticities"

            Case Tags.TagColorMap

                Return "ColorMap"

            Case Tags.TagHalftoneHints

                Return "HalftoneHints"

            Case Tags.TagTileWidth

                Return "TileWidth"

            Case Tags.TagTileLength

                Return "TileLength"

            Case Tags.TagTileOffset

                Return "TileOffset"

            Case Tags.TagTileByteCounts

                Return "TileByteCounts"

            Case Tags.TagInkSet

                Return "InkSet"

            Case Tags.TagInkNames

                Return "InkNames"

            Case Tags.TagNumberOfInks

                Return "NumberOfInks"

            Case Tags.TagDotRange

                Return "DotRange"

            Case Tags.TagTargetPrinter

                Return "TargetPrinter"

            Case Tags.TagExtraSamples

                Return "ExtraSamples"

            Case Tags.TagSampleFormat

                Return "SampleFormat"

            Case Tags.TagSMinSampleValue

                Return "SMinSampleValue"

            Case Tags.TagSMaxSampleValue

                Return "SMaxSampleValue"

            Case Tags.TagTransferRange

                Return "TransferRange"

            Case Tags.TagJPEGProc

                Return "JPEGProc"

            Case Tags.TagJPEGInterFormat

                Return "JPEGInterFormat"

            Case Tags.TagJPEGInterLength

                Return "JPEGInterLength"

            Case Tags.TagJPEGRestartInterval

                Return "JPEGRestartInterval"

            Case Tags.TagJPEGLosslessPredictors

                Return "JPEGLosslessPredictors"

            Case Tags.TagJPEGPointTransforms

                Return "JPEGPointTransforms"

            Case Tags.TagJPEGQTables

                Return "JPEGQTables"

            Case Tags.TagJPEGDCTables

                Return "JPEGDCTables"

            Case Tags.TagJPEGACTables

                Return "JPEGACTables"

            Case Tags.TagYCbCrCoefficients

                Return "YCbCrCoefficients"

            Case Tags.TagYCbCrSubsampling

                Return "YCbCrSubsampling"

            Case Tags.TagYCbCrPositioning

                Return "YCbCrPositioning"

            Case Tags.TagREFBlackWhite

                Return "REFBlackWhite"

            ' The profile and its descriptor are separate cases with separate ids, so each returns
            ' its own name.
            Case Tags.TagICCProfile

                Return "ICCProfile"

            Case Tags.TagGamma

                Return "Gamma"

            Case Tags.TagICCProfileDescriptor

                Return "ICCProfileDescriptor"

            Case Tags.TagSRGBRenderingIntent

                Return "SRGBRenderingIntent"

            Case Tags.TagImageTitle

                Return "ImageTitle"

            Case Tags.TagCopyright

                Return "Copyright"

            Case Tags.TagResolutionXUnit

                Return "ResolutionXUnit"

            Case Tags.TagResolutionYUnit

                Return "ResolutionYUnit"

            Case Tags.TagResolutionXLengthUnit

                Return "ResolutionXLengthUnit"

            Case Tags.TagResolutionYLengthUnit

                Return "ResolutionYLengthUnit"

            Case Tags.TagPrintFlags

                Return "PrintFlags"

            Case Tags.TagPrintFlagsVersion

                Return "PrintFlagsVersion"

            Case Tags.TagPrintFlagsCrop

                Return "PrintFlagsCrop"

            Case Tags.TagPrintFlagsBleedWidth

                Return "PrintFlagsBleedWidth"

            Case Tags.TagPrintFlagsBleedWidthScale

                Return "PrintFlagsBleedWidthScale"

            Case Tags.TagHalftoneLPI

                Return "HalftoneLPI"

            Case Tags.TagHalftoneLPIUnit

                Return "HalftoneLPIUnit"

            Case Tags.TagHalftoneDegree

                Return "HalftoneDegree"

            Case Tags.TagHalftoneShape

                Return "HalftoneShape"

            Case Tags.TagHalftoneMisc

                Return "HalftoneMisc"

            Case Tags.TagHalftoneScreen

                Return "HalftoneScreen"

            Case Tags.TagJPEGQuality

                Return "JPEGQuality"

            Case Tags.TagGridSize

                Return "GridSize"

            Case Tags.TagThumbnailFormat

                Return "ThumbnailFormat"

            Case Tags.TagThumbnailWidth

                Return "ThumbnailWidth"

            Case Tags.TagThumbnailHeight

                Return "ThumbnailHeight"

            Case Tags.TagThumbnailColorDepth

                Return "ThumbnailColorDepth"

            Case Tags.TagThumbnailPlanes

                Return "ThumbnailPlanes"

            Case Tags.TagThumbnailRawBytes

                Return "ThumbnailRawBytes"

            Case Tags.TagThumbnailSize

                Return "ThumbnailSize"

            Case Tags.TagThumbnailCompressedSize

                Return "ThumbnailCompressedSize"

            Case Tags.TagColorTransferFunction

                Return "ColorTransferFunction"

            Case Tags.TagThumbnailData

                Return "ThumbnailData"

            Case Tags.TagThumbnailImageWidth

                Return "ThumbnailImageWidth"

            Case Tags.TagThumbnailImageHeight

                Return "ThumbnailImageHeight"

            Case Tags.TagThumbnailBitsPerSample

                Return "ThumbnailBitsPerSample"

            Case Tags.TagThumbnailCompression

                Return "ThumbnailCompression"

            Case Tags.TagThumbnailPhotometricInterp

                Return "ThumbnailPhotometricInterp"

            Case Tags.TagThumbnailImageDescription

                Return "ThumbnailImageDescription"

            Case Tags.TagThumbnailEquipMake

                Return "ThumbnailEquipMake"

            Case Tags.TagThumbnailEquipModel

                Return "ThumbnailEquipModel"

            Case Tags.TagThumbnailStripOffsets

                Return "ThumbnailStripOffsets"

            Case Tags.TagThumbnailOrientation

                Return "ThumbnailOrientation"

            Case Tags.TagThumbnailSamplesPerPixel

                Return "ThumbnailSamplesPerPixel"

            Case Tags.TagThumbnailRowsPerStrip

                Return "ThumbnailRowsPerStrip"

            Case Tags.TagThumbnailStripBytesCount

                Return "ThumbnailStripBytesCount"

            Case Tags.TagThumbnailResolutionX

                Return "ThumbnailResolutionX"

            Case Tags.TagThumbnailResolutionY

                Return "ThumbnailResolutionY"

            Case Tags.TagThumbnailPlanarConfig

                Return "ThumbnailPlanarConfig"

            Case Tags.TagThumbnailResolutionUnit

                Return "ThumbnailResolutionUnit"

            Case Tags.TagThumbnailTransferFunction

                Return "ThumbnailTransferFunction"

            Case Tags.TagThumbnailSoftwareUsed

                Return "ThumbnailSoftwareUsed"

            Case Tags.TagThumbnailDateTime

                Return "ThumbnailDateTime"

            Case Tags.TagThumbnailArtist

                Return "ThumbnailArtist"

            Case Tags.TagThumbnailWhitePoint

                Return "ThumbnailWhitePoint"

            Case Tags.TagThumbnailPrimaryChromaticities

                Return "ThumbnailPrimaryChromaticities"

            Case Tags.TagThumbnailYCbCrCoefficients

                Return "ThumbnailYCbCrCoefficients"

            Case Tags.TagThumbnailYCbCrSubsampling

                Return "ThumbnailYCbCrSubsampling"

            Case Tags.TagThumbnailYCbCrPositioning

                Return "ThumbnailYCbCrPositioning"

            Case Tags.TagThumbnailRefBlackWhite

                Return "ThumbnailRefBlackWhite"

            Case Tags.TagThumbnailCopyRight

                Return "ThumbnailCopyRight"

            Case Tags.TagLuminanceTable

                Return "LuminanceTable"

            Case Tags.TagChrominanceTable

                Return "ChrominanceTable"

            Case Tags.TagFrameDelay

                Return "FrameDelay"

            Case Tags.TagLoopCount

                Return "LoopCount"

            Case Tags.TagPixelUnit

                Return "PixelUnit"

            Case Tags.TagPixelPerUnitX

                Return "PixelPerUnitX"

            Case Tags.TagPixelPerUnitY

                Return "PixelPerUnitY"

            Case Tags.TagPaletteHistogram

                Return "PaletteHistogram"

            Case Tags.TagExifExposureTime

                Return "ExifExposureTime"

            Case Tags.TagExifFNumber

                Return "ExifFNumber"

            Case Tags.TagExifExposureProg

                Return "ExifExposureProg"

            Case Tags.TagExifSpectralSense

                Return "ExifSpectralSense"

            Case Tags.TagExifISOSpeed

                Return "ExifISOSpeed"

            Case Tags.TagExifOECF

                Return "ExifOECF"

            Case Tags.TagExifVer

                Return "ExifVer"

            Case Tags.TagExifDTOrig

                ' The short forms such as DTOrig are kept as they are in the member names and are
                ' not expanded, so the text matches the member name without its Tag prefix.
                Return "ExifDTOrig"

            Case Tags.TagExifDTDigitized

                Return "ExifDTDigitized"

            Case Tags.TagExifCompConfig

                Return "ExifCompConfig"

            Case Tags.TagExifCompBPP

                Return "ExifCompBPP"

            Case Tags.TagExifShutterSpeed

                Return "ExifShutterSpeed"

            Case Tags.TagExifAperture

                Return "ExifAperture"

            Case Tags.TagExifBrightness

                Return "ExifBrightness"

            Case Tags.TagExifExposureBias

                Return "ExifExposureBias"

            Case Tags.TagExifMaxAperture

                Return "ExifMaxAperture"

            Case Tags.TagExifSubjectDist

                Return "ExifSubjectDist"

            Case Tags.TagExifMeteringMode

                Return "ExifMeteringMode"

            Case Tags.TagExifLightSource

                Return "ExifLightSource"

            Case Tags.TagExifFlash

                Return "ExifFlash"

            Case Tags.TagExifFocalLength

                Return "ExifFocalLength"

            Case Tags.TagExifMakerNote

                Return "ExifMakerNote"

            Case Tags.TagExifUserComment

                Return "ExifUserComment"

            Case Tags.TagExifDTSubsec

                Return "ExifDTSubsec"

            Case Tags.TagExifDTOrigSS

                Return "ExifDTOrigSS"

            Case Tags.TagExifDTDigSS

                Return "ExifDTDigSS"

            Case Tags.TagExifFPXVer

                Return "ExifFPXVer"

            Case Tags.TagExifColorSpace

                Return "ExifColorSpace"

            Case Tags.TagExifPixXDim

                Return "ExifPixXDim"

            Case Tags.TagExifPixYDim

                Return "ExifPixYDim"

            Case Tags.TagExifRelatedWav

                Return "ExifRelatedWav"

            Case Tags.TagExifInterop

                Return "ExifInterop"

            Case Tags.TagExifFlashEnergy

                Return "ExifFlashEnergy"

            Case Tags.TagExifSpatialFR

                Return "ExifSpatialFR"

            Case Tags.TagExifFocalXRes

                Return "ExifFocalXRes"

            Case Tags.TagExifFocalYRes

                Return "ExifFocalYRes"

            Case Tags.TagExifFocalResUnit

                Return "ExifFocalResUnit"

            Case Tags.TagExifSubjectLoc

                Return "ExifSubjectLoc"

            Case Tags.TagExifExposureIndex

                Return "ExifExposureIndex"

            Case Tags.TagExifSensingMethod

                Return "ExifSensingMethod"

            Case Tags.TagExifFileSource

                Return "ExifFileSource"

            Case Tags.TagExifSceneType

                Return "ExifSceneType"

            Case Tags.TagExifCfaPattern

                Return "ExifCfaPattern"

            Case Tags.TagGpsVer

                Return "GpsVer"

            Case Tags.TagGpsLatitudeRef

                Return "GpsLatitudeRef"

            Case Tags.TagGpsLatitude

                Return "GpsLatitude"

            Case Tags.TagGpsLongitudeRef

                Return "GpsLongitudeRef"

            Case Tags.TagGpsLongitude

                Return "GpsLongitude"

            Case Tags.TagGpsAltitudeRef

                Return "GpsAltitudeRef"

            Case Tags.TagGpsAltitude

                Return "GpsAltitude"

            ' The doubled Gps is kept as in the member name, whereas the ProcessingMethod case
            ' below drops the prefix entirely.
            Case Tags.TagGpsGpsTime

                Return "GpsGpsTime"

            Case Tags.TagGpsGpsSatellites

                Return "GpsGpsSatellites"

            Case Tags.TagGpsGpsStatus

                Return "GpsGpsStatus"

            Case Tags.TagGpsGpsMeasureMode

                Return "GpsGpsMeasureMode"

            Case Tags.TagGpsGpsDop

                Return "GpsGpsDop"

            Case Tags.TagGpsSpeedRef

                Return "GpsSpeedRef"

            Case Tags.TagGpsSpeed

                Return "GpsSpeed"

            Case Tags.TagGpsTrackRef

                Return "GpsTrackRef"

            Case Tags.TagGpsTrack

                Return "GpsTrack"

            Case Tags.TagGpsImgDirRef

                Return "GpsImgDirRef"

            Case Tags.TagGpsImgDir

                Return "GpsImgDir"

            Case Tags.TagGpsMapDatum

                Return "GpsMapDatum"

            Case Tags.TagGpsDestLatRef

                Return "GpsDestLatRef"

            Case Tags.TagGpsDestLat

                Return "GpsDestLat"

            Case Tags.TagGpsDestLongRef

                Return "GpsDestLongRef"

            Case Tags.TagGpsDestLong

                Return "GpsDestLong"

            Case Tags.TagGpsDestBearRef

                Return "GpsDestBearRef"

            Case Tags.TagGpsDestBear

                Return "GpsDestBear"

            Case Tags.TagGpsDestDistRef

                Return "GpsDestDistRef"

            Case Tags.TagGpsDestDist

                Return "GpsDestDist"

            Case Tags.TagGpsProcessingMethod

                ' Unlike the other GPS cases, the text leaves out the Gps prefix, so the result is
                ' ProcessingMethod and not GpsProcessingMethod.
                Return "ProcessingMethod"

            Case Tags.TagGpsAreaInformation

                Return "GpsAreaInformation"

            Case Tags.TagGpsDateStamp

                Return "GpsDateStamp"

            Case Tags.TagGpsDifferential

                Return "GpsDifferential"

            Case Tags.TagWangAnnotations

                Return "WangAnnotations"

            Case Tags.TagExifAttributeInformation

                Return "ExifAttributeInformation"

            Case Tags.TagExifExtendedData

                Return "ExifExtendedData"

            Case Tags.TagPhotoshopSettings

                Return "PhotoshopSettings"

            Case Tags.TagCustomRendered

                Return "CustomRendered"

            Case Tags.TagExposureMode

                Return "ExposureMode"

            Case Tags.TagWhiteBalance

                Return "WhiteBalance"

            Case Tags.TagDigitalZoomRatio

                Return "DigitalZoomRatio"

            Case Tags.TagFocalLengthIn35mmFilm

                Return "FocalLengthIn35mmFilm"

            Case Tags.TagSceneCaptureType

                Return "SceneCaptureType"

            Case Tags.TagGainControl

                Return "GainControl"

            Case Tags.TagContrast

                Return "Contrast"

            Case Tags.TagSaturation

                Return "Saturation"

            Case Tags.TagSharpness

                Return "Sharpness"

            Case Tags.TagDeviceSettingDescription

                Return "DeviceSettingDescription"

            Case Tags.TagSubjectDistanceRange

                Return "SubjectDistanceRange"

            Case Tags.TagXMLPackets

                Return "XMLPackets"

            Case Tags.TagPrintIMData

                Return "PrintIMData"

            Case Tags.TagTimeZoneOffset

                Return "TimeZoneOffset"

            ' This is the last named case. Any id without a case above falls through to Case Else.
            Case Tags.TagSubjectArea

                Return "SubjectArea"

            ' Reached for every id with no matching Case, including any Integer that fInit
            ' converted without a check.
            Case Else

                ' Unknown ids come back as bare hex digits with no prefix: 4660 gives "1234" and
                ' 40961 gives "A001". A negative id gives its 32-bit two's complement form, so -1
                ' gives "FFFFFFFF".
                Return Trim(Hex(CInt(m_lId)))

        End Select

    End Function

    ''' <summary>
    ''' m_lLength is already a byte count, as ValueCount takes it, so a Rational item of three
    ''' values has length 24 and needs 24 bytes.
    ''' </summary>
    Friend ReadOnly Property DataBufferSize() As Integer

        Get

            ' A caller that sizes a buffer from this gets the declared size, not m_Data.Length.
            ' The two agree only when fInit was given an array of exactly that size.
            Return m_lLength

        End Get

    End Property

    ''' <summary>
    ''' Bytes per element for each TIFF value type. Types not listed here leave the result at 0.
    ''' </summary>
    Friend ReadOnly Property ElementDataSize() As Integer

        Get

            ' The result is set by assigning to the property name. An unlisted type skips every
            ' branch, and the Integer default of 0 is returned.
            Select Case ItemType

                ' ASCII counts one byte per element here, while ValueCount counts a whole ASCII
                ' item as one value. For ASCII, ElementDataSize times ValueCount is therefore 1,
                ' not Length: a 12-byte string gives 1 × 1 = 1.
                Case TagType.TagTypeByte, TagType.TagTypeASCII, TagType.TagTypeSByte, TagType.TagTypeUndefined

                    ElementDataSize = 1

                ' With ValueCount halving the length, a 6-byte Short item gives 2 × 3 = 6, which
                ' matches Length. A 5-byte item gives 2 × 2 = 4, which does not.
                Case TagType.TagTypeShort, TagType.TagTypeSShort

                    ElementDataSize = 2

                ' A Rational is a numerator and a denominator of 4 bytes each, so it has the same
                ' 8-byte size as Double.
                Case TagType.TagTypeRational, TagType.TagTypeSRational, TagType.TagTypeDouble

                    ElementDataSize = 8

                Case TagType.TagTypeLong, TagType.TagTypeSLong, TagType.TagTypeFloat

                    ' Float is 4 bytes like Long, so all three types in this group divide the same
                    ' way in ValueCount.
                    ElementDataSize = 4

            End Select

        End Get

    End Property

    ''' <summary>
    ''' Like DataBufferSize, this treats m_lLength as a byte count, and divides it by the element
    ''' size. An ASCII item always counts as one value, whatever its length. Types not listed give
    ''' 0.
    ''' </summary>
    Friend Function ValueCount() As Integer

        ' The groups are the same as in ElementDataSize except ASCII, which has its own case here
        ' instead of being grouped with the one-byte types.
        Select Case ItemType

            Case TagType.TagTypeASCII

                ' This holds for every length, including 0 and negative ones, so an empty ASCII
                ' item still reports one value.
                ValueCount = 1

            Case TagType.TagTypeByte, TagType.TagTypeSByte, TagType.TagTypeUndefined

                ' Each value is one byte, so the length passes through unchanged, and a negative
                ' length gives a negative count.
                ValueCount = m_lLength

            Case TagType.TagTypeShort, TagType.TagTypeSShort

                ' The quotient is a Double, and CInt rounds halves to even: 6 bytes give 3, 5
                ' bytes give 2 (from 2.5), and 7 bytes give 4 (from 3.5).
                ValueCount = CInt(m_lLength / 2)

            Case TagType.TagTypeRational, TagType.TagTypeSRational, TagType.TagTypeDouble

                ' The same rounding applies to 8-byte elements: 24 bytes give 3, 20 bytes give 2
                ' (from 2.5), 28 bytes give 4 (from 3.5) and 12 bytes give 2 (from 1.5).
                ValueCount = CInt(m_lLength / 8)

            Case TagType.TagTypeLong, TagType.TagTypeSLong, TagType.TagTypeFloat

                ' For 4-byte elements, 8 bytes give 2, 10 bytes give 2 (from 2.5) and 6 bytes give
                ' 2 (from 1.5). A negative length gives a negative count here too.
                ValueCount = CInt(m_lLength / 4)

        End Select

    End Function

    ''' <summary>
    ''' Hands back the stored array itself, not a copy, so writes through b change this item. When
    ''' the length is 0 or negative it returns False and leaves b as it was.
    ''' </summary>
    Friend Function GetData(ByRef b() As Byte) As Boolean

        ' The test reads the declared length, not m_Data. If fInit was given a positive length but
        ' no usable array on an item that never stored one, m_Data is still Nothing, and this
        ' returns True with b set to Nothing.
        If m_lLength > 0 Then

            ' b now refers to the same array that fInit stored and LockData pins. A ReDim on b
            ' afterwards only rebinds b and leaves m_Data as it was.
            b = m_Data
            Return True

        Else

            ' Nothing is written to b on this path, so a caller that reuses b still sees its
            ' earlier contents and must check the result.
            Return False

        End If

    End Function

    ''' <summary>
    ''' Keeps a reference to the data array without copying it. Its size is not checked against
    ''' lLength. With a length of 0 or less the data is ignored and m_Data keeps its earlier value.
    ''' </summary>
    Friend Sub fInit(ByVal lId As Integer, ByVal lLength As Integer, ByVal eItemType As TagType, ByVal data() As Byte)

        ' Exceptions from the steps below are caught here instead of reaching the caller. The only
        ' sign of a failure is the message box shown when DEBUG is on.
        Try

            ' This conversion succeeds for any Integer, so the assignments below still run when
            ' the id is unknown.
            m_lId = CType(lId, Tags)
            ' The length is stored before the data is checked. Even when the array is rejected
            ' below, Length, DataBufferSize and ValueCount report the declared size.
            m_lLength = lLength
            ' The type is stored as given, with no check. ElementDataSize and ValueCount later
            ' return 0 for a type they do not list.
            m_itemType = eItemType


            ' A length of 0 or less skips the data step entirely. Calling fInit again on the same
            ' item with length 0 therefore keeps the earlier array, while Length reports 0 and
            ' GetData returns False.
            If m_lLength > 0 Then

                ' AndAlso stops at the Nothing test, so data.Length is never read on a Nothing
                ' array. An empty array is rejected the same way as Nothing.
                If data IsNot Nothing AndAlso data.Length > 0 Then

                    ' No copy is made, so later writes to the caller's array change what GetData
                    ' returns and what native code reads through LockData.
                    m_Data = data

                Else

                    ' The If operator keeps the message from reading Length on Nothing. Str adds a
                    ' leading space before a non-negative number, so the text ends "Invalid data
                    ' size 0". ToString gives the member name, or the decimal number for an id
                    ' Tags does not define. MsgBox blocks until the dialog is closed, and nothing
                    ' is shown when DEBUG is off.
                    If Globals.GdPictureBitmapManager.DEBUG Then MsgBox("Error parsing tag: " & CType(lId, Tags).ToString & " Invalid data size " & Str(If(data Is Nothing, 0, data.Length)))

                End If

            End If

        Catch

            ' Errors are swallowed and shown only when DEBUG is on. Fields assigned before the
            ' failure keep their new values.
            If Globals.GdPictureBitmapManager.DEBUG Then MsgBox("Error parsing tag: " & CType(lId, Tags).ToString & " Err: " & Err.Description)


        End Try
    End Sub
End Class
