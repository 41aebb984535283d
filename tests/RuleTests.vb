''' <summary>
''' Checks how saved options are read back, how typed keys become name text, and that the timed-game
''' countdown has a floor. Tests call Game methods directly and read state through the Harness, so
''' options-file changes are undone afterwards.
''' </summary>
Public Class RuleTests

    Public Sub New()
        Harness.Start()
    End Sub

    <Fact>
    Public Sub AJoystickPlayerWithNoJoystickPlaysByKeyboardAfterLoadingAndNoFileKeepsTheOptions()
        ' The options file is written and deleted here, so its bytes are put back whatever
        ' happens.
        KeepingTheOptionsFile(Sub()
                                  SetItem("TypeControl", 2, 1)
                                  Game.SaveOptions()
                                  Game.LoadOptions()
                                  ' A joystick setting for player 2 is expected to come back from
                                  ' the file as keyboard (0) when no joystick is active.
                                  Assert.Equal(0S, Item("TypeControl", 2))
                                  ' With no options file, LoadOptions is expected to leave the
                                  ' current values as they are, so the 2 set next survives.
                                  IO.File.Delete(Perc2 & "opzioni.dat")
                                  SetItem("TypeControl", 2, 2)
                                  Game.LoadOptions()
                                  Assert.Equal(2S, Item("TypeControl", 2))
                              End Sub)
    End Sub

    <Fact>
    Public Sub NamesTakeShiftedLettersAndDigitsAndBackspaceStopsAtEmpty()
        Dim name As String = ""
        ' Backspace on an empty name must leave it empty rather than fail.
        Init.KeyboardStateNow(SlimDX.DirectInput.Key.Backspace) = True
        Game.KeyToString(name)
        Init.KeyboardStateNow(SlimDX.DirectInput.Key.Backspace) = False
        Assert.Equal("", name)
        ' Shift is set only in the previous-frame state, yet it still counts as held. G and 5
        ' pressed together are expected to give "5G".
        Init.KeyboardStateOld(SlimDX.DirectInput.Key.RightShift) = True
        Init.KeyboardStateNow(SlimDX.DirectInput.Key.G) = True
        Init.KeyboardStateNow(SlimDX.DirectInput.Key.D5) = True
        Game.KeyToString(name)
        Init.KeyboardStateOld(SlimDX.DirectInput.Key.RightShift) = False
        Init.KeyboardStateNow(SlimDX.DirectInput.Key.G) = False
        Init.KeyboardStateNow(SlimDX.DirectInput.Key.D5) = False
        Assert.Equal("5G", name)
    End Sub

    <Fact>
    Public Sub TheCountdownStopsAtZero()
        NewGame(1)
        SetField("MinGame", 0)
        SetField("SecGame", 0)
        ' Sixty-one ticks from 0:00 would pass a full minute if the countdown wrapped. The
        ' expected 0:00 shows it stops instead.
        For i As Integer = 1 To 61
            Game.SetTimeGame()
        Next
        Assert.Equal({0S, 0S}, {CShort(Field("MinGame")), CShort(Field("SecGame"))})
    End Sub

End Class
