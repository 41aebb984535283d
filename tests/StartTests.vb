''' <summary>
''' Checks the path from the title screen into the menu and from the menu into a game, including the
''' cursor visibility and the option defaults read at start.
''' </summary>
Public Class StartTests

    Public Sub New()
        Harness.Start()
    End Sub

    <Fact>
    Public Sub TitleOpensTheMenuOnSpaceWithTheOptionsRead()
        ' StartTetrix4 runs as Run's action, and Run's timer ends it through an exception once
        ' Counter2 drops below -2000.
        Assert.True(Run(Function() CShort(Field("Counter2")) < -2000, AddressOf Game.StartTetrix4, 10))
        Assert.True(PressKey("space", Function() CShort(Field("TypeScreen")) = 1))
        Assert.True(Game.IsCursorVisible)
        ' These are the control and CPU levels expected once the options have been read at start.
        Assert.Equal(New Short() {0, 2, 2, 2}, Field("TypeControl"))
        Assert.Equal(New Short() {0, 0, 1, 2}, Field("CPULevel"))
    End Sub

    <Fact>
    Public Sub MenuLightsTheItemUnderTheMouseAndOpensIt()
        SetField("TypeScreen", 1)
        ' MoveMouse runs two frames, which is enough for the menu to light item 1 under the
        ' pointer.
        MoveMouse(500, 360)
        Assert.Equal(1S, Field("NMOn"))
        Assert.True(Click(500, 360, Function() CShort(Field("TypeScreen")) = 2))
        SetField("TypeScreen", 1)
        Assert.True(Click(300, 230, Function() CShort(Field("TypeScreen")) = 3))
        Assert.True(Field("IsStart"))
        ' Starting a game hides the cursor, which was visible on the menu.
        Assert.False(Game.IsCursorVisible)
    End Sub

End Class
