Imports System.IO

''' <summary>
''' Drives the options screen, in-game keys and screenshots by faking X key presses and mouse
''' clicks, and waits on the game's fields after each one. The options test finishes by reloading
''' the file to prove that OK wrote what was edited.
''' </summary>
Public Class ScreenTests

    Public Sub New()
        Harness.Start()
    End Sub

    ''' <summary>
    ''' Reads player 0's name from the per-player NamesPlayer array.
    ''' </summary>
    Private Shared Function Name0() As String
        Return CStr(Item("NamesPlayer", 0))
    End Function

    <Fact>
    Public Sub OptionsEditNamesControlsGameAndSetsAndOkKeepsThem()
        KeepingTheOptionsFile(AddressOf EditAndKeepOptions)
    End Sub

    Private Shared Sub EditAndKeepOptions()
        SetField("TypeScreen", 2)
        SetItem("NamesPlayer", 0, "")
        ' Clicking a name opens it for editing: NGModify becomes the player index, here 0.
        Assert.True(Click(100, 70, Function() CShort(Field("NGModify")) = 0))
        Assert.True(PressKey("b", Function() Name0() = "b"))
        Assert.True(PressKey("KP_7", Function() Name0() = "b7"))
        ' The apostrophe key is expected to add "à" to the name.
        Assert.True(PressKey("apostrophe", Function() Name0() = "b7à"))
        Assert.True(PressKey("space", Function() Name0() = "b7à "))
        Assert.True(PressKey("BackSpace", Function() Name0() = "b7à"))
        ' Return closes editing, with NGModify going back to -1.
        Assert.True(PressKey("Return", Function() CShort(Field("NGModify")) = -1))

        ' This column is expected to set both player 1's control to 2 and their CPU level to 2.
        Assert.True(Click(950, 154, Function() CShort(Item("CPULevel", 1)) = 2 And CShort(Item("TypeControl", 1)) = 2))
        Assert.True(Click(460, 154, Function() CShort(Item("TypeControl", 1)) = 0))
        ' With no joystick attached, the click must not pick joystick control. The 0.3-second
        ' limit keeps the expected failure short.
        Assert.False(Click(580, 154, Function() CShort(Item("TypeControl", 1)) = 1, 0.3), "no joystick is attached")
        ' Picking the lines game sets SelLines to 2, and the other two selections are cleared to
        ' -1 (checked next).
        Assert.True(Click(780, 566, Function() CShort(Field("TypeGame")) = 2 And CShort(Field("SelLines")) = 2))
        Assert.Equal({-1S, -1S}, {CShort(Field("SelRounds")), CShort(Field("SelTime"))})

        SetField("SelSet", New Boolean() {True, False})
        Assert.True(Click(600, 680, Function() CType(Field("SelSet"), Boolean())(1)))
        Assert.True(Click(100, 680, Function() Not CType(Field("SelSet"), Boolean())(0)))
        ' Set 0 is now off, so clicking set 1 again must leave it on. The expected {False, True}
        ' shows the last chosen set cannot be turned off.
        Click(600, 680, Function() False, 0.3)
        Assert.Equal({False, True}, Field("SelSet"))

        ' OK goes back to the menu (TypeScreen 1). The reload below confirms it also saved the
        ' options.
        Assert.True(Click(512, 740, Function() CShort(Field("TypeScreen")) = 1))
        ' The values are cleared in memory first, so the asserts after LoadOptions can only pass
        ' if they came from the file.
        SetItem("NamesPlayer", 0, "")
        SetField("TypeGame", 0)
        SetField("SelSet", New Boolean() {True, False})
        Game.LoadOptions()
        Assert.Equal("b7à", Name0())
        Assert.Equal(2S, Field("TypeGame"))
        Assert.Equal(2S, Field("SelLines"))
        Assert.Equal({False, True}, Field("SelSet"))
    End Sub

    <Fact>
    Public Sub GameKeysBlinkTheSuggestionPauseQuitAndTurnTheSoundOff()
        NewGame()
        Assert.True(PressKey("F1", Function() Item("IsSuggest", 0)))
        ' F1 toggles player 0's suggestion and F4 toggles player 3's.
        Assert.True(PressKey("F4", Function() Item("IsSuggest", 3)))
        Assert.True(PressKey("F1", Function() Not Item("IsSuggest", 0)))
        Assert.True(PressKey("p", Function() Field("IsPause")))
        Dim y As Short = CShort(Item("YPiece", 0))
        ' Even with CountPiece set to 54, the piece must not move while the game is paused.
        SetItem("CountPiece", 0, 54)
        RunFrames(3)
        Assert.Equal(y, Item("YPiece", 0))
        Assert.True(PressKey("p", Function() Not Field("IsPause")))
        Assert.True(PressKey("F5", Function() Not Field("IsSound")))
        ' The test expects Counter4 to be above zero once the sound has been turned off.
        Assert.True(CShort(Field("Counter4")) > 0)
        Assert.True(PressKey("F5", Function() Field("IsSound")))
        Assert.True(PressKey("Escape", Function() Field("IsEsc")))
        Assert.True(PressKey("Return", Function() CShort(Field("TypeScreen")) = 1))
    End Sub

    <Fact>
    Public Sub F12SavesTheFrameAsAPng()
        Dim folder As String = Path.Combine(Application.StartupPath, "ScreenShots")
        ' Old screenshots are removed first so that only a file from this F12 press can satisfy
        ' the wait.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        SetField("TypeScreen", 1)
        Assert.True(PressKey("F12", Function() Directory.Exists(folder) AndAlso Directory.GetFiles(folder, "*.png").Length > 0))
        Using image As New Bitmap(Directory.GetFiles(folder, "*.png")(0))
            ' The saved PNG has the game's full 1024×768 frame size.
            Assert.Equal(New Size(1024, 768), image.Size)
        End Using
        Directory.Delete(folder, True)
    End Sub

End Class
