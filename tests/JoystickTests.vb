Imports SlimDX.DirectInput

''' <summary>
''' Attaches a joystick to the game's DirectInput list and drives it by setting its axes and buttons
''' while the game loop runs. The harness checks the piece position, rotation, suggestion flag and
''' pause flag through the game's static fields.
''' </summary>
Public Class JoystickTests

    Public Sub New()
        Harness.Start()
    End Sub

    <Fact>
    Public Sub AnAttachedJoystickMovesDropsRotatesPausesAndSuggests()
        Dim stick As New DeviceInstance()
        DirectInput.AttachedJoysticks.Add(stick)
        Try
            ' SetJoysticks has to run after the joystick is added so that JoyAttivo(0) reflects
            ' it.
            SetJoysticks(Window)
            Assert.True(JoyAttivo(0))
            SetField("TypeScreen", 2)
            ' On the options screen, the joystick column for player 0 is only expected to switch
            ' TypeControl to 1 once a joystick is active.
            Assert.True(Click(580, 70, Function() CShort(Item("TypeControl", 0)) = 1))
            NewGame(control:=1)
            SetItem("NPiece", 0, 2)
            Dim x As Short = CShort(Item("XPiece", 0))
            stick.X = -1
            ' One step left is 18 pixels, the same cell size PlaceSquare uses.
            Assert.True(RunUntil(Function() CShort(Item("XPiece", 0)) = x - 18))
            stick.X = 0
            Dim y As Short = CShort(Item("YPiece", 0))
            stick.Y = 1
            ' The test uses >= rather than = because the piece can also fall by itself while the
            ' stick is held down.
            Assert.True(RunUntil(Function() CShort(Item("YPiece", 0)) >= y + 36))
            stick.Y = 0
            stick.Buttons(0) = True
            Assert.True(RunUntil(Function() CShort(Item("RPiece", 0)) = 1))
            stick.Buttons(0) = False
            stick.Buttons(6) = True
            Assert.True(RunUntil(Function() Item("IsSuggest", 0)))
            stick.Buttons(6) = False
            stick.Buttons(4) = True
            Assert.True(RunUntil(Function() Field("IsPause")))
            stick.Buttons(4) = False
            RunFrames(2)
        Finally
            ' The game state is static and shared by every test, so this restores it even when an
            ' assert fails.
            DirectInput.AttachedJoysticks.Clear()
            JoyAttivo(0) = False
            SetField("IsPause", False)
            SetItem("IsSuggest", 0, False)
        End Try
    End Sub

End Class
