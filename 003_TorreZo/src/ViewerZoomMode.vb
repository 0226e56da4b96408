''' <summary>
''' Zoom modes start at one, so this enum's default value, zero, matches no named member.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming")>
Public Enum ViewerZoomMode

    ZoomMode100 = 1

    ZoomModeFitToViewer = 2

    ZoomModeWidthViewer = 3

    ZoomModeCustom = 4

    ZoomModeHeightViewer = 5

    ZoomModeToViewer = 6

End Enum
