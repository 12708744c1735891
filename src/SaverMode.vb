''' <summary>
''' Defines three run modes, stored as the fixed integers zero, one and two.
''' </summary>
Public Enum SaverMode
    Screensaver = 0
    Preview = 1
    Demo = 2
End Enum
