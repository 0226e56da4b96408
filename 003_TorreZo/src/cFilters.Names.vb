Partial Friend Class cFilters
    ''' <summary>
    ''' The newer names of the filters, each the same value as its GdPictureFilter member.
    ''' </summary>
    Public Enum TorreZoFilter As Integer
        ''' <summary>
        ''' Each member takes the numeric value of the member named on its right, so a value of
        ''' either enum can be cast to the other and still select the same filter.
        ''' </summary>
        AdjustRGBFilter = GdPictureFilter.fADJUSTRGB
        BCSGFilter = GdPictureFilter.fBCSG
        BrightnessFilter = GdPictureFilter.fBRIGHTNESS
        ColorToTransparencyFilter = GdPictureFilter.fTransparencyColor
        ContrastFilter = GdPictureFilter.fCONTRAST
        FxBlur = GdPictureFilter.fBLUR
        FxDespeckle = GdPictureFilter.fDESPECKLE
        FxDespeckleMore = GdPictureFilter.fDESPECKLEMORE
        FxDilate = GdPictureFilter.fDILATE
        ''' <summary>
        ''' FxDilate8 carries fDILATEBLACK, FxErode8 carries fERODEBLACK and FxFillHolesH carries
        ''' fFillHolesBLACK. Go by the value on the right, not by the suffix of the name.
        ''' </summary>
        FxDilate8 = GdPictureFilter.fDILATEBLACK
        FxEmboss = GdPictureFilter.fEMBOSS
        ''' <summary>
        ''' FxEmbossMore and PDF_Filter_EmbossMore share the value of fEMBOSSMORE. Enum.ToString or
        ''' Enum.GetName on that value may return either name, so code must compare values, never
        ''' names.
        ''' </summary>
        FxEmbossMore = GdPictureFilter.fEMBOSSMORE
        FxEqualizeIntensity = GdPictureFilter.fEQUALIZEINTENSITY
        FxErode8 = GdPictureFilter.fERODEBLACK
        FxFillHolesH = GdPictureFilter.fFillHolesBLACK
        FxFire = GdPictureFilter.fFIRE
        FxHalo = GdPictureFilter.fHALO
        FxMirrorRounded = GdPictureFilter.fMIRRORROUNDED
        ''' <summary>
        ''' FxNegative and ImageAdjustments_Negative share the value of fNEGATIVE. Converting that
        ''' value back to a name may give either member, so persisted or compared names are not
        ''' reliable for this pair.
        ''' </summary>
        FxNegative = GdPictureFilter.fNEGATIVE
        FxRedEyesCorrection = GdPictureFilter.fRedEyesCorrection
        FxRemoveGeneric = GdPictureFilter.fREMOVELINES
        ''' <summary>
        ''' FxSepia is bound to fCOLORIZE, so choosing it runs the colorize filter value.
        ''' </summary>
        FxSepia = GdPictureFilter.fCOLORIZE
        FxSoften = GdPictureFilter.fSOFTEN
        FxStretchContrast = GdPictureFilter.fSTRETCH
        FxSwirl = GdPictureFilter.fSWIRL
        FxTwirl = GdPictureFilter.fTWIRL
        FxhWaves = GdPictureFilter.fHWAVES
        Fxscanline = GdPictureFilter.fSCANLINE
        FxvWaves = GdPictureFilter.fVWAVES
        GammaFilter = GdPictureFilter.fGAMMA
        ImageAdjustments_Negative = GdPictureFilter.fNEGATIVE
        ''' <summary>
        ''' Nine channel members follow: Keep, Remove and Scale, each for red, green and blue. They
        ''' are bound to the matching ...Components, ...ComponentsRemove and ...ComponentsScale
        ''' values.
        ''' </summary>
        KeepRedComponent = GdPictureFilter.fRedComponents
        KeepGreenComponent = GdPictureFilter.fGreenComponents
        KeepBlueComponent = GdPictureFilter.fBlueComponents
        RemoveRedComponent = GdPictureFilter.fRedComponentsRemove
        RemoveGreenComponent = GdPictureFilter.fGreenComponentsRemove
        RemoveBlueComponent = GdPictureFilter.fBlueComponentsRemove
        ScaleRedComponent = GdPictureFilter.fRedComponentsScale
        ScaleGreenComponent = GdPictureFilter.fGreenComponentsScale
        ScaleBlueComponent = GdPictureFilter.fBlueComponentsScale
        PDF_Filter_AddNoise = GdPictureFilter.fADDNOISE
        PDF_Filter_Aqua = GdPictureFilter.fAQUA
        ''' <summary>
        ''' Five black-and-white members follow, each a distinct conversion value: Burke, nearest
        ''' colour (named Direct), Floyd-Steinberg, ordered dither and Stucki.
        ''' </summary>
        PDF_Filter_BlackNWhite_Burke = GdPictureFilter.fBURKEBW
        PDF_Filter_BlackNWhite_Direct = GdPictureFilter.fNEARESTCOLORBW
        PDF_Filter_BlackNWhite_FloydSteinberg = GdPictureFilter.fFLOYDSTEINBERGBW
        PDF_Filter_BlackNWhite_OrderedDither = GdPictureFilter.fORDEREDDITHERBW
        PDF_Filter_BlackNWhite_Stucki = GdPictureFilter.fSTUCKIBW
        PDF_Filter_ConnectedContour = GdPictureFilter.fCONNECTION
        PDF_Filter_Contour = GdPictureFilter.fCONTOUR
        PDF_Filter_Diffuse = GdPictureFilter.fDIFFUSE
        PDF_Filter_EdgeEnhance = GdPictureFilter.fEDGE
        PDF_Filter_EmbossMore = GdPictureFilter.fEMBOSSMORE
        PDF_Filter_Engrave = GdPictureFilter.fENGRAVE
        PDF_Filter_EngraveMore = GdPictureFilter.fENGRAVEMORE
        PDF_Filter_Erode = GdPictureFilter.fERODE
        PDF_Filter_Grayscale = GdPictureFilter.fGRAYSCALE
        PDF_Filter_Pixelize = GdPictureFilter.fPIXELIZE
        PDF_Filter_Relief = GdPictureFilter.fRELIEF
        PDF_Filter_Sharpen = GdPictureFilter.fSHARPEN
        PDF_Filter_Smooth = GdPictureFilter.fSMOOTH
        SaturationFilter = GdPictureFilter.fSATURATION
        SwapColor = GdPictureFilter.fSWAPCOLOR
        SwapColorsRGB = GdPictureFilter.fSWAPBANK
        TransparencyFilter = GdPictureFilter.fTRANSPARENCY
    End Enum
End Class
