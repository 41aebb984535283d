' Stand-in for SlimDX.DirectInput: the keyboard is read from the X server, the mouse buttons from
' Windows Forms, and joysticks are stand-ins that a caller attaches. Only the members that src/
' calls.
Imports System.Runtime.InteropServices

Namespace DirectInput

    ''' <summary>Key numbers as src/ indexes them; the names of letters, digits and keypad digits are read back.</summary>
    Public Enum Key
        D0 = 0
        D1
        D2
        D3
        D4
        D5
        D6
        D7
        D8
        D9
        A = 10
        B
        C
        D
        E
        F
        G
        H
        I
        J
        K
        L
        M
        N
        O
        P
        Q
        R
        S
        T
        U
        V
        W
        X
        Y
        Z
        Apostrophe = 38
        Backspace = 42
        Backslash = 43
        DownArrow = 50
        Equals = 52
        Escape = 53
        F1 = 54
        F2
        F3
        F4
        F5
        F12 = 65
        LeftBracket = 74
        LeftControl = 75
        LeftArrow = 76
        LeftShift = 78
        Minus = 83
        NumberPad0 = 89
        NumberPad1
        NumberPad2
        NumberPad3
        NumberPad4
        NumberPad5
        NumberPad6
        NumberPad7
        NumberPad8
        NumberPad9
        Period = 111
        RightControl = 116
        [Return] = 117
        RightArrow = 118
        RightShift = 120
        Semicolon = 123
        Slash = 124
        Space = 126
        Tab = 129
        UpArrow = 132
    End Enum

    Public Enum CooperativeLevel
        Exclusive = 1
        Foreground = 4
    End Enum

    Public Enum DeviceClass
        GameControl = 4
    End Enum

    Public Enum DeviceEnumerationFlags
        AttachedOnly = 1
    End Enum

    ''' <summary>An attached stand-in joystick: axes from -1 to 1 and 128 buttons.</summary>
    Public Class DeviceInstance
        Public ReadOnly InstanceGuid As Guid = Guid.NewGuid()
        Public X As Single
        Public Y As Single
        Public ReadOnly Buttons(127) As Boolean
    End Class

    Public Class DirectInput
        ''' <summary>The joysticks plugged in: none unless a caller adds one.</summary>
        Public Shared ReadOnly AttachedJoysticks As New List(Of DeviceInstance)

        Public Function GetDevices(ByVal deviceClass As DeviceClass, ByVal flags As DeviceEnumerationFlags) As IList(Of DeviceInstance)
            ' Class and flags are ignored and the answer is a copy of AttachedJoysticks, so no
            ' physical controller is ever found, unlike SlimDX, which lists the attached devices.
            Return New List(Of DeviceInstance)(AttachedJoysticks)
        End Function
    End Class

    ''' <summary>What the keyboard, the mouse and a joystick share: neither call needs any work here.</summary>
    Public Class InputDevice
        Public Function SetCooperativeLevel(ByVal handle As IntPtr, ByVal level As CooperativeLevel) As Result
            Return New Result()
        End Function

        Public Function Acquire() As Result
            Return New Result()
        End Function
    End Class

    Public Class KeyboardState
        Private ReadOnly held(255) As Boolean

        Friend Sub New(ByVal held() As Boolean)
            Me.held = held
        End Sub

        Public Function IsPressed(ByVal key As Key) As Boolean
            Return held(key)
        End Function
    End Class

    ''' <summary>Reads which keys are held from the X server, telling left and right Ctrl and Shift apart.</summary>
    Public Class Keyboard
        Inherits InputDevice
        Implements IDisposable

        <DllImport("libX11.so.6")>
        Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
        End Function

        <DllImport("libX11.so.6")>
        Private Shared Function XQueryKeymap(ByVal display As IntPtr, ByVal keys() As Byte) As Integer
        End Function

        <DllImport("libX11.so.6")>
        Private Shared Function XCloseDisplay(ByVal display As IntPtr) As Integer
        End Function

        ''' <summary>X keycodes (evdev) of each Key, in the order of KeyOrder.</summary>
        Private Shared ReadOnly KeyCodes() As Integer = { _
            19, 10, 11, 12, 13, 14, 15, 16, 17, 18, _
            38, 56, 54, 40, 26, 41, 42, 43, 31, 44, 45, 46, 58, 57, 32, 33, 24, 27, 39, 28, 30, 55, 25, 53, 29, 52, _
            48, 22, 51, 116, 21, 9, 67, 68, 69, 70, 71, 96, 34, 37, 113, 50, 20, _
            90, 87, 88, 89, 83, 84, 85, 79, 80, 81, _
            60, 105, 36, 114, 62, 47, 61, 65, 23, 111}
        Private Shared ReadOnly KeyOrder() As Key = { _
            Key.D0, Key.D1, Key.D2, Key.D3, Key.D4, Key.D5, Key.D6, Key.D7, Key.D8, Key.D9, _
            Key.A, Key.B, Key.C, Key.D, Key.E, Key.F, Key.G, Key.H, Key.I, Key.J, Key.K, Key.L, Key.M, Key.N, Key.O, Key.P, _
            Key.Q, Key.R, Key.S, Key.T, Key.U, Key.V, Key.W, Key.X, Key.Y, Key.Z, _
            Key.Apostrophe, Key.Backspace, Key.Backslash, Key.DownArrow, Key.Equals, Key.Escape, Key.F1, Key.F2, Key.F3, _
            Key.F4, Key.F5, Key.F12, Key.LeftBracket, Key.LeftControl, Key.LeftArrow, Key.LeftShift, Key.Minus, _
            Key.NumberPad0, Key.NumberPad1, Key.NumberPad2, Key.NumberPad3, Key.NumberPad4, Key.NumberPad5, _
            Key.NumberPad6, Key.NumberPad7, Key.NumberPad8, Key.NumberPad9, _
            Key.Period, Key.RightControl, Key.Return, Key.RightArrow, Key.RightShift, Key.Semicolon, Key.Slash, _
            Key.Space, Key.Tab, Key.UpArrow}

        Private display As IntPtr

        Public Sub New(ByVal directInput As DirectInput)
            display = XOpenDisplay(IntPtr.Zero)
        End Sub

        ''' <summary>With no X display every key reads as released.</summary>
        Public Function GetCurrentState() As KeyboardState
            Dim keys(31) As Byte
            ' XQueryKeymap reads the keyboard whichever window has focus, so in this stub keys
            ' count even while the game window is in the background. SlimDX at the Foreground
            ' level reports keys only while the window has focus.
            If display <> IntPtr.Zero Then XQueryKeymap(display, keys)
            Dim held(255) As Boolean
            For i As Integer = 0 To KeyCodes.Length - 1
                held(KeyOrder(i)) = (keys(KeyCodes(i) \ 8) And (1 << (KeyCodes(i) Mod 8))) <> 0
            Next
            Return New KeyboardState(held)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If display <> IntPtr.Zero Then XCloseDisplay(display)
            display = IntPtr.Zero
        End Sub
    End Class

    Public Class MouseState
        Private ReadOnly buttons As MouseButtons

        Friend Sub New(ByVal buttons As MouseButtons)
            Me.buttons = buttons
        End Sub

        ''' <summary>Button 0 is the left, 1 the right and 2 the middle.</summary>
        Public Function IsPressed(ByVal button As Integer) As Boolean
            ' Only buttons 0 to 2 exist here and any other number throws, whereas SlimDX's mouse
            ' state holds up to eight buttons.
            Dim flags() As MouseButtons = {MouseButtons.Left, MouseButtons.Right, MouseButtons.Middle}
            Return (buttons And flags(button)) <> 0
        End Function
    End Class

    Public Class Mouse
        Inherits InputDevice
        Public Sub New(ByVal directInput As DirectInput)
        End Sub

        Public Function GetCurrentState() As MouseState
            Return New MouseState(Control.MouseButtons)
        End Function
    End Class

    ''' <summary>ObjectType holds 2 (an absolute axis) and the axis number from bit 8 up.</summary>
    Public Class DeviceObjectInstance
        Public ReadOnly ObjectType As Integer

        Friend Sub New(ByVal objectType As Integer)
            Me.ObjectType = objectType
        End Sub
    End Class

    Public Class ObjectProperties
        Private ReadOnly ranges(,) As Integer
        Private ReadOnly axis As Integer

        Friend Sub New(ByVal ranges(,) As Integer, ByVal axis As Integer)
            Me.ranges = ranges
            Me.axis = axis
        End Sub

        Public Sub SetRange(ByVal lowerBound As Integer, ByVal upperBound As Integer)
            ranges(axis, 0) = lowerBound
            ranges(axis, 1) = upperBound
        End Sub
    End Class

    Public Class JoystickState
        Public X As Integer
        Public Y As Integer
        Friend Buttons(127) As Boolean

        Public Function GetButtons() As Boolean()
            Return Buttons
        End Function
    End Class

    Public Class Joystick
        Inherits InputDevice
        Private ReadOnly device As DeviceInstance
        ''' <summary>Lower and upper bound of the X (0) and Y (1) axes.</summary>
        Private ReadOnly ranges(,) As Integer = {{0, 65535}, {0, 65535}}

        Public Sub New(ByVal directInput As DirectInput, ByVal instanceGuid As Guid)
            device = DirectInput.AttachedJoysticks.Find(Function(d) d.InstanceGuid = instanceGuid)
        End Sub

        Public Function GetObjects() As IList(Of DeviceObjectInstance)
            ' Two absolute axes are listed, and nothing else, whatever joystick is attached,
            ' whereas SlimDX lists each axis, button and other object the device reports.
            Return New DeviceObjectInstance() {New DeviceObjectInstance(2), New DeviceObjectInstance(2 Or 256)}
        End Function

        Public Function GetObjectPropertiesById(ByVal objectId As Integer) As ObjectProperties
            Return New ObjectProperties(ranges, objectId >> 8)
        End Function

        Public Function Poll() As Result
            Return New Result()
        End Function

        ''' <summary>Fills the state with the axes mapped into their ranges and the buttons held.</summary>
        Public Function GetCurrentState(ByVal state As JoystickState) As Result
            state.X = CInt(ranges(0, 0) + (device.X + 1) / 2 * (ranges(0, 1) - ranges(0, 0)))
            state.Y = CInt(ranges(1, 0) + (device.Y + 1) / 2 * (ranges(1, 1) - ranges(1, 0)))
            device.Buttons.CopyTo(state.Buttons, 0)
            Return New Result()
        End Function
    End Class

End Namespace
