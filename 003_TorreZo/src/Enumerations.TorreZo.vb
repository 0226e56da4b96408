' Enumerations that only this edition uses.

''' <summary>
''' Specifies scan mode.
''' </summary>
Public Enum Barcode1DReaderScanMode As Byte
    ''' <summary>Favor speed</summary>
    BestSpeed = 0
    ''' <summary>Favor quality</summary>
    BestQuality = 1
End Enum

''' <summary>
''' Colour mode of a print job, numbered like PrinterColorMode.
''' </summary>
Public Enum PrintColorForm
    PrintColorGray = 1
    PrintColorColor = 2
End Enum

''' <summary>
''' The entries of the viewer's context menu, numbered in menu order from 1 (the MenuItem value of
''' the ClickMenu event).
''' </summary>
Public Enum ViewerMenuEntry
    mnframes = 1
    viewmnFirstFrame = 2
    viewmnPreviousFrame = 3
    viewmnNextFrame = 4
    viewmnLastFrame = 5
    viewmnPlaygif = 6
    viewmnStopgif = 7
    mnRotation = 8
    viewmn90 = 9
    viewmn180 = 10
    viewmn270 = 11
    viewmnFlipX = 12
    viewmn90flipx = 13
    viewmn180flipx = 14
    viewmn270flipx = 15
    viewmnScroll = 16
    viewmnCopyToClipboard = 17
    mnzoom = 18
    viewmnzoomin = 19
    viewmnzoomout = 20
    viewmnZOOM_100 = 21
    viewmnZoomrect = 22
    viewmnZoomfit = 23
    viewmnZoomViewer = 24
    viewmnZoomwid = 25
    viewmnZoomheight = 26
    mnmousemode = 27
    mnstandard = 28
    mnhandcursor = 29
    mnareaselection = 30
    mnautozoom = 31
    mnviewquality = 32
    mnautomatic = 33
    mnQualityLow = 34
    mnQualityBilinear = 35
    mnQualitycubic = 36
    mnQualityBilinearHQ = 37
    mnQualityBicubicHQ = 38
End Enum
