''' <summary>
''' Declares the joystick mapping modes and a plain value structure holding direction, fire, space
''' and connection flags.
''' </summary>
Public Enum SpectrumJoystickMode
    None
    Kempston
    Sinclair1
    Sinclair2
    Cursor
End Enum

Public Structure SpectrumJoystickState
    Public Up As Boolean
    Public Down As Boolean
    Public Left As Boolean
    Public Right As Boolean
    Public Fire As Boolean
    Public Space As Boolean
    Public Connected As Boolean
End Structure
