''' <summary>
''' Names five mouse interaction modes for a viewer, valued zero to four.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming")>
Public Enum ViewerMouseMode

    MouseModeDefault = 0

    MouseModeAreaSelection = 1

    MouseModePan = 2

    MouseModeAreaZooming = 3

    MouseModeMagnifier = 4

End Enum
