' Polls the first game controller that answers on Windows and reduces it to Spectrum joystick
' directions plus Fire and Space flags. ReadState tries XInput slot 0 first and falls back to
' scanning WinMM joystick ids only when that call fails or the library is missing. Both readers
' fill the same SpectrumJoystickState and merge several physical inputs into each flag, so a
' d-pad, a stick and a spare button can all raise Up. Each call is a fresh poll: the class keeps
' no fields between calls.
Imports System.Runtime.InteropServices

Public Enum SpectrumJoystickMode
    None
    Kempston
    Sinclair1
    Sinclair2
    Cursor
End Enum

''' <summary>
''' Every flag is raised by any matching input. Connected is set only when a reader got data, so a
''' default value means no controller answered.
''' </summary>
Public Structure SpectrumJoystickState
    Public Up As Boolean
    Public Down As Boolean
    Public Left As Boolean
    Public Right As Boolean
    Public Fire As Boolean
    Public Space As Boolean
    Public Connected As Boolean
End Structure

''' <summary>
''' Best-effort Windows joystick reader. It first tries the modern XInput
''' controller API, then falls back to the legacy WinMM joystick interface.
''' </summary>
Public Class SpectrumGameController

    Private Const XInputSuccess As UInteger = 0
    Private Const XInputGamepadDpadUp As UShort = &H1US
    Private Const XInputGamepadDpadDown As UShort = &H2US
    Private Const XInputGamepadDpadLeft As UShort = &H4US
    Private Const XInputGamepadDpadRight As UShort = &H8US
    Private Const XInputGamepadA As UShort = &H1000US
    Private Const XInputGamepadB As UShort = &H2000US
    Private Const XInputGamepadX As UShort = &H4000US
    ''' <summary>
    ''' A stick reading must go beyond this size before it counts as a direction: ThumbLX 10000
    ''' gives Right, while 5000 gives nothing.
    ''' </summary>
    Private Const XInputThumbDeadZone As Integer = 7849

    Private Const JoyReturnAll As UInteger = &HFFUI
    Private Const MaxWinMmJoystickIds As UInteger = 16
    Private Const JoyPovCentered As UInteger = &HFFFFUI
    Private Const JoyErrorNoError As UInteger = 0
    ''' <summary>
    ''' WinMM axes are treated as centred on 32768, so with the dead zone below, a value under 24576
    ''' is low and a value over 40960 is high.
    ''' </summary>
    Private Const WinMmAxisCentre As Integer = 32768
    Private Const WinMmAxisDeadZone As Integer = 8192

    ''' <summary>
    ''' Field order and sizes must match the native structure, because joyGetPosEx fills it by
    ''' reference, and Size must hold its byte count before every call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure JoyInfoEx
        Public Size As UInteger
        Public Flags As UInteger
        Public X As UInteger
        Public Y As UInteger
        Public Z As UInteger
        Public R As UInteger
        Public U As UInteger
        Public V As UInteger
        Public Buttons As UInteger
        Public ButtonNumber As UInteger
        Public POV As UInteger
        Public Reserved1 As UInteger
        Public Reserved2 As UInteger
    End Structure

    ''' <summary>
    ''' Sequential layout matches the native gamepad block, which XInputGetState fills in place
    ''' inside XInputState.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure XInputGamepad
        Public Buttons As UShort
        Public LeftTrigger As Byte
        Public RightTrigger As Byte
        Public ThumbLX As Short
        Public ThumbLY As Short
        Public ThumbRX As Short
        Public ThumbRY As Short
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure XInputState
        Public PacketNumber As UInteger
        Public Gamepad As XInputGamepad
    End Structure

    <DllImport("xinput1_4.dll", EntryPoint:="XInputGetState", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function XInputGetState(ByVal userIndex As UInteger, ByRef state As XInputState) As UInteger
    End Function

    <DllImport("winmm.dll", EntryPoint:="joyGetPosEx", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function JoyGetPosEx(ByVal joyId As UInteger, ByRef info As JoyInfoEx) As UInteger
    End Function

    <DllImport("winmm.dll", EntryPoint:="joyGetNumDevs", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function JoyGetNumDevs() As UInteger
    End Function

    ''' <summary>
    ''' XInput wins whenever slot 0 answers. Otherwise the WinMM reader starts from an all-false
    ''' state, and a result with Connected False is still returned when nothing responds.
    ''' </summary>
    Public Function ReadState() As SpectrumJoystickState
        Dim state As SpectrumJoystickState

        If TryReadXInput(state) Then
            Return state
        End If

        state = New SpectrumJoystickState()
        TryReadWinMm(state)
        Return state
    End Function

    ''' <summary>
    ''' Only controller slot 0 is polled. The function returns False without touching state when the
    ''' call fails or the DLL or its entry point is missing, and that False is what lets ReadState
    ''' fall back to WinMM.
    ''' </summary>
    Private Shared Function TryReadXInput(ByRef state As SpectrumJoystickState) As Boolean
        Dim raw As New XInputState()

        Try
            If XInputGetState(0UI, raw) <> XInputSuccess Then Return False
        Catch ex As DllNotFoundException
            Return False
        Catch ex As EntryPointNotFoundException
            Return False
        End Try

        Dim buttons As UShort = raw.Gamepad.Buttons
        state.Connected = True
        state.Up = ((buttons And XInputGamepadDpadUp) <> 0US)
        state.Down = ((buttons And XInputGamepadDpadDown) <> 0US)
        state.Left = ((buttons And XInputGamepadDpadLeft) <> 0US)
        state.Right = ((buttons And XInputGamepadDpadRight) <> 0US)
        state.Fire = ((buttons And XInputGamepadA) <> 0US)
        state.Space = ((buttons And XInputGamepadX) <> 0US)

        ' B counts as a second Up. It only adds to the d-pad result and never clears it.
        If (buttons And XInputGamepadB) <> 0US Then
            state.Up = True
        End If

        ' The left stick is ORed into the d-pad flags rather than replacing them. Opposite
        ' directions cannot both come from the stick, since one reading cannot pass both
        ' thresholds.
        If raw.Gamepad.ThumbLY > XInputThumbDeadZone Then
            state.Up = True
        End If
        If raw.Gamepad.ThumbLY < -XInputThumbDeadZone Then
            state.Down = True
        End If
        If raw.Gamepad.ThumbLX < -XInputThumbDeadZone Then
            state.Left = True
        End If
        If raw.Gamepad.ThumbLX > XInputThumbDeadZone Then
            state.Right = True
        End If

        Return True
    End Function

    ''' <summary>
    ''' Leaves state untouched if the device count cannot be read, is zero, or no id answers.
    ''' Otherwise it uses the first id, within the 16-id cap, whose query succeeds.
    ''' </summary>
    Private Shared Sub TryReadWinMm(ByRef state As SpectrumJoystickState)
        Dim deviceCount As UInteger

        Try
            deviceCount = JoyGetNumDevs()
        Catch ex As Exception
            Return
        End Try

        If deviceCount = 0 Then Return
        If deviceCount > MaxWinMmJoystickIds Then deviceCount = MaxWinMmJoystickIds

        Dim info As New JoyInfoEx()
        info.Size = CUInt(Marshal.SizeOf(Of JoyInfoEx)())
        info.Flags = JoyReturnAll

        Dim foundDevice As Boolean = False

        ' A fresh struct for each id keeps partial data from a failed query out of the next
        ' attempt. Exit For leaves info holding the successful reading used below, and an
        ' exception from one id is swallowed so the scan moves on.
        For id As UInteger = 0 To deviceCount - 1UI
            info = New JoyInfoEx()
            info.Size = CUInt(Marshal.SizeOf(Of JoyInfoEx)())
            info.Flags = JoyReturnAll
            Try
                If JoyGetPosEx(id, info) = JoyErrorNoError Then
                    foundDevice = True
                    Exit For
                End If
            Catch ex As Exception
            End Try
        Next

        If Not foundDevice Then Return

        state.Connected = True
        state.Left = IsAxisLow(CInt(info.X))
        state.Right = IsAxisHigh(CInt(info.X))
        ' A low Y value is taken as Up and a high one as Down.
        state.Up = IsAxisLow(CInt(info.Y))
        state.Down = IsAxisHigh(CInt(info.Y))
        state.Fire = ((info.Buttons And 1UI) <> 0UI)
        state.Space = ((info.Buttons And 4UI) <> 0UI)

        ' Button value 2 is another Up, like XInput's B. Values 1 and 4 give Fire and Space.
        If (info.Buttons And 2UI) <> 0UI Then
            state.Up = True
        End If

        If info.POV <> JoyPovCentered Then
            ' POV is in hundredths of a degree clockwise from north, so dividing by 4500 picks one
            ' of eight 45-degree sectors. For example, 13500 gives 3 (Down and Right), while 33750
            ' rounds away from zero to 8 and wraps to 0 (Up).
            Dim direction As Integer = CInt(Math.Round(CInt(info.POV) / 4500.0, MidpointRounding.AwayFromZero))
            If direction >= 8 Then direction = 0
            Select Case direction
                Case 0
                    state.Up = True
                Case 1
                    state.Up = True
                    state.Right = True
                Case 2
                    state.Right = True
                Case 3
                    state.Down = True
                    state.Right = True
                Case 4
                    state.Down = True
                Case 5
                    state.Down = True
                    state.Left = True
                Case 6
                    state.Left = True
                Case 7
                    state.Up = True
                    state.Left = True
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Strictly below 24576: 20000 is low, but 24576 itself is not.
    ''' </summary>
    Private Shared Function IsAxisLow(ByVal value As Integer) As Boolean
        Return value < WinMmAxisCentre - WinMmAxisDeadZone
    End Function

    ''' <summary>
    ''' Strictly above 40960: 40961 is high, 40960 is not.
    ''' </summary>
    Private Shared Function IsAxisHigh(ByVal value As Integer) As Boolean
        Return value > WinMmAxisCentre + WinMmAxisDeadZone
    End Function

End Class
