Imports System.Reflection
Imports System.Runtime.InteropServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program as it starts itself, runs frames of its own loop, presses keys and buttons on
''' the X display, and reads or sets the game's private state.
''' </summary>
Public Module Harness

    Private Class StopLoop
        Inherits Exception
    End Class

    <DllImport("libX11.so.6")>
    Private Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")>
    Private Function XStringToKeysym(ByVal name As String) As IntPtr
    End Function
    <DllImport("libX11.so.6")>
    Private Function XKeysymToKeycode(ByVal display As IntPtr, ByVal keysym As IntPtr) As Byte
    End Function
    <DllImport("libX11.so.6")>
    Private Function XFlush(ByVal display As IntPtr) As Integer
    End Function
    <DllImport("libXtst.so.6")>
    Private Function XTestFakeKeyEvent(ByVal display As IntPtr, ByVal keycode As Integer, ByVal press As Boolean, ByVal delay As IntPtr) As Integer
    End Function
    <DllImport("libXtst.so.6")>
    Private Function XTestFakeButtonEvent(ByVal display As IntPtr, ByVal button As Integer, ByVal press As Boolean, ByVal delay As IntPtr) As Integer
    End Function
    <DllImport("libXtst.so.6")>
    Private Function XTestFakeMotionEvent(ByVal display As IntPtr, ByVal screen As Integer, ByVal x As Integer, ByVal y As Integer, ByVal delay As IntPtr) As Integer
    End Function

    Private ReadOnly Flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static
    Private display As IntPtr

    Public ReadOnly Property Window As Form
        Get
            Return Global.Tetrix4.My.MyProject.Forms.Form1
        End Get
    End Property

    ''' <summary>Shows the window once, which sets the game going, and waits for the title.</summary>
    Public Sub Start()
        If display <> IntPtr.Zero Then Return
        display = XOpenDisplay(IntPtr.Zero)
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException)
        Run(Function() True, AddressOf Window.Show, 10)
    End Sub

    ''' <summary>Runs the game's loop until the condition holds, and tells whether it came to hold in time.</summary>
    Public Function RunUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Double = 5) As Boolean
        Return Run(condition, Sub() Invoke("LoopGame"), seconds)
    End Function

    ''' <summary>Runs the loop for a number of whole frames, counted by the game's frame counter.</summary>
    Public Sub RunFrames(ByVal count As Integer)
        Dim last As Object = Field("Counter1")
        RunUntil(Function()
                     If Not Field("Counter1").Equals(last) Then
                         last = Field("Counter1")
                         count -= 1
                     End If
                     Return count <= 0
                 End Function)
    End Sub

    Public Function Run(ByVal condition As Func(Of Boolean), ByVal action As Action, ByVal seconds As Double) As Boolean
        Dim met As Boolean = False
        Dim limit As Date = Now.AddSeconds(seconds)
        Using clock As New Timer With {.Interval = 1}
            AddHandler clock.Tick, Sub()
                                       met = condition()
                                       If met Or Now > limit Then
                                           clock.Stop()
                                           Throw New StopLoop()
                                       End If
                                   End Sub
            clock.Start()
            Try
                action()
            Catch ex As StopLoop
            Catch ex As TargetInvocationException When TypeOf ex.InnerException Is StopLoop
            End Try
        End Using
        Return met
    End Function

    ''' <summary>Holds an X key (by its keysym name) until the condition holds, then lets it go.</summary>
    Public Function PressKey(ByVal name As String, ByVal condition As Func(Of Boolean)) As Boolean
        Dim code As Integer = XKeysymToKeycode(display, XStringToKeysym(name))
        XTestFakeKeyEvent(display, code, True, IntPtr.Zero)
        XFlush(display)
        Dim met As Boolean = RunUntil(condition)
        XTestFakeKeyEvent(display, code, False, IntPtr.Zero)
        XFlush(display)
        RunFrames(2)
        Return met
    End Function

    ''' <summary>Puts the pointer on a point of the window.</summary>
    Public Sub MoveMouse(ByVal x As Integer, ByVal y As Integer)
        Dim p As Point = Window.PointToScreen(New Point(x, y))
        XTestFakeMotionEvent(display, -1, p.X, p.Y, IntPtr.Zero)
        XFlush(display)
        RunFrames(2)
    End Sub

    ''' <summary>Clicks the left button on a point of the window and waits for the condition.</summary>
    Public Function Click(ByVal x As Integer, ByVal y As Integer, ByVal condition As Func(Of Boolean), Optional ByVal seconds As Double = 5) As Boolean
        MoveMouse(x, y)
        XTestFakeButtonEvent(display, 1, True, IntPtr.Zero)
        XFlush(display)
        Dim met As Boolean = RunUntil(condition, seconds)
        XTestFakeButtonEvent(display, 1, False, IntPtr.Zero)
        XFlush(display)
        RunFrames(2)
        Return met
    End Function

    Public Function Invoke(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GetType(Game).GetMethod(name, Flags).Invoke(Nothing, args)
    End Function

    Public Function Field(ByVal name As String) As Object
        Return GetType(Game).GetField(name, Flags).GetValue(Nothing)
    End Function

    Public Sub SetField(ByVal name As String, ByVal value As Object)
        Dim f As FieldInfo = GetType(Game).GetField(name, Flags)
        f.SetValue(Nothing, Convert.ChangeType(value, f.FieldType))
    End Sub

    ''' <summary>Runs a test that writes opzioni.dat, and puts the file back afterwards.</summary>
    Public Sub KeepingTheOptionsFile(ByVal test As Action)
        Dim file As String = Perc2 & "opzioni.dat"
        Dim saved() As Byte = IO.File.ReadAllBytes(file)
        Try
            test()
        Finally
            IO.File.WriteAllBytes(file, saved)
        End Try
    End Sub

    ''' <summary>Cells of a player's board, indexed (column, row, player).</summary>
    Public ReadOnly Property Board As Integer(,,)
        Get
            Return DirectCast(Field("TabPieces"), Integer(,,))
        End Get
    End Property

    ''' <summary>An element of one of the game's per-player arrays.</summary>
    Public Function Item(ByVal name As String, ByVal player As Integer) As Object
        Return DirectCast(Field(name), Array).GetValue(player)
    End Function

    Public Sub SetItem(ByVal name As String, ByVal player As Integer, ByVal value As Object)
        Dim a As Array = DirectCast(Field(name), Array)
        a.SetValue(Convert.ChangeType(value, a.GetType().GetElementType()), player)
    End Sub

    ''' <summary>
    ''' A new game of the given type, every player on the given control, the first piece set and
    ''' the start overlay passed.
    ''' </summary>
    Public Sub NewGame(Optional ByVal typeGame As Integer = 0, Optional ByVal control As Integer = 0)
        SetField("TypeGame", typeGame)
        SetField("SelRounds", If(typeGame = 0, 0, -1))
        SetField("SelTime", If(typeGame = 1, 0, -1))
        SetField("SelLines", If(typeGame = 2, 0, -1))
        For p As Integer = 0 To 3
            SetItem("TypeControl", p, control)
        Next
        SetField("SelSet", New Boolean() {True, False})
        Game.StartNewPart()
        SetField("TypeScreen", 3)
        SetField("IsStart", False)
    End Sub

    ''' <summary>Puts player 0's current piece where it is asked: the square fills grid columns c, c + 1 and rows r, r + 1.</summary>
    Public Sub PlaceSquare(ByVal column As Integer, ByVal row As Integer)
        SetItem("NPiece", 0, 0)
        SetItem("RPiece", 0, 0)
        SetItem("XPiece", 0, (column - 7) * 18 + 18)
        SetItem("YPiece", 0, (row - 24) * 18 + 360)
    End Sub

End Module
