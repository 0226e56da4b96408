''' <summary>
''' Values are explicit integers, so renumbering changes the meaning of stored values.
''' </summary>
Public Enum SmoothingMode As Integer
    SmoothingModeDefault = 0                'No Smoothing
    SmoothingModeHighSpeed = 1              'No Smoothing but fast
    SmoothingModeHighQuality = 2            'High quality conversion
    SmoothingModeNone = 3                   'No Smoothing or Antialiasing
    SmoothingModeAntiAlias = 4              'Antialiasing
    None = 3
    AntiAlias = 4
End Enum
