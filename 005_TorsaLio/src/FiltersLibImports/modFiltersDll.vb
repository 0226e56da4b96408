Imports System.Runtime.InteropServices
Imports TorsaLio.WinApiInvokes
Imports TorsaLio.Globals

Namespace FiltersLibImports
''' <summary>
''' Front end for the native filters library. Every entry point is declared twice, once for the
''' 32-bit file and once for the 64-bit file, and the Friend wrappers pick one from IntPtr.Size. The
''' rest of the module answers without any native call: which filters the library handles, and for
''' which pixel formats.
''' </summary>
Friend Module modFiltersDll


    ''' <summary>
    ''' This is the one export version the module accepts. EnableGdFILTERS compares
    ''' GDPICTUREFILTERS_GetVersion against it for exact equality. It must change together with the
    ''' native library and with any Declare whose native signature changed.
    ''' </summary>
    Private Const GDFILTERS_VERSION As Short = 205

    ''' <summary>
    ''' Member values are explicit and not contiguous: 20 to 23 and 83 are skipped. Code must not
    ''' assume every number from 1 to 87 names a filter.
    ''' </summary>
    Friend Enum GdPictureFilter
        ''' <summary>
        ''' Value 1 is also the value of the aliases SHARPEN and FilterSharpenMore further down. All
        ''' three names therefore compare equal, land on the same fSHARPEN case in the format check
        ''' and get SharpenFPF (384), which admits only 24-bit and 32-bit images.
        ''' </summary>
        fSHARPEN = 1
        ''' <summary>
        ''' Value 2 is shared with two aliases below. Enum.ToString on value 2 may return any of the
        ''' three names, so it cannot be used to recover which name a caller wrote.
        ''' </summary>
        fNEGATIVE = 2
        ''' <summary>
        ''' No alias shares value 3, so fBLUR is the only name that reaches the BlurFPF case (388:
        ''' gray, 24-bit and 32-bit, but not bitonal).
        ''' </summary>
        fBLUR = 3
        fDIFFUSE = 4
        fSMOOTH = 5
        ''' <summary>
        ''' EDGE_ENHANCE below carries the same value 6, so the format check uses EdgeEnhanceFPF for
        ''' either name.
        ''' </summary>
        fEDGE = 6
        ''' <summary>
        ''' fCONTOUR (7) and fCONNECTION (27) are separate values with separate masks, although both
        ''' masks hold 388 today. The aliases EXTRACT_CONTOUR and CONNECTEDCONTOUR keep the two
        ''' apart.
        ''' </summary>
        fCONTOUR = 7
        fEMBOSS = 8
        fEMBOSSMORE = 9
        fENGRAVE = 10
        fENGRAVEMORE = 11
        ''' <summary>
        ''' fGRAYSCALE (12) is unrelated by value to fISGRAYSCALE (36). Only fGRAYSCALE has a case
        ''' in the format check and an entry in the library-support list, and fISGRAYSCALE gets
        ''' False from both.
        ''' </summary>
        fGRAYSCALE = 12
        ''' <summary>
        ''' fRELIEF gets ReliefFPF (384), which is narrower than the emboss and engrave masks (388).
        ''' An 8-bit gray image is therefore accepted for fEMBOSS but refused for fRELIEF.
        ''' </summary>
        fRELIEF = 13
        fBRIGHTNESS = 14
        ''' <summary>
        ''' fPIXELIZE has no case in GDPICTUREFILTERS_HasNativePixelFormatSupport and no entry in
        ''' GDPICTUREFILTERS_HasLibFilterSupport. Both checks answer False for it and for its alias
        ''' FilterPixelize, whatever the image.
        ''' </summary>
        fPIXELIZE = 15
        fSWAPBANK = 16
        fCONTRAST = 17
        fNEARESTCOLORBW = 18
        ''' <summary>
        ''' The next explicit value is 24, so 20, 21, 22 and 23 are not members. Casting one of them
        ''' to GdPictureFilter still compiles, and every check here then answers False because no
        ''' case or list entry matches.
        ''' </summary>
        fORDEREDDITHERBW = 19
        ''' <summary>
        ''' fAQUA (24), also reached as FilterStylize_Aqua, has no case and no library-support
        ''' entry, so both checks report False.
        ''' </summary>
        fAQUA = 24
        ''' <summary>
        ''' fDILATE uses DilateFPF (388) and so refuses bitonal input (388 And 1 = 0). fDILATEBLACK
        ''' (62) uses DilateBlackFPF (389) and accepts it (389 And 1 = 1). Choosing between the two
        ''' members changes the answer for 1-bit images only.
        ''' </summary>
        fDILATE = 25
        fERODE = 26
        fCONNECTION = 27
        ''' <summary>
        ''' Also reached as fStretchContrast. The case uses StretchHistogramFPF (384), so gray and
        ''' bitonal images are refused.
        ''' </summary>
        fSTRETCH = 28
        fADDNOISE = 29
        fSATURATION = 30
        fGAMMA = 31
        fSCANLINE = 32
        fSOFTEN = 33
        fCOLORIZE = 34
        ''' <summary>
        ''' fTRANSPARENCY and its alias Transparency use TransparencyFPF, which is 256 alone, so the
        ''' check passes only when the image maps to FPF32BppARGB.
        ''' </summary>
        fTRANSPARENCY = 35
        ''' <summary>
        ''' fISGRAYSCALE and its alias IsGrayscaleFilter have no case and no library-support entry,
        ''' so both checks report False.
        ''' </summary>
        fISGRAYSCALE = 36
        ''' <summary>
        ''' fHWAVES and fVWAVES (37 and 38), also reached as fWavesH and fWavesV, have no case and
        ''' no library-support entry.
        ''' </summary>
        fHWAVES = 37
        fVWAVES = 38
        ''' <summary>
        ''' The alias AdjustRGB below carries the same value 39. AdjustRGBFPF (384) admits only
        ''' 24-bit and 32-bit images.
        ''' </summary>
        fADJUSTRGB = 39
        fRedEyesCorrection = 40
        ''' <summary>
        ''' The nine channel members from 41 to 49 each get a 384 mask in the format check. 24-bit
        ''' and 32-bit images pass, while gray (384 And 4 = 0) and bitonal (384 And 1 = 0) images do
        ''' not.
        ''' </summary>
        fRedComponents = 41
        fGreenComponents = 42
        fBlueComponents = 43
        fRedComponentsRemove = 44
        fGreenComponentsRemove = 45
        fBlueComponentsRemove = 46
        fRedComponentsScale = 47
        fGreenComponentsScale = 48
        fBlueComponentsScale = 49
        ''' <summary>
        ''' fTransparencyColor (50) and fTransparencyColorChromaKey (84) are separate members, each
        ''' with its own 256 mask. ToTransparencyColor and FilterChromaKeyer are their aliases.
        ''' </summary>
        fTransparencyColor = 50
        fSWAPCOLOR = 51
        ''' <summary>
        ''' fMATRIX has no alias, no case and no library-support entry, so both checks report False.
        ''' </summary>
        fMATRIX = 52
        ''' <summary>
        ''' fISBLANK and its alias IsBlank use IsBlankFPF (389), one of the few masks that include
        ''' FPF1Bpp.
        ''' </summary>
        fISBLANK = 53
        ''' <summary>
        ''' fFIRE (54), also reached as FIRE, has no case and no library-support entry.
        ''' </summary>
        fFIRE = 54
        ''' <summary>
        ''' fTWIRL (55) and fSWIRL (57) have no aliases, no case and no library-support entry.
        ''' fMIRRORROUNDED (56) between them is reachable as fMirror but is equally absent from both
        ''' checks.
        ''' </summary>
        fTWIRL = 55
        fMIRRORROUNDED = 56
        fSWIRL = 57
        fEQUALIZEINTENSITY = 58
        ''' <summary>
        ''' fISBITONAL and its alias IsBitonal have no case and no library-support entry, so both
        ''' checks report False.
        ''' </summary>
        fISBITONAL = 59
        fCOUNTCOLOR = 60
        fDESPECKLE = 61
        ''' <summary>
        ''' fDILATEBLACK (62) and fERODEBLACK (65) are not adjacent: fDESPECKLEMORE (63) and
        ''' fREMOVEISOLATEDBLACK (64) sit between them.
        ''' </summary>
        fDILATEBLACK = 62
        fDESPECKLEMORE = 63
        ''' <summary>
        ''' fREMOVEISOLATEDBLACK (64), fFillHolesBLACK (66), fREMOVELINES (69) and
        ''' fREMOVEISOLATEDBLACK2X2 (70) have no case and no library-support entry, so both checks
        ''' report False for them.
        ''' </summary>
        fREMOVEISOLATEDBLACK = 64
        fERODEBLACK = 65
        fFillHolesBLACK = 66
        fTRANSPARENCYTOBLUE = 67
        fAVERAGECOLOR = 68
        fREMOVELINES = 69
        fREMOVEISOLATEDBLACK2X2 = 70
        fBURKEBW = 71
        fSTUCKIBW = 72
        fFLOYDSTEINBERGBW = 73
        ''' <summary>
        ''' fHALO (74), also reached as HALO, has no case and no library-support entry.
        ''' </summary>
        fHALO = 74
        fBCSG = 75
        fMEDIAN = 76
        fISNEGATIVE = 77
        ''' <summary>
        ''' fMIN (78) and fMAX (79) are also reached as MIN and MAX, and both masks hold 388.
        ''' </summary>
        fMIN = 78
        fMAX = 79
        fGAUSSIAN = 80
        fUNSHARPMASK = 81
        ''' <summary>
        ''' The next explicit value is 84, so 83 is not a member. A cast 83 falls through every case
        ''' of the format check to False.
        ''' </summary>
        fSUBTRACTBGK = 82
        fTransparencyColorChromaKey = 84
        ''' <summary>
        ''' fFormDropOut has no alias and uses FormDropOutFPF (389), so bitonal, gray, 24-bit and
        ''' 32-bit images all pass.
        ''' </summary>
        fFormDropOut = 85
        ''' <summary>
        ''' Values 86 and 87 are the highest in the enum. Every alias below only repeats an earlier
        ''' value, so none of them extends the range.
        ''' </summary>
        fBITONALDESPECKLE = 86
        fBITONALDESPECKLEMORE = 87
        ' The other names the imaging class uses for the same filters.
        FIRE = fFIRE
        ''' <summary>
        ''' Each alias line assigns an existing member, so it adds a name but no new value. A new
        ''' alias therefore needs no new case or mask, because the format check already matches the
        ''' value.
        ''' </summary>
        HALO = fHALO
        ''' <summary>
        ''' REDEYES equals fRedEyesCorrection (40) and therefore gets RedEyesCorrectionFPF (384).
        ''' </summary>
        REDEYES = fRedEyesCorrection
        SOFTEN = fSOFTEN
        DESPECKLE = fDESPECKLE
        DESPECKLEMORE = fDESPECKLEMORE
        BITONALDESPECKLE = fBITONALDESPECKLE
        BITONALDESPECKLEMORE = fBITONALDESPECKLEMORE
        MEDIAN = fMEDIAN
        ''' <summary>
        ''' GAUSSIAN_2 is the only Gaussian alias and equals fGAUSSIAN (80). The enum has no member
        ''' named plain GAUSSIAN.
        ''' </summary>
        GAUSSIAN_2 = fGAUSSIAN
        ''' <summary>
        ''' UNSHARPEN equals fUNSHARPMASK (81), whose mask (388) admits gray, 24-bit and 32-bit
        ''' images.
        ''' </summary>
        UNSHARPEN = fUNSHARPMASK
        ''' <summary>
        ''' MAX is an alias of fMAX (79), not the highest enum value, which is fBITONALDESPECKLEMORE
        ''' at 87. Likewise MIN is fMIN (78), not the lowest value, which is fSHARPEN at 1.
        ''' </summary>
        MAX = fMAX
        MIN = fMIN
        EMBOSS = fEMBOSS
        ''' <summary>
        ''' EMBOSS_2 and ENGRAVE_2 map to the More members (9 and 11), while EMBOSS and ENGRAVE map
        ''' to 8 and 10.
        ''' </summary>
        EMBOSS_2 = fEMBOSSMORE
        ENGRAVE = fENGRAVE
        ENGRAVE_2 = fENGRAVEMORE
        EDGE_ENHANCE = fEDGE
        ''' <summary>
        ''' CONNECTEDCONTOUR (27) and EXTRACT_CONTOUR (7) reach different cases, although both masks
        ''' hold 388 today.
        ''' </summary>
        CONNECTEDCONTOUR = fCONNECTION
        NOISE = fADDNOISE
        EXTRACT_CONTOUR = fCONTOUR
        RELIEF = fRELIEF
        ERODE = fERODE
        SHARPEN = fSHARPEN
        AdjustRGB = fADJUSTRGB
        AverageColorFilter = fAVERAGECOLOR
        BCSG = fBCSG
        BrightnessAdjust = fBRIGHTNESS
        ContrastAdjust = fCONTRAST
        ''' <summary>
        ''' CountFilter equals fCOUNTCOLOR (60), whose mask (384) refuses gray images: 384 And 4 =
        ''' 0.
        ''' </summary>
        CountFilter = fCOUNTCOLOR
        FilterBurke = fBURKEBW
        FilterChromaKeyer = fTransparencyColorChromaKey
        FilterDiffuse = fDIFFUSE
        FilterFloydSteinberg = fFLOYDSTEINBERGBW
        FilterGrayscale = fGRAYSCALE
        ''' <summary>
        ''' The channel aliases follow no single pattern. Blue is FilterKeepBlue, while red and
        ''' green are KeepRed and KeepGreen without the Filter prefix. All three point at the plain
        ''' channel members 41 to 43.
        ''' </summary>
        FilterKeepBlue = fBlueComponents
        FilterNearestColor = fNEARESTCOLORBW
        FilterOrderedDither = fORDEREDDITHERBW
        FilterPixelize = fPIXELIZE
        FilterRemoveBlue = fBlueComponentsRemove
        FilterRemoveGreen = fGreenComponentsRemove
        FilterRemoveRed = fRedComponentsRemove
        FilterScaleBlue = fBlueComponentsScale
        FilterScaleGreen = fGreenComponentsScale
        FilterScaleRed = fRedComponentsScale
        ''' <summary>
        ''' FilterSharpenMore equals fSHARPEN (1), the same value as SHARPEN, so the two names
        ''' cannot be told apart anywhere in this module.
        ''' </summary>
        FilterSharpenMore = fSHARPEN
        FilterSmooth = fSMOOTH
        FilterStucki = fSTUCKIBW
        FilterStylize_Aqua = fAQUA
        ''' <summary>
        ''' FilterSwapColorRgb is fSWAPBANK (16), not fSWAPCOLOR (51). The alias for fSWAPCOLOR is
        ''' SwapColor, further down, so choosing by alias name alone can pick the wrong member.
        ''' </summary>
        FilterSwapColorRgb = fSWAPBANK
        GammaCorrection = fGAMMA
        ''' <summary>
        ''' GdPictureFilterFastInvert and GPF_SetBinary below both equal fNEGATIVE (2). A caller
        ''' asking for either gets NegativeFPF (389) in the format check.
        ''' </summary>
        GdPictureFilterFastInvert = fNEGATIVE
        ''' <summary>
        ''' GPF_RemoveAlphaChannel equals fTRANSPARENCYTOBLUE (67), whose mask is 256 alone. A
        ''' 24-bit image gives 256 And 128 = 0 and is refused.
        ''' </summary>
        GPF_RemoveAlphaChannel = fTRANSPARENCYTOBLUE
        GPF_SetBinary = fNEGATIVE
        IsBitonal = fISBITONAL
        IsBlank = fISBLANK
        IsGrayscaleFilter = fISGRAYSCALE
        IsNegativeFilter = fISNEGATIVE
        KeepGreen = fGreenComponents
        KeepRed = fRedComponents
        SaturationAdjust = fSATURATION
        SwapColor = fSWAPCOLOR
        ToTransparencyColor = fTransparencyColor
        Transparency = fTRANSPARENCY
        ''' <summary>
        ''' fBitonalMorphoDilateV and fBitonalMorphoErode4 equal fDILATEBLACK (62) and fERODEBLACK
        ''' (65). These are the two morphology members whose masks (389) include FPF1Bpp.
        ''' </summary>
        fBitonalMorphoDilateV = fDILATEBLACK
        fBitonalMorphoErode4 = fERODEBLACK
        fMirror = fMIRRORROUNDED
        fStretchContrast = fSTRETCH
        ''' <summary>
        ''' fSubtractBackground equals fSUBTRACTBGK (82). SubtractBGKFPF (388) admits gray, 24-bit
        ''' and 32-bit images.
        ''' </summary>
        fSubtractBackground = fSUBTRACTBGK
        fWavesH = fHWAVES
        fWavesV = fVWAVES
    End Enum

    ''' <summary>
    ''' Each member other than FPFUnknown is a single bit (1, 2, 4, 128, 256). The masks below
    ''' combine members with Or, and tests isolate them with And. FPFUnknown is 0 and therefore
    ''' matches no mask.
    ''' </summary>
    Friend Enum FilterPixelFormatSupport As Integer
        FPFUnknown = 0
        ''' <summary>
        ''' Bit value 1. It appears only in the masks worth 389 (FormDropOut, Negative, IsNegative,
        ''' DilateBlack, ErodeBlack, IsBlank) and in the two bitonal-despeckle masks worth 1.
        ''' </summary>
        FPF1Bpp = 1
        ''' <summary>
        ''' Value 2 is in none of the mask constants in this module. Even a caller passing FPF4Bpp
        ''' directly gets False from every case, for example 389 And 2 = 0.
        ''' </summary>
        FPF4Bpp = 2
        ''' <summary>
        ''' Value 4. It is in every mask worth 388 or 389 and missing from those worth 384, such as
        ''' GrayScaleFPF, BCSGFPF and SharpenFPF.
        ''' </summary>
        FPF8BppGray = 4
        ''' <summary>
        ''' The values 8, 16, 32 and 64 are unused between this member and FPF8BppGray. Value 128 is
        ''' in every mask except the four transparency masks worth 256 and the two bitonal masks
        ''' worth 1.
        ''' </summary>
        FPF24BppRGB = 128
        ''' <summary>
        ''' Value 256 is in every mask except BitonalDespeckleFPF and BitonalDespeckleMoreFPF. A
        ''' 32-bit image is therefore refused only by those two cases and by filters that have no
        ''' case.
        ''' </summary>
        FPF32BppARGB = 256
    End Enum

    ''' <summary>
    ''' These are per-filter masks of the pixel formats the native routine accepts, each an Or of
    ''' single-bit members. For example, this one is 1 Or 4 Or 128 Or 256 = 389. A mask is consulted
    ''' only through its case in GDPICTUREFILTERS_HasNativePixelFormatSupport, so a new mask has no
    ''' effect until it gets a case there.
    ''' </summary>
    Private Const FormDropOutFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF1Bpp Or FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' Same value as FormDropOutFPF, 389, so a bitonal image passes (389 And 1 = 1). fNEGATIVE is
    ''' one of the few cases that accept FPF1Bpp.
    ''' </summary>
    Private Const NegativeFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF1Bpp Or FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 4 Or 128 Or 256 = 388. Bitonal input fails (388 And 1 = 0), while gray, 24-bit and 32-bit
    ''' images pass.
    ''' </summary>
    Private Const GammaFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const ContrastFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' Saturate, Brightness, Gamma and Contrast all hold 388 but are separate constants. One
    ''' filter's formats can therefore change without touching the others.
    ''' </summary>
    Private Const SaturateFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const BrightnessFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 128 Or 256 = 384. Only the two RGB layouts pass; gray gives 384 And 4 = 0 and bitonal gives
    ''' 384 And 1 = 0.
    ''' </summary>
    Private Const BCSGFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' GrayScale admits only 24- and 32-bit colour. An image already reported as FPF8BppGray is
    ''' refused rather than passed through.
    ''' </summary>
    Private Const GrayScaleFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 384, like GrayScaleFPF, so a gray or bitonal image gets False for fSTRETCH.
    ''' </summary>
    Private Const StretchHistogramFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 388: gray, 24-bit and 32-bit images pass, bitonal images do not.
    ''' </summary>
    Private Const BlurFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 388, the same as BlurFPF, so bitonal input gives 388 And 1 = 0.
    ''' </summary>
    Private Const SubtractBGKFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 389, identical to NegativeFPF. Every format GetFilterPixelFormat can produce passes, except
    ''' FPFUnknown.
    ''' </summary>
    Private Const IsNegativeFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF1Bpp Or FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 384, so an 8-bit gray image gives 384 And 4 = 0 and is refused for fAVERAGECOLOR.
    ''' </summary>
    Private Const AverageColorFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' The transparency filters, TransparencyToBlue, Transparency, TransparencyColor and
    ''' TransparencyColorChromakey, admit only FPF32BppARGB. Every 24-bit, 8-bit gray or 1-bit image
    ''' is reported unsupported for them.
    ''' </summary>
    Private Const TransparencyToBlueFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' Despeckle and DespeckleMore do not include FPF1Bpp. Bitonal images are covered only by the
    ''' BitonalDespeckle masks below, which admit nothing but FPF1Bpp.
    ''' </summary>
    Private Const DespeckleFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 388, identical to DespeckleFPF.
    ''' </summary>
    Private Const DespeckleMoreFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' A mask of 1 alone. Bitonal gives 1 And 1 = 1, while gray (1 And 4), 24-bit (1 And 128) and
    ''' 32-bit (1 And 256) all give 0.
    ''' </summary>
    Private Const BitonalDespeckleFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF1Bpp
    Private Const BitonalDespeckleMoreFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF1Bpp
    ''' <summary>
    ''' 384, so red-eye correction is refused for gray and bitonal images.
    ''' </summary>
    Private Const RedEyesCorrectionFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 388. OrderedDitherBWFPF on the next line shares the value but remains a separate constant.
    ''' </summary>
    Private Const ScanlineFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 388, so gray, 24-bit and 32-bit images pass. A bitonal image gives 388 And 1 = 0 and is
    ''' refused.
    ''' </summary>
    Private Const OrderedDitherBWFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 384, so gray input gives 384 And 4 = 0 for fEQUALIZEINTENSITY.
    ''' </summary>
    Private Const EqualizeIntensityFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' The nine channel masks from here to BlueComponentScaleFPF are each 384, one constant per
    ''' enum member. Each channel filter's formats can therefore change on its own.
    ''' </summary>
    Private Const RedComponentScaleFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const RedComponentRemoveFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const RedComponentFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const GreenComponentFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const BlueComponentFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const BlueComponentRemoveFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const GreenComponentRemoveFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const GreenComponentScaleFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const BlueComponentScaleFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const TransparencyFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 384, the same value as SwapColorFPF further down, although the two belong to different enum
    ''' members.
    ''' </summary>
    Private Const SwapBankFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' Erode and Dilate both hold 388. The Black variants hold 389, and their only difference is
    ''' the extra FPF1Bpp bit.
    ''' </summary>
    Private Const ErodeFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const DilateFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 384, narrower than EmbossFPF and EngraveFPF (388). Gray gives 384 And 4 = 0 here but 388 And
    ''' 4 = 4 there.
    ''' </summary>
    Private Const ReliefFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' Smooth holds 388, while SharpenFPF on the next line is 384. A gray image is therefore
    ''' supported natively for fSMOOTH but gets False for fSHARPEN.
    ''' </summary>
    Private Const SmoothFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const SharpenFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 388, the same as ContourFPF, though fCONNECTION and fCONTOUR are separate cases.
    ''' </summary>
    Private Const ConnectedContourFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const AddNoiseFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' Median, UnsharpMask, Gaussian, Min and Max all hold 388. For any of them a bitonal image
    ''' gives 388 And 1 = 0 and a gray one gives 388 And 4 = 4.
    ''' </summary>
    Private Const MedianFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const UnsharpMaskFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const GaussianFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const MinFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const MaxFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' The three error-diffusion masks here hold 388, the same as NearestColorBWFPF and
    ''' OrderedDitherBWFPF.
    ''' </summary>
    Private Const StuckiBWFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const BurkeBWFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const FloydBWFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const DiffuseFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 384, so fCOUNTCOLOR refuses gray images (384 And 4 = 0).
    ''' </summary>
    Private Const CountColorFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const SwapColorFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const TransparencyColorFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF32BppARGB
    Private Const TransparencyColorChromakeyFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 388, so Colorize admits gray input, unlike AdjustRGBFPF (384) a few lines down.
    ''' </summary>
    Private Const ColorizeFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const SoftenFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' The four emboss and engrave masks all hold 388.
    ''' </summary>
    Private Const EmbossFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const EngraveFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const EmbossMoreFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const EngraveMoreFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 384, so three-channel adjustment is reported as native only for 24-bit and 32-bit images.
    ''' </summary>
    Private Const AdjustRGBFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    Private Const ContourFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 388, the same as the other black-and-white conversion masks above.
    ''' </summary>
    Private Const NearestColorBWFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' Unlike DilateFPF and ErodeFPF, the Black variants also admit FPF1Bpp. A bitonal image gets
    ''' native support only through fDILATEBLACK or fERODEBLACK.
    ''' </summary>
    Private Const DilateBlackFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF1Bpp Or FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 389, that is 1 Or 4 Or 128 Or 256, the same as DilateBlackFPF.
    ''' </summary>
    Private Const ErodeBlackFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF1Bpp Or FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 388, so edge enhancement refuses bitonal images (388 And 1 = 0).
    ''' </summary>
    Private Const EdgeEnhanceFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB
    ''' <summary>
    ''' 389, so fISBLANK passes for every format GetFilterPixelFormat can produce, FPF1Bpp included.
    ''' </summary>
    Private Const IsBlankFPF As FilterPixelFormatSupport = FilterPixelFormatSupport.FPF1Bpp Or FilterPixelFormatSupport.FPF8BppGray Or FilterPixelFormatSupport.FPF24BppRGB Or FilterPixelFormatSupport.FPF32BppARGB

    ''' <summary>
    ''' These two names must stay identical to the Lib strings on the 64-bit and 32-bit Declare
    ''' statements. The explicit load in EnableGdFILTERS uses these constants, but the calls
    ''' themselves use the Lib strings.
    ''' </summary>
    Const FILTERSDLL64 As String = "GdPicture.NET.9.filters.64.dll"
    ''' <summary>
    ''' In a 32-bit process this name appears in both error messages of EnableGdFILTERS and in the
    ''' path handed to LoadLibrary.
    ''' </summary>
    Const FILTERSDLL32 As String = "GdPicture.NET.9.filters.dll"

#Region "Gdiplus Methods"

#Region "Images and Bitmaps Checkers"

    ''' <summary>
    ''' Reduces a GDI+ pixel format to the single FilterPixelFormatSupport flag the mask tables use.
    ''' Any format not handled here gives FPFUnknown (0).
    ''' GDPICTUREFILTERS_HasNativePixelFormatSupport then returns False for every filter, since
    ''' (mask And 0) is 0.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_GetFilterPixelFormat(ImageID As Int32) As FilterPixelFormatSupport
        Dim pixFormat As Drawing.Imaging.PixelFormat
        ' Starts at FPFUnknown, so every format that falls through the Select Case reports no
        ' native support. Examples are 16bpp, 48bpp, 64bpp and 4bpp indexed, which means FPF4Bpp
        ' is never produced here.
        Dim portPixelFormat As FilterPixelFormatSupport = FilterPixelFormatSupport.FPFUnknown
        ' The call's own result is not checked. pixFormat starts at 0, which matches none of the
        ' cases below, so an image ID the lookup does not fill in still ends as FPFUnknown.
        GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, pixFormat)
        ' Each case compares the whole PixelFormat value, and no branch tests individual bits of
        ' it. A format is recognised only when it equals one of the listed constants exactly.
        Select Case pixFormat
            ' All three 32-bit layouts map to FPF32BppARGB. Any mask that admits ARGB therefore
            ' also admits premultiplied and no-alpha 32-bit images.
            Case Drawing.Imaging.PixelFormat.Format32bppArgb, Drawing.Imaging.PixelFormat.Format32bppPArgb, Drawing.Imaging.PixelFormat.Format32bppRgb
                portPixelFormat = FilterPixelFormatSupport.FPF32BppARGB
            Case Drawing.Imaging.PixelFormat.Format24bppRgb
                ' 24-bit RGB becomes 128. That bit is in every mask worth 384, 388 or 389, so only
                ' the transparency masks (256) and the bitonal-despeckle masks (1) refuse a 24-bit
                ' image.
                portPixelFormat = FilterPixelFormatSupport.FPF24BppRGB
            Case Drawing.Imaging.PixelFormat.Format1bppIndexed
                ' 1-bit indexed becomes 1 with no palette test, unlike the 8-bit branch below.
                portPixelFormat = FilterPixelFormatSupport.FPF1Bpp
            ' An 8bpp indexed image counts as gray only when HasGrayPalette256 accepts its
            ' palette. An 8bpp image with a colour palette stays FPFUnknown, and every filter
            ' reports it unsupported.
            Case Drawing.Imaging.PixelFormat.Format8bppIndexed
                ' HasGrayPalette256 is consulted only in this branch, so images of other formats
                ' never trigger a palette check. Example: an 8bpp image with a gray palette yields
                ' 4. ContrastFPF then gives 388 And 4 = 4, True, and GrayScaleFPF gives 384 And 4
                ' = 0, False.
                If GdPictureBitmapManager.HasGrayPalette256(ImageID) Then
                    portPixelFormat = FilterPixelFormatSupport.FPF8BppGray
                End If
        End Select
        ' The result is one flag or zero, never a combination, because each branch assigns a
        ' single member. The callee's And test therefore acts as a plain membership test.
        Return portPixelFormat

    End Function

    ''' <summary>
    ''' Tells whether the native library handles this filter for the given pixel format. PFF is
    ''' expected to be one flag from GDPICTUREFILTERS_GetFilterPixelFormat. The test is a bitwise
    ''' And, so for a combined value the answer is True when any one of its formats is in the mask.
    ''' Example: ContrastFPF is 4 Or 128 Or 256 = 388. For FPF1Bpp (1), 388 And 1 = 0, which gives
    ''' False. For FPF24BppRGB (128), 388 And 128 = 128, which gives True.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_HasNativePixelFormatSupport(filter As GdPictureFilter, PFF As FilterPixelFormatSupport) As Boolean
        ' The match is by value, so an alias lands on its base member's case: MEDIAN (76) reaches
        ' fMEDIAN and UNSHARPEN (81) reaches fUNSHARPMASK. No value appears in two cases, so at
        ' most one case matches, and it returns at once.
        Select Case filter
            ' NegativeFPF is 389, so every recognised format passes, including FPF1Bpp (389 And 1
            ' = 1).
            Case GdPictureFilter.fNEGATIVE : Return (NegativeFPF And PFF) <> 0
            Case GdPictureFilter.fISBLANK : Return (IsBlankFPF And PFF) <> 0
            ' fCONNECTION and fCONTOUR read different constants, so their formats can diverge even
            ' though both hold 388 now.
            Case GdPictureFilter.fCONNECTION : Return (ConnectedContourFPF And PFF) <> 0
            Case GdPictureFilter.fNEARESTCOLORBW : Return (NearestColorBWFPF And PFF) <> 0
            Case GdPictureFilter.fCONTRAST : Return (ContrastFPF And PFF) <> 0
            Case GdPictureFilter.fGAMMA : Return (GammaFPF And PFF) <> 0
            Case GdPictureFilter.fSATURATION : Return (SaturateFPF And PFF) <> 0
            Case GdPictureFilter.fBRIGHTNESS : Return (BrightnessFPF And PFF) <> 0
            Case GdPictureFilter.fEDGE : Return (EdgeEnhanceFPF And PFF) <> 0
            ' The Black cases pass bitonal input (389 And 1 = 1), while fDILATE and fERODE just
            ' below refuse it (388 And 1 = 0). For gray, 24-bit and 32-bit images the four cases
            ' answer alike.
            Case GdPictureFilter.fERODEBLACK : Return (ErodeBlackFPF And PFF) <> 0
            Case GdPictureFilter.fDILATEBLACK : Return (DilateBlackFPF And PFF) <> 0
            Case GdPictureFilter.fDILATE : Return (DilateFPF And PFF) <> 0
            Case GdPictureFilter.fERODE : Return (ErodeFPF And PFF) <> 0
            Case GdPictureFilter.fADDNOISE : Return (AddNoiseFPF And PFF) <> 0
            Case GdPictureFilter.fMEDIAN : Return (MedianFPF And PFF) <> 0
            Case GdPictureFilter.fUNSHARPMASK : Return (UnsharpMaskFPF And PFF) <> 0
            Case GdPictureFilter.fGAUSSIAN : Return (GaussianFPF And PFF) <> 0
            Case GdPictureFilter.fMAX : Return (MaxFPF And PFF) <> 0
            Case GdPictureFilter.fMIN : Return (MinFPF And PFF) <> 0
            ' Stucki, Burke and Floyd-Steinberg all read 388 masks: gray gives 388 And 4 = 4,
            ' True, and bitonal gives 388 And 1 = 0, False.
            Case GdPictureFilter.fSTUCKIBW : Return (StuckiBWFPF And PFF) <> 0
            Case GdPictureFilter.fBURKEBW : Return (BurkeBWFPF And PFF) <> 0
            Case GdPictureFilter.fFLOYDSTEINBERGBW : Return (FloydBWFPF And PFF) <> 0
            Case GdPictureFilter.fDIFFUSE : Return (DiffuseFPF And PFF) <> 0

            ' A gray image gets 384 And 4 = 0 here, so fCOUNTCOLOR is reported unsupported for it.
            Case GdPictureFilter.fCOUNTCOLOR : Return (CountColorFPF And PFF) <> 0
            ' A 24-bit image gives 256 And 128 = 0, False, so only images mapped to FPF32BppARGB
            ' get True.
            Case GdPictureFilter.fTransparencyColor : Return (TransparencyColorFPF And PFF) <> 0
            Case GdPictureFilter.fTransparencyColorChromaKey : Return (TransparencyColorChromakeyFPF And PFF) <> 0
            Case GdPictureFilter.fSWAPCOLOR : Return (SwapColorFPF And PFF) <> 0
            ' Colorize passes gray (388 And 4 = 4), while fADJUSTRGB below does not (384 And 4 =
            ' 0).
            Case GdPictureFilter.fCOLORIZE : Return (ColorizeFPF And PFF) <> 0
            Case GdPictureFilter.fSOFTEN : Return (SoftenFPF And PFF) <> 0
            Case GdPictureFilter.fEMBOSS : Return (EmbossFPF And PFF) <> 0
            Case GdPictureFilter.fENGRAVE : Return (EngraveFPF And PFF) <> 0
            Case GdPictureFilter.fEMBOSSMORE : Return (EmbossMoreFPF And PFF) <> 0
            Case GdPictureFilter.fENGRAVEMORE : Return (EngraveMoreFPF And PFF) <> 0
            Case GdPictureFilter.fADJUSTRGB : Return (AdjustRGBFPF And PFF) <> 0
            Case GdPictureFilter.fCONTOUR : Return (ContourFPF And PFF) <> 0
            ' fRELIEF reads 384, while the emboss and engrave cases just above read 388, so gray
            ' input separates them.
            Case GdPictureFilter.fRELIEF : Return (ReliefFPF And PFF) <> 0
            Case GdPictureFilter.fSMOOTH : Return (SmoothFPF And PFF) <> 0
            Case GdPictureFilter.fBLUR : Return (BlurFPF And PFF) <> 0
            Case GdPictureFilter.fSUBTRACTBGK : Return (SubtractBGKFPF And PFF) <> 0
            Case GdPictureFilter.fISNEGATIVE : Return (IsNegativeFPF And PFF) <> 0
            Case GdPictureFilter.fAVERAGECOLOR : Return (AverageColorFPF And PFF) <> 0
            Case GdPictureFilter.fTRANSPARENCYTOBLUE : Return (TransparencyToBlueFPF And PFF) <> 0
            Case GdPictureFilter.fDESPECKLE : Return (DespeckleFPF And PFF) <> 0
            ' For a gray image the result is 1 And 4 = 0. fDESPECKLE and fDESPECKLEMORE around it
            ' pass gray (388 And 4 = 4) and refuse bitonal, so for gray and bitonal images the two
            ' pairs give opposite answers.
            Case GdPictureFilter.fBITONALDESPECKLE : Return (BitonalDespeckleFPF And PFF) <> 0
            Case GdPictureFilter.fBITONALDESPECKLEMORE : Return (BitonalDespeckleMoreFPF And PFF) <> 0
            Case GdPictureFilter.fDESPECKLEMORE : Return (DespeckleMoreFPF And PFF) <> 0
            Case GdPictureFilter.fRedEyesCorrection : Return (RedEyesCorrectionFPF And PFF) <> 0
            Case GdPictureFilter.fSCANLINE : Return (ScanlineFPF And PFF) <> 0
            Case GdPictureFilter.fORDEREDDITHERBW : Return (OrderedDitherBWFPF And PFF) <> 0
            ' fEQUALIZEINTENSITY reads EqualizeIntensityFPF (384), so gray input gets False.
            Case GdPictureFilter.fEQUALIZEINTENSITY : Return (EqualizeIntensityFPF And PFF) <> 0
            Case GdPictureFilter.fRedComponentsScale : Return (RedComponentScaleFPF And PFF) <> 0
            Case GdPictureFilter.fRedComponentsRemove : Return (RedComponentRemoveFPF And PFF) <> 0
            ' All nine channel cases read 384 masks: True for 24-bit and 32-bit images, False for
            ' gray and bitonal ones.
            Case GdPictureFilter.fRedComponents : Return (RedComponentFPF And PFF) <> 0
            Case GdPictureFilter.fGreenComponents : Return (GreenComponentFPF And PFF) <> 0
            Case GdPictureFilter.fBlueComponents : Return (BlueComponentFPF And PFF) <> 0
            Case GdPictureFilter.fBlueComponentsRemove : Return (BlueComponentRemoveFPF And PFF) <> 0
            Case GdPictureFilter.fGreenComponentsRemove : Return (GreenComponentRemoveFPF And PFF) <> 0
            Case GdPictureFilter.fGreenComponentsScale : Return (GreenComponentScaleFPF And PFF) <> 0
            Case GdPictureFilter.fBlueComponentsScale : Return (BlueComponentScaleFPF And PFF) <> 0
            Case GdPictureFilter.fSWAPBANK : Return (SwapBankFPF And PFF) <> 0
            Case GdPictureFilter.fTRANSPARENCY : Return (TransparencyFPF And PFF) <> 0
            ' BCSGFPF (384) is narrower than the separate brightness, contrast, saturation and
            ' gamma masks (388). An 8-bit gray image passes each of those (388 And 4 = 4) but not
            ' this one (384 And 4 = 0).
            Case GdPictureFilter.fBCSG : Return (BCSGFPF And PFF) <> 0
            ' For an image already mapped to FPF8BppGray, 384 And 4 = 0 gives False.
            Case GdPictureFilter.fGRAYSCALE : Return (GrayScaleFPF And PFF) <> 0
            Case GdPictureFilter.fSTRETCH : Return (StretchHistogramFPF And PFF) <> 0
            ' fSHARPEN, SHARPEN and FilterSharpenMore all arrive here. 24-bit and 32-bit images
            ' pass, gray and bitonal images do not.
            Case GdPictureFilter.fSHARPEN : Return (SharpenFPF And PFF) <> 0
            ' FormDropOutFPF is 389, so every recognised format passes.
            Case GdPictureFilter.fFormDropOut : Return (FormDropOutFPF And PFF) <> 0
        End Select
        ' Filters with no case, such as fPIXELIZE, fAQUA, fHWAVES, fTWIRL or fREMOVELINES, always
        ' report no native support, whatever the format.
        Return False
    End Function

    ''' <summary>
    ''' Answers without regard to pixel format. The list names the same filters that have a case in
    ''' GDPICTUREFILTERS_HasNativePixelFormatSupport. A filter added to the library needs an entry
    ''' here, a case there and a mask constant above. Or is used rather than OrElse, so every
    ''' comparison is evaluated; the result is the same either way.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_HasLibFilterSupport(filter As GdPictureFilter) As Boolean
        ' True means only that the filter is on this list, not that the current image format is
        ' handled. fTRANSPARENCY is listed, yet
        ' GDPICTUREFILTERS_HasNativePixelFormatSupport(fTRANSPARENCY, FPF24BppRGB) is 256 And 128
        ' = 0, False. Aliases match by value, so BCSG (75) gives True just as fBCSG does.
        Return filter = GdPictureFilter.fNEGATIVE Or
               filter = GdPictureFilter.fCONNECTION Or
               filter = GdPictureFilter.fGAMMA Or
               filter = GdPictureFilter.fBRIGHTNESS Or filter = GdPictureFilter.fBLUR Or
               filter = GdPictureFilter.fSUBTRACTBGK Or filter = GdPictureFilter.fISNEGATIVE Or
               filter = GdPictureFilter.fAVERAGECOLOR Or
               filter = GdPictureFilter.fTRANSPARENCYTOBLUE Or filter = GdPictureFilter.fDESPECKLE Or
               filter = GdPictureFilter.fDESPECKLEMORE Or filter = GdPictureFilter.fBITONALDESPECKLE Or
               filter = GdPictureFilter.fBITONALDESPECKLEMORE Or filter = GdPictureFilter.fRedEyesCorrection Or
               filter = GdPictureFilter.fSCANLINE Or filter = GdPictureFilter.fORDEREDDITHERBW Or
               filter = GdPictureFilter.fEQUALIZEINTENSITY Or
               filter = GdPictureFilter.fRedComponentsScale Or filter = GdPictureFilter.fRedComponentsRemove Or
               filter = GdPictureFilter.fRedComponents Or
               filter = GdPictureFilter.fGreenComponents Or filter = GdPictureFilter.fBlueComponents Or
               filter = GdPictureFilter.fBlueComponentsRemove Or
               filter = GdPictureFilter.fBlueComponentsScale Or
               filter = GdPictureFilter.fGreenComponentsRemove Or filter = GdPictureFilter.fGreenComponentsScale Or
               filter = GdPictureFilter.fTRANSPARENCY Or filter = GdPictureFilter.fSWAPBANK Or
               filter = GdPictureFilter.fEDGE Or filter = GdPictureFilter.fERODEBLACK Or
               filter = GdPictureFilter.fDILATEBLACK Or
               filter = GdPictureFilter.fERODE Or filter = GdPictureFilter.fDILATE Or filter = GdPictureFilter.fADDNOISE Or
               filter = GdPictureFilter.fMEDIAN Or
               filter = GdPictureFilter.fUNSHARPMASK Or filter = GdPictureFilter.fGAUSSIAN Or
               filter = GdPictureFilter.fMIN Or
               filter = GdPictureFilter.fMAX Or filter = GdPictureFilter.fSTUCKIBW Or filter = GdPictureFilter.fBURKEBW Or
               filter = GdPictureFilter.fFLOYDSTEINBERGBW Or
               filter = GdPictureFilter.fDIFFUSE Or filter = GdPictureFilter.fCOUNTCOLOR Or
               filter = GdPictureFilter.fTransparencyColor Or filter = GdPictureFilter.fTransparencyColorChromaKey Or
               filter = GdPictureFilter.fSWAPCOLOR Or filter = GdPictureFilter.fCOLORIZE Or
               filter = GdPictureFilter.fSOFTEN Or filter = GdPictureFilter.fEMBOSS Or
               filter = GdPictureFilter.fENGRAVE Or filter = GdPictureFilter.fEMBOSSMORE Or
               filter = GdPictureFilter.fENGRAVEMORE Or
               filter = GdPictureFilter.fADJUSTRGB Or filter = GdPictureFilter.fCONTOUR Or
               filter = GdPictureFilter.fNEARESTCOLORBW Or filter = GdPictureFilter.fRELIEF Or
               filter = GdPictureFilter.fSHARPEN Or filter = GdPictureFilter.fSMOOTH Or
               filter = GdPictureFilter.fSATURATION Or filter = GdPictureFilter.fCONTRAST Or
               filter = GdPictureFilter.fGRAYSCALE Or
               filter = GdPictureFilter.fSTRETCH Or filter = GdPictureFilter.fBCSG Or filter = GdPictureFilter.fISBLANK Or filter = GdPictureFilter.fFormDropOut
    End Function

#End Region

#Region "Images Filters"

#Region "Private Area"


    ''' <summary>
    ''' IntPtr.Size is 4 in a 32-bit process and 8 in a 64-bit one, and any value other than 4
    ''' selects the 64-bit file. The name returned must be the file named by the matching Declare
    ''' statements. EnableGdFILTERS loads this file and then retries a call that goes through those
    ''' declarations.
    ''' </summary>
    Private Function GetPluginFile() As String
        ' IntPtr.Size is read on each call, the same test every wrapper makes. The file named in
        ' messages and loads is therefore the one those wrappers bind to in this process.
        If (IntPtr.Size = 4) Then Return FILTERSDLL32 Else Return FILTERSDLL64
    End Function


    ''' <summary>
    ''' Each entry point has a 32-bit and a 64-bit Declare, and the Alias gives the export name both
    ''' files share. A Declare is bound on its first call, not when the module loads. As long as
    ''' callers go through the wrappers, the library for the other bitness is therefore never looked
    ''' up. BordersDetection takes ImgStride before BitDepth, while most other image routines take
    ''' BitDepth before ImgStride. Both are Int32, so a swapped argument compiles and reaches the
    ''' native side unnoticed.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_BordersDetection32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_BordersDetection" (ByVal Data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal ImgStride As Int32, ByVal BitDepth As Int32, ByVal Color As Int32, ByVal ColorDist As Int32, ByVal UncheckedLines As Int32, ByVal Confidence As Single, ByRef CropLeft As Int32, ByRef CropTop As Int32, ByRef CropRight As Int32, ByRef CropBottom As Int32) As Int32
    ''' <summary>
    ''' Apart from the method name and the Lib string, this line matches the 32-bit one. IntPtr is 4
    ''' bytes wide in a 32-bit process and 8 in a 64-bit one, while Int32 and Single keep their
    ''' widths and each ByRef Int32 becomes a pointer to a 4-byte integer. One parameter list thus
    ''' serves both files, and any change to it must be made on both lines.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_BordersDetection64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_BordersDetection" (ByVal Data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal ImgStride As Int32, ByVal BitDepth As Int32, ByVal Color As Int32, ByVal ColorDist As Int32, ByVal UncheckedLines As Int32, ByVal Confidence As Single, ByRef CropLeft As Int32, ByRef CropTop As Int32, ByRef CropRight As Int32, ByRef CropBottom As Int32) As Int32
    ''' <summary>
    ''' This is the plain shape many routines here share: pixel pointer, width, height, BitDepth,
    ''' ImgStride, then the ROI as left, top, width and height. Negative passes no tuning value.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_Negative32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Negative" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Negative64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Negative" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' The Factor shape adds one Int32 straight after the pointer and otherwise keeps the plain
    ''' order. Saturate, Contrast, Gamma, AddNoise, Maximum, Minimum, Median, Gaussian and several
    ''' routines below follow it.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_Saturate32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Saturate" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Saturate64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Saturate" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Contrast32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Contrast" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Contrast64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Contrast" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Gamma32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Gamma" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Gamma64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Gamma" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' FlipY receives no width and no bit depth. The native side sees only the height and the
    ''' stride, so the stride is the sole measure of one row's length in bytes.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_FlipY32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_FlipY" (ByVal data As IntPtr, ByVal ImgHeight As Int32, ByVal ImgStride As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_FlipY64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_FlipY" (ByVal data As IntPtr, ByVal ImgHeight As Int32, ByVal ImgStride As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_AddNoise32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_AddNoise" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_AddNoise64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_AddNoise" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' The four ByRef Double outputs come after the ROI. Each is passed as a pointer to an 8-byte
    ''' double that the native routine can write.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_GetPixelIntents32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_GetPixelIntents" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32, ByRef color As Double, ByRef gray As Double, ByRef black As Double, ByRef white As Double) As Int32
    Private Declare Function GDPICTUREFILTERS_GetPixelIntents64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_GetPixelIntents" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32, ByRef color As Double, ByRef gray As Double, ByRef black As Double, ByRef white As Double) As Int32
    ''' <summary>
    ''' Maximum and Minimum have the same parameter list as BinaryMax and BinaryMin further down.
    ''' They differ only in the export they bind to, so a mixed-up name compiles.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_Maximum32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Maximum" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Maximum64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Maximum" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Minimum32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Minimum" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Minimum64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Minimum" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Median32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Median" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Median64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Median" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' UnsharpMask is the one Factor routine with three tuning values, and the middle one is a
    ''' Double between two Int32s. Declare passes by position, so this order must match the export
    ''' exactly.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_UnsharpMask32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_UnsharpMask" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal Factor2 As Double, ByVal Factor3 As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_UnsharpMask64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_UnsharpMask" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal Factor2 As Double, ByVal Factor3 As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Gaussian32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Gaussian" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Gaussian64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Gaussian" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' StuckiBW, BurkeBW, FloydSteinbergBW and Diffuse below share the Factor shape exactly.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_StuckiBW32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_StuckiBW" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_StuckiBW64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_StuckiBW" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BurkeBW32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_BurkeBW" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BurkeBW64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_BurkeBW" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_FloydSteinbergBW32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_FloydSteinbergBW" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_FloydSteinbergBW64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_FloydSteinbergBW" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Diffuse32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Diffuse" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Diffuse64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Diffuse" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' CountColor and AverageColor return a Double rather than the Int32 the other routines return.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_CountColor32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_CountColor" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Double
    ''' <summary>
    ''' A Double result comes back in a floating-point register rather than the integer register
    ''' used for an Int32. The As Double on both declarations must therefore match the export; As
    ''' Int32 would read an unrelated value.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_CountColor64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_CountColor" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Double
    Private Declare Function GDPICTUREFILTERS_TransparencyColor32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_TransparencyColor" (ByVal data As IntPtr, ByVal Color As Int32, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_TransparencyColor64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_TransparencyColor" (ByVal data As IntPtr, ByVal Color As Int32, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' Three Int32 parameters in a row (component, nMinkeyval, Threshold). A transposition compiles
    ''' silently.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_TransparencyChromaKey32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_TransparencyChromaKey" (ByVal data As IntPtr, ByVal component As Int32, ByVal nMinkeyval As Int32, ByVal Threshold As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_TransparencyChromaKey64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_TransparencyChromaKey" (ByVal data As IntPtr, ByVal component As Int32, ByVal nMinkeyval As Int32, ByVal Threshold As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_SwapColor32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_SwapColor" (ByVal data As IntPtr, ByVal SourceColor As Int32, ByVal DistColor As Int32, ByVal Threshold As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_SwapColor64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_SwapColor" (ByVal data As IntPtr, ByVal SourceColor As Int32, ByVal DistColor As Int32, ByVal Threshold As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' Declare passes arguments by position and type. Declaring any of Hue, Saturation or
    ''' Luminosity with a narrower type would therefore move every later argument on the native
    ''' side.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_Colorize32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Colorize" (ByVal data As IntPtr, ByVal Hue As Double, ByVal Saturation As Double, ByVal Luminosity As Double, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Colorize64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Colorize" (ByVal data As IntPtr, ByVal Hue As Double, ByVal Saturation As Double, ByVal Luminosity As Double, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Soften32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Soften" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Soften64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Soften" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Emboss32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Emboss" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Emboss64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Emboss" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Engrave32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Engrave" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Engrave64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Engrave" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_EmbossMore32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_EmbossMore" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_EmbossMore64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_EmbossMore" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_EngraveMore32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_EngraveMore" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_EngraveMore64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_EngraveMore" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_AdjustRGB32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_AdjustRGB" (ByVal data As IntPtr, ByVal RedAdjust As Int32, ByVal GreenAdjust As Int32, ByVal BlueAdjust As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_AdjustRGB64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_AdjustRGB" (ByVal data As IntPtr, ByVal RedAdjust As Int32, ByVal GreenAdjust As Int32, ByVal BlueAdjust As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_SubtractBGK32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_SubtractBGK" (ByVal data As IntPtr, ByVal RollingBallSize As Int32, ByVal LightBackGround As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_SubtractBGK64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_SubtractBGK" (ByVal data As IntPtr, ByVal RollingBallSize As Int32, ByVal LightBackGround As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Contour32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Contour" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Contour64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Contour" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_NearestColorBW32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_NearestColorBW" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_NearestColorBW64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_NearestColorBW" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' Only the Scale routines take a Factor. The Remove routines and the plain channel routines
    ''' below take none, so the three operations for one channel do not share a signature.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_RedComponentScale32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_RedComponentScale" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_RedComponentScale64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_RedComponentScale" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_RedComponentRemove32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_RedComponentRemove" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_RedComponentRemove64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_RedComponentRemove" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_RedComponent32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_RedComponent" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_RedComponent64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_RedComponent" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BlueComponent32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_BlueComponent" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BlueComponent64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_BlueComponent" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_GreenComponent32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_GreenComponent" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_GreenComponent64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_GreenComponent" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BlueComponentRemove32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_BlueComponentRemove" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BlueComponentRemove64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_BlueComponentRemove" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_GreenComponentRemove32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_GreenComponentRemove" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_GreenComponentRemove64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_GreenComponentRemove" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_GreenComponentScale32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_GreenComponentScale" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_GreenComponentScale64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_GreenComponentScale" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BlueComponentScale32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_BlueComponentScale" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BlueComponentScale64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_BlueComponentScale" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Transparency32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Transparency" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Transparency64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Transparency" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' Modo sits where Factor sits in the Factor shape. Both are Int32, so the binary layout is the
    ''' same.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_SwapBank32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_SwapBank" (ByVal data As IntPtr, ByVal Modo As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_SwapBank64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_SwapBank" (ByVal data As IntPtr, ByVal Modo As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' The Alias must match the export name character for character, including the EdgeEnahnce
    ''' spelling. Changing it here alone would make the first call fail with
    ''' EntryPointNotFoundException.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_EdgeEnahnce32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_EdgeEnahnce" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_EdgeEnahnce64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_EdgeEnahnce" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BinaryMax32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_BinaryMax" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BinaryMax64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_BinaryMax" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BinaryMin32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_BinaryMin" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BinaryMin64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_BinaryMin" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Brightness32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Brightness" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Brightness64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Brightness" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' GrayScale takes one buffer pointer and an ROI. The GrayScaleImg exports further down take
    ''' separate source and destination buffers and no ROI.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_GrayScale32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_GrayScale" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_GrayScale64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_GrayScale" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_StretchHistogram32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_StretchHistogram" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_StretchHistogram64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_StretchHistogram" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' Blur, like Smooth, Relief and Erode below, takes no Factor; only geometry and ROI reach the
    ''' native side.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_Blur32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Blur" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Blur64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Blur" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' LineRemoval passes eight setting values before the image geometry and the ROI. All of them
    ''' are Int32, so their order is the only thing that tells them apart.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_LineRemoval32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_LineRemoval" (ByVal data As IntPtr, ByVal bAuto As Int32, ByVal MaxLineGap As Int32, ByVal MaxLineThickness As Int32, ByVal MinLineLength As Int32, ByVal MaxInterception As Int32, ByVal MaxInterceptionPercent As Int32, ByVal Tolerance As Int32, ByVal ReConnectBrokenCharacters As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_LineRemoval64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_LineRemoval" (ByVal data As IntPtr, ByVal bAuto As Int32, ByVal MaxLineGap As Int32, ByVal MaxLineThickness As Int32, ByVal MinLineLength As Int32, ByVal MaxInterception As Int32, ByVal MaxInterceptionPercent As Int32, ByVal Tolerance As Int32, ByVal ReConnectBrokenCharacters As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' IsNegativeDocument gives its answer only through the Int32 return value; no output parameter
    ''' is declared.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_IsNegativeDocument32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_IsNegativeDocument" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_IsNegativeDocument64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_IsNegativeDocument" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_AverageColor32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_AverageColor" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Double
    Private Declare Function GDPICTUREFILTERS_AverageColor64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_AverageColor" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Double
    ''' <summary>
    ''' The CMYK channel routines take four separate source planes, each paired with its own stride,
    ''' plus Dest with DestStride. Planes with different row padding can therefore be passed side by
    ''' side.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_CMYKChannels2BGR_832 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_CMYKChannels2BGR_8" (ByVal Dest As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal DestStride As Int32, ByVal SrcC As IntPtr, ByVal SrcCStride As Int32, ByVal SrcM As IntPtr, ByVal SrcMStride As Int32, ByVal SrcY As IntPtr, ByVal SrcYStride As Int32, ByVal SrcK As IntPtr, ByVal SrcKStride As Int32) As Int32
    ''' <summary>
    ''' Five pointers are passed, each pointer-sized in its process, while the five strides and the
    ''' two dimensions stay Int32.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_CMYKChannels2BGR_864 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_CMYKChannels2BGR_8" (ByVal Dest As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal DestStride As Int32, ByVal SrcC As IntPtr, ByVal SrcCStride As Int32, ByVal SrcM As IntPtr, ByVal SrcMStride As Int32, ByVal SrcY As IntPtr, ByVal SrcYStride As Int32, ByVal SrcK As IntPtr, ByVal SrcKStride As Int32) As Int32
    ''' <summary>
    ''' The _1 variant takes one extra Int32, reserved, after the K plane.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_CMYKChannels2BGR_132 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_CMYKChannels2BGR_1" (ByVal Dest As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal DestStride As Int32, ByVal SrcC As IntPtr, ByVal SrcCStride As Int32, ByVal SrcM As IntPtr, ByVal SrcMStride As Int32, ByVal SrcY As IntPtr, ByVal SrcYStride As Int32, ByVal SrcK As IntPtr, ByVal SrcKStride As Int32, ByVal reserved As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_CMYKChannels2BGR_164 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_CMYKChannels2BGR_1" (ByVal Dest As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal DestStride As Int32, ByVal SrcC As IntPtr, ByVal SrcCStride As Int32, ByVal SrcM As IntPtr, ByVal SrcMStride As Int32, ByVal SrcY As IntPtr, ByVal SrcYStride As Int32, ByVal SrcK As IntPtr, ByVal SrcKStride As Int32, ByVal reserved As Int32) As Int32
    ''' <summary>
    ''' Declared as a Sub, so the converted colour comes back only through the three ByRef Byte
    ''' parameters, one pixel per call.
    ''' </summary>
    Private Declare Sub GDPICTUREFILTERS_CMYKToRGB32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_CMYKToRGB" (ByVal c As Byte, ByVal m As Byte, ByVal y As Byte, ByVal k As Byte, ByRef r As Byte, ByRef g As Byte, ByRef b As Byte)
    ''' <summary>
    ''' A Declare Sub exposes no return value. r, g and b each travel as a pointer to one byte that
    ''' the native side fills.
    ''' </summary>
    Private Declare Sub GDPICTUREFILTERS_CMYKToRGB64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_CMYKToRGB" (ByVal c As Byte, ByVal m As Byte, ByVal y As Byte, ByVal k As Byte, ByRef r As Byte, ByRef g As Byte, ByRef b As Byte)
    Private Declare Function GDPICTUREFILTERS_TransparencyToBlue32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_TransparencyToBlue" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_TransparencyToBlue64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_TransparencyToBlue" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' Despeckle and DespeckleMore take no FixText. The bitonal pair below adds it as an Int32
    ''' straight after the pointer.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_Despeckle32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Despeckle" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Despeckle64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Despeckle" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_DespeckleMore32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_DespeckleMore" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_DespeckleMore64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_DespeckleMore" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BitonalDespeckle32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_BitonalDespeckle" (ByVal data As IntPtr, ByVal FixText As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BitonalDespeckle64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_BitonalDespeckle" (ByVal data As IntPtr, ByVal FixText As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BitonalDespeckleMore32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_BitonalDespeckleMore" (ByVal data As IntPtr, ByVal FixText As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_BitonalDespeckleMore64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_BitonalDespeckleMore" (ByVal data As IntPtr, ByVal FixText As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_RedEyesCorrection32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_RedEyesCorrection" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_RedEyesCorrection64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_RedEyesCorrection" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Scanline32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Scanline" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Scanline64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Scanline" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_OrderedDitherBW32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_OrderedDitherBW" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_OrderedDitherBW64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_OrderedDitherBW" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' No code in this module links a declaration to a GdPictureFilter member. Callers make that
    ''' pairing, and the format check knows only enum values.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_HistogramEqualize32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_HistogramEqualize" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_HistogramEqualize64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_HistogramEqualize" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Erode32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Erode" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Erode64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Erode" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Dilate32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Dilate" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Dilate64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Dilate" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Relief32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Relief" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Relief64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Relief" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Smooth32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Smooth" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Smooth64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Smooth" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' Sharpen takes a Factor, while Smooth above does not.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_Sharpen32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Sharpen" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Sharpen64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Sharpen" (ByVal data As IntPtr, ByVal Factor As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' ConnectedContour takes no Factor, while Contour above takes one.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_ConnectedContour32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_ConnectedContour" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_ConnectedContour64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_ConnectedContour" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32, ByVal ROILeft As Int32, ByVal ROITop As Int32, ByVal ROIWidth As Int32, ByVal ROIHeight As Int32) As Int32
    ''' <summary>
    ''' Takes no arguments. Through its wrapper, EnableGdFILTERS uses it as the probe that both
    ''' binds and checks the library.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_GetVersion32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_GetVersion" () As Int32
    Private Declare Function GDPICTUREFILTERS_GetVersion64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_GetVersion" () As Int32
    ''' <summary>
    ''' The threshold routines read from srcData and write to a separate dstData with its own
    ''' stride. No destination bit depth is passed, so the destination layout is decided on the
    ''' native side, and the caller must size dstData for it. Threshold takes the level T as a Byte,
    ''' from 0 to 255.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_Threshold32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Threshold" (ByVal srcData As IntPtr, ByVal srcBitDepth As Int32, ByVal srcImgStride As Int32, ByVal dstData As IntPtr, ByVal dstImgStride As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal T As Byte) As Int32
    ''' <summary>
    ''' T is the last argument and the only Byte. The 64-bit call receives the same eight values,
    ''' with only the two pointers widened.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_Threshold64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Threshold" (ByVal srcData As IntPtr, ByVal srcBitDepth As Int32, ByVal srcImgStride As Int32, ByVal dstData As IntPtr, ByVal dstImgStride As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal T As Byte) As Int32
    Private Declare Function GDPICTUREFILTERS_ThresholdFast32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_ThresholdFast" (ByVal srcData As IntPtr, ByVal srcBitDepth As Int32, ByVal srcImgStride As Int32, ByVal dstData As IntPtr, ByVal dstImgStride As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_ThresholdFast64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_ThresholdFast" (ByVal srcData As IntPtr, ByVal srcBitDepth As Int32, ByVal srcImgStride As Int32, ByVal dstData As IntPtr, ByVal dstImgStride As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32) As Int32
    ''' <summary>
    ''' ThresholdAT adds an Int32 smooth and a Double scorefract after the shared source and
    ''' destination geometry.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_ThresholdAT32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_ThresholdAT" (ByVal srcData As IntPtr, ByVal srcBitDepth As Int32, ByVal srcImgStride As Int32, ByVal dstData As IntPtr, ByVal dstImgStride As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal smooth As Int32, ByVal scorefract As Double) As Int32
    Private Declare Function GDPICTUREFILTERS_ThresholdAT64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_ThresholdAT" (ByVal srcData As IntPtr, ByVal srcBitDepth As Int32, ByVal srcImgStride As Int32, ByVal dstData As IntPtr, ByVal dstImgStride As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal smooth As Int32, ByVal scorefract As Double) As Int32
    ''' <summary>
    ''' ThresholdOtsu has the same seven parameters as ThresholdFast, so only the export name tells
    ''' them apart.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_ThresholdOtsu32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_ThresholdOtsu" (ByVal srcData As IntPtr, ByVal srcBitDepth As Int32, ByVal srcImgStride As Int32, ByVal dstData As IntPtr, ByVal dstImgStride As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_ThresholdOtsu64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_ThresholdOtsu" (ByVal srcData As IntPtr, ByVal srcBitDepth As Int32, ByVal srcImgStride As Int32, ByVal dstData As IntPtr, ByVal dstImgStride As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32) As Int32
    ''' <summary>
    ''' The three GrayScaleImg variants share one signature. Using the wrong one compiles without
    ''' complaint, since they differ only in the export they bind to.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_GrayScaleImgLum32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_GrayScaleImgLum" (ByVal srcData As IntPtr, ByVal srcBitDepth As Int32, ByVal srcImgStride As Int32, ByVal dstData As IntPtr, ByVal dstImgStride As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_GrayScaleImgLum64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_GrayScaleImgLum" (ByVal srcData As IntPtr, ByVal srcBitDepth As Int32, ByVal srcImgStride As Int32, ByVal dstData As IntPtr, ByVal dstImgStride As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_GrayScaleImg32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_GrayScaleImg" (ByVal srcData As IntPtr, ByVal srcBitDepth As Int32, ByVal srcImgStride As Int32, ByVal dstData As IntPtr, ByVal dstImgStride As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_GrayScaleImg64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_GrayScaleImg" (ByVal srcData As IntPtr, ByVal srcBitDepth As Int32, ByVal srcImgStride As Int32, ByVal dstData As IntPtr, ByVal dstImgStride As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_GrayScaleImgFast32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_GrayScaleImgFast" (ByVal srcData As IntPtr, ByVal srcBitDepth As Int32, ByVal srcImgStride As Int32, ByVal dstData As IntPtr, ByVal dstImgStride As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_GrayScaleImgFast64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_GrayScaleImgFast" (ByVal srcData As IntPtr, ByVal srcBitDepth As Int32, ByVal srcImgStride As Int32, ByVal dstData As IntPtr, ByVal dstImgStride As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32) As Int32
    ''' <summary>
    ''' GetSkewAngle takes no bit depth and returns the angle through the ByRef Double.
    ''' MaxAngleOfResearch and AngleStep are Doubles, and IsOptimistic is an Int32.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_GetSkewAngle32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_GetSkewAngle" (ByVal data As IntPtr, ByVal width As Int32, ByVal height As Int32, ByVal stride As Int32, ByRef Angle As Double, ByVal MaxAngleOfResearch As Double, ByVal AngleStep As Double, ByVal IsOptimistic As Int32) As Int32
    ''' <summary>
    ''' Angle is fifth, between the geometry and the search settings. Declare passes by position, so
    ''' this order must match the export.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_GetSkewAngle64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_GetSkewAngle" (ByVal data As IntPtr, ByVal width As Int32, ByVal height As Int32, ByVal stride As Int32, ByRef Angle As Double, ByVal MaxAngleOfResearch As Double, ByVal AngleStep As Double, ByVal IsOptimistic As Int32) As Int32
    ''' <summary>
    ''' RemoveBlob, RemoveHolePunch and FormDropOut take a bitmap handle instead of a pixel pointer
    ''' and geometry. The handle must stay valid for the duration of the call.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_RemoveBlob32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_RemoveBlob" (ByVal hBMP As IntPtr, ByVal MinBlobWidth As Int32, ByVal MinBlobHeight As Int32, ByVal MaxBlobWidth As Int32, ByVal MaxBlobHeight As Int32, ByVal Mode As Int32) As Int32
    ''' <summary>
    ''' Parameter names do not reach the native side; only position and type do. This sixth
    ''' parameter therefore lines up with Mode in the 32-bit declaration.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_RemoveBlob64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_RemoveBlob" (ByVal hBMP As IntPtr, ByVal MinBlobWidth As Int32, ByVal MinBlobHeight As Int32, ByVal MaxBlobWidth As Int32, ByVal MaxBlobHeight As Int32, ByVal ByValMode As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_RemoveHolePunch32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_RemoveHolePunch" (ByVal hBMP As IntPtr, ByVal Margin As Int32) As Int32
    ''' <summary>
    ''' RemoveHolePunch passes only a handle and one Int32, so the 32-bit and 64-bit calls differ
    ''' only in the handle's width.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_RemoveHolePunch64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_RemoveHolePunch" (ByVal hBMP As IntPtr, ByVal Margin As Int32) As Int32
    ''' <summary>
    ''' FormDropOut takes two handles, the image and the empty form, followed by an Int32 flag.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_FormDropOut32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_FormDropOut" (ByVal hBMP As IntPtr, ByVal hEmptyForm As IntPtr, ByVal UseGapCorrection As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_FormDropOut64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_FormDropOut" (ByVal hBMP As IntPtr, ByVal hEmptyForm As IntPtr, ByVal UseGapCorrection As Int32) As Int32
    ''' <summary>
    ''' Passes a bitmap handle together with a raw buffer described by width, height, bit depth and
    ''' stride, in that order, with BitDepth before ImgStride as in the filter routines.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_HBitmapBitsToImg32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_HBitmapBitsToImg" (ByVal hBMP As IntPtr, ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_HBitmapBitsToImg64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_HBitmapBitsToImg" (ByVal hBMP As IntPtr, ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32) As Int32
    ''' <summary>
    ''' IsBlank places T as Int32 and Confidence as Double before the geometry, and has no ROI.
    ''' BordersDetection passes its Confidence as Single instead. Each declaration must keep its own
    ''' float width, because a Single and a Double are passed differently.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_IsBlank32 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_IsBlank" (ByVal data As IntPtr, ByVal T As Int32, ByVal Confidence As Double, ByVal AccountForMargins As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_IsBlank64 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_IsBlank" (ByVal data As IntPtr, ByVal T As Int32, ByVal Confidence As Double, ByVal AccountForMargins As Int32, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal BitDepth As Int32, ByVal ImgStride As Int32) As Int32
    ''' <summary>
    ''' Quantize8 and Quantize4 take no source bit depth. ReservePalette and OutputPalette are raw
    ''' pointers, so the caller allocates both and keeps them alive for the duration of the call,
    ''' alongside the PaletteSize and ReserveSize counts.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_Quantize832 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Quantize8" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal ImgStride As Int32, ByVal Dest As IntPtr, ByVal DestStride As Int32, ByVal PaletteSize As Int32, ByVal ReserveSize As Int32, ByVal ReservePalette As IntPtr, ByVal OutputPalette As IntPtr, ByVal sampling As Int32) As Int32
    ''' <summary>
    ''' Dest has its own DestStride, so the output row length is independent of the source
    ''' ImgStride.
    ''' </summary>
    Private Declare Function GDPICTUREFILTERS_Quantize864 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Quantize8" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal ImgStride As Int32, ByVal Dest As IntPtr, ByVal DestStride As Int32, ByVal PaletteSize As Int32, ByVal ReserveSize As Int32, ByVal ReservePalette As IntPtr, ByVal OutputPalette As IntPtr, ByVal sampling As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Quantize432 Lib "GdPicture.NET.9.filters.dll" Alias "GDPICTUREFILTERS_Quantize4" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal ImgStride As Int32, ByVal Dest As IntPtr, ByVal DestStride As Int32, ByVal PaletteSize As Int32, ByVal ReserveSize As Int32, ByVal ReservePalette As IntPtr, ByVal OutputPalette As IntPtr, ByVal sampling As Int32) As Int32
    Private Declare Function GDPICTUREFILTERS_Quantize464 Lib "GdPicture.NET.9.filters.64.dll" Alias "GDPICTUREFILTERS_Quantize4" (ByVal data As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal ImgStride As Int32, ByVal Dest As IntPtr, ByVal DestStride As Int32, ByVal PaletteSize As Int32, ByVal ReserveSize As Int32, ByVal ReservePalette As IntPtr, ByVal OutputPalette As IntPtr, ByVal sampling As Int32) As Int32


    ''' <summary>
    ''' This flag is module-wide and never set back to False. It is read and written without a lock,
    ''' so two threads entering EnableGdFILTERS for the first time may both run the probe and, if
    ''' needed, the load.
    ''' </summary>
    Private GDFILTERS_ENABLED As Boolean = False

    ''' <summary>
    ''' Makes sure the native filters library for this process's bitness can be reached and reports
    ''' the version this module expects. Returns True once that holds; otherwise it throws
    ''' System.Exception with a message naming the file. The first call probes the library through
    ''' the Declare statements. If the probe throws for any reason, the call loads the file from the
    ''' assembly folder and probes again, exactly once. A successful check is remembered in
    ''' GDFILTERS_ENABLED, so later calls return at once without touching the native side.
    ''' </summary>
    Friend Function EnableGdFILTERS(Optional TryLoadLib As Boolean = True) As Boolean
        ' Set only on the version-mismatch branch and on the Catch branch that skips loading. It
        ' decides whether the Throw after End Try runs.
        Dim bHasErrors As Boolean = False
        ' Holds an Int32 version. Double represents every Int32 exactly, and the Short constant
        ' widens exactly, so the comparison below involves no rounding.
        Dim GDPictureFiltersVersion As Double
        ' Filled on the same two branches as bHasErrors. Both messages call GetPluginFile, so the
        ' text names the file for this process's bitness.
        Dim strError As String = ""
        ' After one successful check the module never probes again. A library replaced while the
        ' process runs is not noticed.
        If GDFILTERS_ENABLED = False Then
            ' The Try holds only the probe and the version test, and the Throw for a bad result
            ' sits after End Try, so this block's own Catch never swallows it. Example, 64-bit
            ' process, file not on the search path: the probe throws, and the Catch loads the
            ' 64-bit file from the assembly folder and calls EnableGdFILTERS(False). If that probe
            ' returns 205, the flag is set and True comes back. If it throws again, the nested
            ' frame throws the "Can not find" message.
            Try
                ' This is the first call into the native library, so a missing file, a missing
                ' export or a wrong-bitness file surfaces here as an interop exception. These are
                ' DllNotFoundException, EntryPointNotFoundException or BadImageFormatException,
                ' and all of them are caught below.
                GDPictureFiltersVersion = GDPICTUREFILTERS_GetVersion()
                ' The test is exact equality. A library reporting any number other than
                ' GDFILTERS_VERSION is rejected, higher or lower alike.
                If GDPictureFiltersVersion <> GDFILTERS_VERSION Then
                    ' A version mismatch is not an exception, so it never reaches the Catch. No
                    ' load from the assembly folder is tried, even when TryLoadLib is True.
                    bHasErrors = True
                    strError = "The version of " & GetPluginFile() & " is invalid. Please update the following dll to latest version: " & getModulePath(GetPluginFile())
                Else
                    ' Only a matching version sets the flag. On a mismatch it stays False, so
                    ' every later call runs the probe again and throws again.
                    GDFILTERS_ENABLED = True
                End If
            Catch
                ' The bare Catch treats every failure of the probe as a missing library. That
                ' includes a file built for the other bitness and a missing export. Each case gets
                ' the same answer: one explicit load from the assembly folder, then one retry.
                If TryLoadLib Then
                    ' The path joins getAssemblyPath() and the file name chosen by GetPluginFile
                    ' with a backslash, so the load names the copy beside this assembly
                    ' explicitly.
                    Dim strTemp As String = getAssemblyPath() & "\" & GetPluginFile()
                    ' The result of LoadLibrary is not checked here. The retry below decides
                    ' success, because it repeats the same version probe.
                    LoadLibrary(strTemp)
                    ' Passing False makes the nested call skip the load branch, so the recursion
                    ' is at most one level deep. The nested call's result, or its exception, is
                    ' returned as is, and the error handling below is not reached in this frame.
                    Return EnableGdFILTERS(False)
                End If
                ' This is reached only when loading was not tried, that is, when TryLoadLib is
                ' False. That happens in the nested retry or when a caller opted out of loading.
                bHasErrors = True
                ' getAssemblyPath() is the same folder the load branch used, so in the nested
                ' retry the message names the place the file was just looked for.
                strError = "Can not find " & GetPluginFile() & ". Please, copy last version of this dll into your application directory at: " & getAssemblyPath()
            End Try
            ' The exception type is always the base System.Exception. Callers therefore cannot
            ' tell a missing library from a version mismatch by type; only the message differs.
            If bHasErrors Then Throw New System.Exception(strError)
        End If
        ' When reached, this is always True. The already-enabled path and the matching-version
        ' path both leave the flag True, every failure throws, and the load branch returns the
        ' nested call's result, which follows the same rule. Callers therefore need not test for
        ' False.
        Return GDFILTERS_ENABLED
    End Function

    ''' <summary>
    ''' Each wrapper picks the 32- or 64-bit declaration from IntPtr.Size on every call and returns
    ''' the native result unchanged. None of them checks the status, calls EnableGdFILTERS, or
    ''' validates sizes and pointers. Callers are expected to have run EnableGdFILTERS first.
    ''' Without it, a missing library shows up as a raw interop exception from the first wrapper
    ''' call, with no load from the assembly folder and no version check. The four Crop values are
    ''' forwarded ByRef, so the native results land in the caller's variables.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_BordersDetection(Data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, ImgStride As Int32, BitDepth As Int32, Color As Int32, ColorDist As Int32, UncheckedLines As Int32, Confidence As Single, ByRef CropLeft As Int32, ByRef CropTop As Int32, ByRef CropRight As Int32, ByRef CropBottom As Int32) As Int32
        ' Confidence is a Single here as in the declarations, so a Double held by a caller is
        ' narrowed before it arrives; nothing is converted inside.
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_BordersDetection32(Data, ImgWidth, ImgHeight, ImgStride, BitDepth, Color, ColorDist, UncheckedLines, Confidence, CropLeft, CropTop, CropRight, CropBottom)
        Else
            Return GDPICTUREFILTERS_BordersDetection64(Data, ImgWidth, ImgHeight, ImgStride, BitDepth, Color, ColorDist, UncheckedLines, Confidence, CropLeft, CropTop, CropRight, CropBottom)
        End If
    End Function

    Friend Function GDPICTUREFILTERS_Negative(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            ' The 32-bit declaration runs only when IntPtr.Size is exactly 4. Any other size, 8
            ' included, takes the 64-bit one, the same test GetPluginFile uses.
            Return GDPICTUREFILTERS_Negative32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Negative64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' Factor is forwarded without a range check, so any limit on it is the native routine's own.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_Saturate(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Saturate32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Saturate64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_Contrast(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Contrast32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Contrast64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_Gamma(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Gamma32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Gamma64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' Works on the whole buffer. There is no ROI, and only the height and stride are passed.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_FlipY(data As IntPtr, ImgHeight As Int32, ImgStride As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_FlipY32(data, ImgHeight, ImgStride)
        Else
            Return GDPICTUREFILTERS_FlipY64(data, ImgHeight, ImgStride)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_AddNoise(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_AddNoise32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_AddNoise64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' The four ByRef Doubles are forwarded ByRef to the declaration, so the native results land in
    ''' the caller's variables.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_GetPixelIntents(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32, ByRef color As Double, ByRef gray As Double, ByRef black As Double, ByRef white As Double) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_GetPixelIntents32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight, color, gray, black, white)
        Else
            Return GDPICTUREFILTERS_GetPixelIntents64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight, color, gray, black, white)
        End If
    End Function
    ''' <summary>
    ''' Binds to the Maximum export, not to BinaryMax further down, although both wrappers take
    ''' identical parameter lists.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_Maximum(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Maximum32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Maximum64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' Binds to Minimum, not to BinaryMin, although the parameter lists are identical.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_Minimum(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Minimum32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Minimum64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_Median(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Median32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Median64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' Factor2 is the only Double among the Factor routines and must stay second in the argument
    ''' list.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_UnsharpMask(data As IntPtr, Factor As Int32, Factor2 As Double, Factor3 As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_UnsharpMask32(data, Factor, Factor2, Factor3, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_UnsharpMask64(data, Factor, Factor2, Factor3, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_Gaussian(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Gaussian32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Gaussian64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' StuckiBW, BurkeBW, FloydSteinbergBW and Diffuse share one parameter list. Calling the wrong
    ''' one compiles, and only the export differs.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_StuckiBW(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_StuckiBW32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_StuckiBW64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_BurkeBW(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_BurkeBW32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_BurkeBW64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_FloydSteinbergBW(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_FloydSteinbergBW32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_FloydSteinbergBW64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_Diffuse(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Diffuse32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Diffuse64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' The Double from CountColor is returned directly; there is no separate status value.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_CountColor(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Double
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_CountColor32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_CountColor64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' Color comes before Factor. Both are Int32, so the compiler does not catch a swap.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_TransparencyColor(data As IntPtr, Color As Int32, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_TransparencyColor32(data, Color, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_TransparencyColor64(data, Color, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function

    ''' <summary>
    ''' The wrapper repeats the declaration's order of component, nMinkeyval and Threshold and
    ''' forwards each unchanged. An argument swap at the call site therefore passes straight through
    ''' to the native side.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_TransparencyChromaKey(data As IntPtr, component As Int32, nMinkeyval As Int32, Threshold As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_TransparencyChromaKey32(data, component, nMinkeyval, Threshold, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_TransparencyChromaKey64(data, component, nMinkeyval, Threshold, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function

    ''' <summary>
    ''' SourceColor comes before DistColor. Both are Int32, so swapping them compiles.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_SwapColor(data As IntPtr, SourceColor As Int32, DistColor As Int32, Threshold As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_SwapColor32(data, SourceColor, DistColor, Threshold, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_SwapColor64(data, SourceColor, DistColor, Threshold, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' Hue, Saturation and Luminosity are Doubles, passed in that order ahead of the geometry.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_Colorize(data As IntPtr, Hue As Double, Saturation As Double, Luminosity As Double, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Colorize32(data, Hue, Saturation, Luminosity, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Colorize64(data, Hue, Saturation, Luminosity, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_Soften(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Soften32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Soften64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' Emboss, Engrave, EmbossMore and EngraveMore share the Factor shape; only the export bound
    ''' differs.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_Emboss(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Emboss32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Emboss64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_Engrave(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Engrave32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Engrave64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_EmbossMore(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_EmbossMore32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_EmbossMore64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_EngraveMore(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_EngraveMore32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_EngraveMore64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' Three separate Int32 adjustments, in red, green, blue order.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_AdjustRGB(data As IntPtr, RedAdjust As Int32, GreenAdjust As Int32, BlueAdjust As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_AdjustRGB32(data, RedAdjust, GreenAdjust, BlueAdjust, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_AdjustRGB64(data, RedAdjust, GreenAdjust, BlueAdjust, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' RollingBallSize and LightBackGround are both Int32, placed before the image geometry.
    ''' LightBackGround is passed as a number, not a Boolean.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_SubtractBGK(data As IntPtr, RollingBallSize As Int32, LightBackGround As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_SubtractBGK32(data, RollingBallSize, LightBackGround, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_SubtractBGK64(data, RollingBallSize, LightBackGround, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function

    ''' <summary>
    ''' Contour takes a Factor while ConnectedContour further down takes none, so the two are not
    ''' interchangeable at the call site.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_Contour(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Contour32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Contour64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' NearestColorBW takes a Factor, while OrderedDitherBW further down takes none.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_NearestColorBW(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_NearestColorBW32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_NearestColorBW64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' This Scale wrapper forwards Factor, while RedComponentRemove and RedComponent below take
    ''' none.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_RedComponentScale(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_RedComponentScale32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_RedComponentScale64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_RedComponentRemove(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_RedComponentRemove32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_RedComponentRemove64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_RedComponent(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_RedComponent32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_RedComponent64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_BlueComponent(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_BlueComponent32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_BlueComponent64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_GreenComponent(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_GreenComponent32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_GreenComponent64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_BlueComponentRemove(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_BlueComponentRemove32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_BlueComponentRemove64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_GreenComponentRemove(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_GreenComponentRemove32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_GreenComponentRemove64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_GreenComponentScale(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_GreenComponentScale32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_GreenComponentScale64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_BlueComponentScale(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_BlueComponentScale32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_BlueComponentScale64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' Transparency takes a Factor, unlike TransparencyToBlue further down, which takes none.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_Transparency(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Transparency32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Transparency64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' Modo is forwarded as an Int32, and the wrapper does not limit its range.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_SwapBank(data As IntPtr, Modo As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_SwapBank32(data, Modo, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_SwapBank64(data, Modo, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' The wrapper keeps the declarations' spelling, so callers use this name exactly as written.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_EdgeEnahnce(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_EdgeEnahnce32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_EdgeEnahnce64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' BinaryMax and BinaryMin have no GdPictureFilter member and no pixel-format mask.
    ''' GDPICTUREFILTERS_HasNativePixelFormatSupport gives no answer for them, so callers must match
    ''' the format themselves.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_BinaryMax(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_BinaryMax32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_BinaryMax64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_BinaryMin(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_BinaryMin32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_BinaryMin64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_Brightness(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Brightness32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Brightness64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' Passes a single buffer pointer and an ROI. The GrayScaleImg wrappers further down need
    ''' separate source and destination buffers instead.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_GrayScale(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_GrayScale32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_GrayScale64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' No Factor or other setting is passed to StretchHistogram; only the buffer, geometry and ROI
    ''' are forwarded.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_StretchHistogram(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_StretchHistogram32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_StretchHistogram64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_Blur(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Blur32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Blur64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' fREMOVELINES has no case in GDPICTUREFILTERS_HasNativePixelFormatSupport, so that check
    ''' reports False for it for every format. A caller that gates LineRemoval on that check with
    ''' fREMOVELINES never reaches this wrapper.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_LineRemoval(data As IntPtr, bAuto As Int32, MaxLineGap As Int32, MaxLineThickness As Int32, MinLineLength As Int32, MaxInterception As Int32, MaxInterceptionPercent As Int32, Tolerance As Int32, ReConnectBrokenCharacters As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_LineRemoval32(data, bAuto, MaxLineGap, MaxLineThickness, MinLineLength, MaxInterception, MaxInterceptionPercent, Tolerance, ReConnectBrokenCharacters, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_LineRemoval64(data, bAuto, MaxLineGap, MaxLineThickness, MinLineLength, MaxInterception, MaxInterceptionPercent, Tolerance, ReConnectBrokenCharacters, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' The native Int32 is returned as is and not turned into a Boolean, so callers decide which
    ''' values mean a negative document.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_IsNegativeDocument(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_IsNegativeDocument32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_IsNegativeDocument64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' The Double comes back unchanged; unlike the Int32 wrappers, there is no integer result to
    ''' test.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_AverageColor(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Double
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_AverageColor32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_AverageColor64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' Dest comes first, and the source planes follow as pointer and stride pairs in C, M, Y, K
    ''' order.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_CMYKChannels2BGR_8(ByVal Dest As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal DestStride As Int32, ByVal SrcC As IntPtr, ByVal SrcCStride As Int32, ByVal SrcM As IntPtr, ByVal SrcMStride As Int32, ByVal SrcY As IntPtr, ByVal SrcYStride As Int32, ByVal SrcK As IntPtr, ByVal SrcKStride As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_CMYKChannels2BGR_832(Dest, ImgWidth, ImgHeight, DestStride, SrcC, SrcCStride, SrcM, SrcMStride, SrcY, SrcYStride, SrcK, SrcKStride)
        Else
            Return GDPICTUREFILTERS_CMYKChannels2BGR_864(Dest, ImgWidth, ImgHeight, DestStride, SrcC, SrcCStride, SrcM, SrcMStride, SrcY, SrcYStride, SrcK, SrcKStride)
        End If
    End Function

    ''' <summary>
    ''' reserved is forwarded as given; the wrapper does not force it to any value.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_CMYKChannels2BGR_1(ByVal Dest As IntPtr, ByVal ImgWidth As Int32, ByVal ImgHeight As Int32, ByVal DestStride As Int32, ByVal SrcC As IntPtr, ByVal SrcCStride As Int32, ByVal SrcM As IntPtr, ByVal SrcMStride As Int32, ByVal SrcY As IntPtr, ByVal SrcYStride As Int32, ByVal SrcK As IntPtr, ByVal SrcKStride As Int32, reserved As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_CMYKChannels2BGR_132(Dest, ImgWidth, ImgHeight, DestStride, SrcC, SrcCStride, SrcM, SrcMStride, SrcY, SrcYStride, SrcK, SrcKStride, reserved)
        Else
            Return GDPICTUREFILTERS_CMYKChannels2BGR_164(Dest, ImgWidth, ImgHeight, DestStride, SrcC, SrcCStride, SrcM, SrcMStride, SrcY, SrcYStride, SrcK, SrcKStride, reserved)
        End If
    End Function

    ''' <summary>
    ''' One pixel per native call. Converting a whole image this way makes one interop transition
    ''' per pixel.
    ''' </summary>
    Friend Sub GDPICTUREFILTERS_CMYKToRGB(c As Byte, m As Byte, y As Byte, k As Byte, ByRef r As Byte, ByRef g As Byte, ByRef b As Byte)
        If (IntPtr.Size = 4) Then
            GDPICTUREFILTERS_CMYKToRGB32(c, m, y, k, r, g, b)
        Else
            GDPICTUREFILTERS_CMYKToRGB64(c, m, y, k, r, g, b)
        End If
    End Sub

    Friend Function GDPICTUREFILTERS_TransparencyToBlue(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_TransparencyToBlue32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_TransparencyToBlue64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_Despeckle(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Despeckle32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Despeckle64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_DespeckleMore(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_DespeckleMore32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_DespeckleMore64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' FixText is an Int32 passed exactly as given. Any conversion from Boolean to a number is up
    ''' to the caller.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_BitonalDespeckle(data As IntPtr, FixText As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_BitonalDespeckle32(data, FixText, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_BitonalDespeckle64(data, FixText, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_BitonalDespeckleMore(data As IntPtr, FixText As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_BitonalDespeckleMore32(data, FixText, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_BitonalDespeckleMore64(data, FixText, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' RedEyesCorrection takes no tuning value; only the buffer, geometry and ROI are forwarded.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_RedEyesCorrection(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_RedEyesCorrection32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_RedEyesCorrection64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_Scanline(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Scanline32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Scanline64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_OrderedDitherBW(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_OrderedDitherBW32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_OrderedDitherBW64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function

    Friend Function GDPICTUREFILTERS_HistogramEqualize(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_HistogramEqualize32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_HistogramEqualize64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function

    ''' <summary>
    ''' Erode and Dilate take no Factor, unlike Maximum and Minimum further up.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_Erode(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Erode32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Erode64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function

    Friend Function GDPICTUREFILTERS_Dilate(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Dilate32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Dilate64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_Relief(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Relief32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Relief64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_Smooth(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Smooth32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Smooth64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function

    ''' <summary>
    ''' Sharpen forwards a Factor, while Smooth just above forwards none.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_Sharpen(data As IntPtr, Factor As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Sharpen32(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_Sharpen64(data, Factor, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_ConnectedContour(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32, ROILeft As Int32, ROITop As Int32, ROIWidth As Int32, ROIHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_ConnectedContour32(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        Else
            Return GDPICTUREFILTERS_ConnectedContour64(data, ImgWidth, ImgHeight, BitDepth, ImgStride, ROILeft, ROITop, ROIWidth, ROIHeight)
        End If
    End Function
    ''' <summary>
    ''' EnableGdFILTERS calls this wrapper, so the probe uses the same IntPtr.Size choice as every
    ''' other call. An exception from either declaration is what its Catch handles.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_GetVersion() As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_GetVersion32()
        Else
            Return GDPICTUREFILTERS_GetVersion64()
        End If
    End Function

    ''' <summary>
    ''' T is a Byte here but an Int32 in GDPICTUREFILTERS_IsBlank, so a value above 255 cannot reach
    ''' this routine.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_Threshold(srcData As IntPtr, srcBitDepth As Int32, srcImgStride As Int32, dstData As IntPtr, dstImgStride As Int32, ImgWidth As Int32, ImgHeight As Int32, T As Byte) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Threshold32(srcData, srcBitDepth, srcImgStride, dstData, dstImgStride, ImgWidth, ImgHeight, T)
        Else
            Return GDPICTUREFILTERS_Threshold64(srcData, srcBitDepth, srcImgStride, dstData, dstImgStride, ImgWidth, ImgHeight, T)
        End If
    End Function
    ''' <summary>
    ''' Takes no threshold value, unlike GDPICTUREFILTERS_Threshold; the rest of the signature
    ''' matches it.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_ThresholdFast(srcData As IntPtr, srcBitDepth As Int32, srcImgStride As Int32, dstData As IntPtr, dstImgStride As Int32, ImgWidth As Int32, ImgHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_ThresholdFast32(srcData, srcBitDepth, srcImgStride, dstData, dstImgStride, ImgWidth, ImgHeight)
        Else
            Return GDPICTUREFILTERS_ThresholdFast64(srcData, srcBitDepth, srcImgStride, dstData, dstImgStride, ImgWidth, ImgHeight)
        End If
    End Function
    ''' <summary>
    ''' smooth is an Int32 and scorefract a Double, following the shared source and destination
    ''' geometry.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_ThresholdAT(srcData As IntPtr, srcBitDepth As Int32, srcImgStride As Int32, dstData As IntPtr, dstImgStride As Int32, ImgWidth As Int32, ImgHeight As Int32, smooth As Int32, scorefract As Double) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_ThresholdAT32(srcData, srcBitDepth, srcImgStride, dstData, dstImgStride, ImgWidth, ImgHeight, smooth, scorefract)
        Else
            Return GDPICTUREFILTERS_ThresholdAT64(srcData, srcBitDepth, srcImgStride, dstData, dstImgStride, ImgWidth, ImgHeight, smooth, scorefract)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_ThresholdOtsu(srcData As IntPtr, srcBitDepth As Int32, srcImgStride As Int32, dstData As IntPtr, dstImgStride As Int32, ImgWidth As Int32, ImgHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_ThresholdOtsu32(srcData, srcBitDepth, srcImgStride, dstData, dstImgStride, ImgWidth, ImgHeight)
        Else
            Return GDPICTUREFILTERS_ThresholdOtsu64(srcData, srcBitDepth, srcImgStride, dstData, dstImgStride, ImgWidth, ImgHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_GrayScaleImgLum(srcData As IntPtr, srcBitDepth As Int32, srcImgStride As Int32, dstData As IntPtr, dstImgStride As Int32, ImgWidth As Int32, ImgHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_GrayScaleImgLum32(srcData, srcBitDepth, srcImgStride, dstData, dstImgStride, ImgWidth, ImgHeight)
        Else
            Return GDPICTUREFILTERS_GrayScaleImgLum64(srcData, srcBitDepth, srcImgStride, dstData, dstImgStride, ImgWidth, ImgHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_GrayScaleImg(srcData As IntPtr, srcBitDepth As Int32, srcImgStride As Int32, dstData As IntPtr, dstImgStride As Int32, ImgWidth As Int32, ImgHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_GrayScaleImg32(srcData, srcBitDepth, srcImgStride, dstData, dstImgStride, ImgWidth, ImgHeight)
        Else
            Return GDPICTUREFILTERS_GrayScaleImg64(srcData, srcBitDepth, srcImgStride, dstData, dstImgStride, ImgWidth, ImgHeight)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_GrayScaleImgFast(srcData As IntPtr, srcBitDepth As Int32, srcImgStride As Int32, dstData As IntPtr, dstImgStride As Int32, ImgWidth As Int32, ImgHeight As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_GrayScaleImgFast32(srcData, srcBitDepth, srcImgStride, dstData, dstImgStride, ImgWidth, ImgHeight)
        Else
            Return GDPICTUREFILTERS_GrayScaleImgFast64(srcData, srcBitDepth, srcImgStride, dstData, dstImgStride, ImgWidth, ImgHeight)
        End If
    End Function
    ''' <summary>
    ''' Angle is the output, passed ByRef. After a failing status it holds either the caller's value
    ''' or whatever the native side wrote, so check the returned Int32 before using it.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_GetSkewAngle(data As IntPtr, width As Int32, height As Int32, stride As Int32, ByRef Angle As Double, MaxAngleOfResearch As Double, AngleStep As Double, IsOptimistic As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_GetSkewAngle32(data, width, height, stride, Angle, MaxAngleOfResearch, AngleStep, IsOptimistic)
        Else
            Return GDPICTUREFILTERS_GetSkewAngle64(data, width, height, stride, Angle, MaxAngleOfResearch, AngleStep, IsOptimistic)
        End If
    End Function
    ''' <summary>
    ''' Mode is forwarded by position to both declarations, whatever the parameter is called there.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_RemoveBlob(hBMP As IntPtr, MinBlobWidth As Int32, MinBlobHeight As Int32, MaxBlobWidth As Int32, MaxBlobHeight As Int32, Mode As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_RemoveBlob32(hBMP, MinBlobWidth, MinBlobHeight, MaxBlobWidth, MaxBlobHeight, Mode)
        Else
            Return GDPICTUREFILTERS_RemoveBlob64(hBMP, MinBlobWidth, MinBlobHeight, MaxBlobWidth, MaxBlobHeight, Mode)
        End If
    End Function
    ''' <summary>
    ''' Margin is the only setting, and the handle goes through unchanged.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_RemoveHolePunch(hBMP As IntPtr, Margin As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_RemoveHolePunch32(hBMP, Margin)
        Else
            Return GDPICTUREFILTERS_RemoveHolePunch64(hBMP, Margin)
        End If
    End Function
    ''' <summary>
    ''' Both handles are forwarded unchanged, with no test here that either is non-zero.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_FormDropOut(hBMP As IntPtr, hEmptyForm As IntPtr, UseGapCorrection As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_FormDropOut32(hBMP, hEmptyForm, UseGapCorrection)
        Else
            Return GDPICTUREFILTERS_FormDropOut64(hBMP, hEmptyForm, UseGapCorrection)
        End If
    End Function
    ''' <summary>
    ''' The bitmap handle comes first and the raw buffer second, followed by the geometry with
    ''' BitDepth before ImgStride.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_HBitmapBitsToImg(hBMP As IntPtr, data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_HBitmapBitsToImg32(hBMP, data, ImgWidth, ImgHeight, BitDepth, ImgStride)
        Else
            Return GDPICTUREFILTERS_HBitmapBitsToImg64(hBMP, data, ImgWidth, ImgHeight, BitDepth, ImgStride)
        End If
    End Function
    ''' <summary>
    ''' No ROI parameters are passed, unlike the filter routines. AccountForMargins is an Int32 flag
    ''' passed as given.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_IsBlank(data As IntPtr, T As Int32, Confidence As Double, AccountForMargins As Int32, ImgWidth As Int32, ImgHeight As Int32, BitDepth As Int32, ImgStride As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_IsBlank32(data, T, Confidence, AccountForMargins, ImgWidth, ImgHeight, BitDepth, ImgStride)
        Else
            Return GDPICTUREFILTERS_IsBlank64(data, T, Confidence, AccountForMargins, ImgWidth, ImgHeight, BitDepth, ImgStride)
        End If
    End Function

    ''' <summary>
    ''' Quantize8 and Quantize4 share one signature and differ only in the export they bind to. Both
    ''' take the palette buffers as raw pointers.
    ''' </summary>
    Friend Function GDPICTUREFILTERS_Quantize8(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, ImgStride As Int32, Dest As IntPtr, DestStride As Int32, PaletteSize As Int32, ReserveSize As Int32, ReservePalette As IntPtr, OutputPalette As IntPtr, sampling As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Quantize832(data, ImgWidth, ImgHeight, ImgStride, Dest, DestStride, PaletteSize, ReserveSize, ReservePalette, OutputPalette, sampling)
        Else
            Return GDPICTUREFILTERS_Quantize864(data, ImgWidth, ImgHeight, ImgStride, Dest, DestStride, PaletteSize, ReserveSize, ReservePalette, OutputPalette, sampling)
        End If
    End Function
    Friend Function GDPICTUREFILTERS_Quantize4(data As IntPtr, ImgWidth As Int32, ImgHeight As Int32, ImgStride As Int32, Dest As IntPtr, DestStride As Int32, PaletteSize As Int32, ReserveSize As Int32, ReservePalette As IntPtr, OutputPalette As IntPtr, sampling As Int32) As Int32
        If (IntPtr.Size = 4) Then
            Return GDPICTUREFILTERS_Quantize432(data, ImgWidth, ImgHeight, ImgStride, Dest, DestStride, PaletteSize, ReserveSize, ReservePalette, OutputPalette, sampling)
        Else
            Return GDPICTUREFILTERS_Quantize464(data, ImgWidth, ImgHeight, ImgStride, Dest, DestStride, PaletteSize, ReserveSize, ReservePalette, OutputPalette, sampling)
        End If
    End Function

#End Region

#End Region

#End Region

End Module
End Namespace
