''' <summary>
''' Chooses what the mouse wheel does: zoom, vertical scroll or page change.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming")>
Public Enum ViewerMouseWheelMode

    MouseWheelModeZoom = 0

    MouseWheelModeVerticalScroll = 1

    MouseWheelModePageChange = 2

End Enum
