''' <summary>
''' Drives the game frame by frame without a display and checks piece movement, gravity, locking and
''' scoring, line clears, the level, timed and lines games, CPU steering and blocked moves. Each
''' test starts from NewGame, sets the game's state through Item, SetItem, Field, SetField and
''' Board, then steps it with Frame. Frame runs the loop's own order: the held key value goes into
''' KOldPlayer, pieces move, the clock advances, and Counter1 steps. The constructor calls
''' Harness.Start before every test, since xUnit builds a new instance of the class for each Fact.
''' The tests read a Board value of 9999 as an empty cell and columns 6 to 15 as the field.
''' </summary>
Public Class GameTests

    Public Sub New()
        Harness.Start()
    End Sub

    ''' <summary>Fills a board row but for the given columns.</summary>
    Private Shared Sub FillRow(ByVal row As Integer, ByVal ParamArray gaps() As Integer)
        ' Each cell of columns 6 to 15 not named in gaps gets 16, so the row is full apart from
        ' the gaps and counts as filled against the 9999 of an empty cell.
        For c As Integer = 6 To 15
            If Array.IndexOf(gaps, c) < 0 Then Board(c, row, 0) = 16
        Next
    End Sub

    ''' <summary>Locks player 0's square into the bottom row, which it fills.</summary>
    Private Shared Sub ClearTheBottomRow()
        ' Row 25 is left open only at columns 6 and 7, which the square fills once PlaceSquare(6,
        ' 24) sets it over columns 6 and 7 of rows 24 and 25. The lock test checks those same four
        ' cells, and Frame(4) locks it the way every lock test here does.
        FillRow(25, 6, 7)
        PlaceSquare(6, 24)
        Frame(4)
    End Sub

    ''' <summary>One frame of the game as the loop runs it, without the display.</summary>
    Private Shared Sub Frame(Optional ByVal held As Byte = 0)
        SetItem("KOldPlayer", 0, held)
        Game.MovePiecePlayers()
        Game.SetTimeGame()
        ' The And 255 wraps Counter1 as the loop does: 255 + 1 gives 256, and 256 And 255 is 0.
        SetField("Counter1", (CInt(Field("Counter1")) + 1) And 255)
    End Sub

    <Fact>
    Public Sub KeyboardPlayersMoveAndRotateWithTheirKeys()
        NewGame()
        ' Rows are players 0 to 3 and columns are left, right and rotate, named as X keysyms;
        ' PressKey holds a key until its condition is met.
        Dim keys(,) As String = {{"Left", "Right", "Control_R"}, {"a", "d", "Control_L"}, {"j", "l", "n"}, {"KP_4", "KP_6", "KP_0"}}
        For p As Integer = 0 To 3
            Dim player As Integer = p
            SetItem("NPiece", p, 2)
            Dim x As Short = CShort(Item("XPiece", p))
            ' A column is 18 units of XPiece, so left must reach x - 18 and right must bring the
            ' piece back to x.
            Assert.True(PressKey(keys(p, 0), Function() CShort(Item("XPiece", player)) = x - 18), "left " & p)
            Assert.True(PressKey(keys(p, 1), Function() CShort(Item("XPiece", player)) = x), "right " & p)
            Assert.True(PressKey(keys(p, 2), Function() CShort(Item("RPiece", player)) = 1), "rotate " & p)
        Next
        Dim downKeys() As String = {"Down", "z", "m", "KP_2"}
        For p As Integer = 0 To 3
            Dim player As Integer = p
            Dim y As Short = CShort(Item("YPiece", p))
            ' Down only has to drop the piece at least two cells of 18, so the test passes whether
            ' it falls 36 or further while the key is held.
            Assert.True(PressKey(downKeys(p), Function() CShort(Item("YPiece", player)) >= y + 36), "down " & p)
        Next
    End Sub

    <Fact>
    Public Sub GravityStepsThePieceAndALockScoresAndBringsTheNextPiece()
        NewGame()
        Dim y As Short = CShort(Item("YPiece", 0))
        ' With CountPiece set to 54, a single frame brings the gravity step, which moves the piece
        ' down one cell of 18.
        SetItem("CountPiece", 0, 54)
        Frame()
        Assert.Equal(y + 18S, Item("YPiece", 0))

        PlaceSquare(6, 24)
        Dim nextPiece As Short = CShort(Item("NextPiece", 0))
        Frame(4)
        ' The lock scores 60, and the same score shows as the text "60". The next piece becomes
        ' NPiece and starts again at YPiece 0, and the square's cells take the values 5 to 8.
        Assert.Equal(60, Item("PuntiPlayer", 0))
        Assert.Equal("60", Item("PtPiePlayer", 0))
        Assert.Equal(nextPiece, Item("NPiece", 0))
        Assert.Equal(0S, Item("YPiece", 0))
        Assert.Equal({5, 6, 7, 8}, {Board(6, 24, 0), Board(7, 24, 0), Board(6, 25, 0), Board(7, 25, 0)})
    End Sub

    <Fact>
    Public Sub FullRowsFlashGoAndScoreByTheirCount()
        NewGame()
        FillRow(25, 6, 7)
        FillRow(24, 6, 7)
        ' A lone block at column 9 of row 23 shows the rows above coming down: after rows 24 and
        ' 25 clear, it must land in row 25 and leave row 24 empty.
        Board(9, 23, 0) = 16
        PlaceSquare(6, 24)
        Frame(4)
        ' YLineComplete holds the top full row while the rows flash; after sixty frames the flash
        ' is over, so it is back at 0 and the two lines have scored.
        Assert.Equal(24S, Item("YLineComplete", 0))
        For i As Integer = 1 To 60
            Frame()
        Next
        Assert.Equal(0S, Item("YLineComplete", 0))
        Assert.Equal("DOPPIA 500", Item("PtPiePlayer", 0))
        Assert.Equal(2S, Item("LinesPlayer", 0))
        Assert.True(CInt(Item("PuntiPlayer", 0)) > 500)
        Assert.True(Board(9, 25, 0) < 9999, "the rows above come down")
        Assert.Equal(9999, Board(9, 24, 0))
    End Sub

    <Fact>
    Public Sub ALockInTheRowsAboveTheFieldEndsThatPlayersGame()
        NewGame()
        ' Column 6 is filled from row 6 down, so the square placed at row 4 can only lock above
        ' the field.
        For r As Integer = 6 To 25
            Board(6, r, 0) = 16
        Next
        PlaceSquare(6, 4)
        Frame(4)
        Assert.True(Item("IsGameOver", 0))
        Assert.False(Item("IsGameOver", 1))
    End Sub

    <Fact>
    Public Sub CpuPlayersSteerTheirPiecesToThePlaceChosenForThem()
        ' Each of the three CPU levels runs in a fresh game with control set to 2. SetMoveCPU
        ' gives every player a target column and rotation, read from column 0 of XtoPiece and
        ' RtoPiece.
        For level As Integer = 0 To 2
            NewGame(control:=2)
            For p As Integer = 0 To 3
                SetItem("CPULevel", p, level)
                Game.SetMoveCPU(p)
            Next
            Dim targetX(3) As Short, targetR(3) As Short, lastX(3) As Short, lastR(3) As Short, index(3) As Integer
            For p As Integer = 0 To 3
                targetX(p) = DirectCast(Field("XtoPiece"), Short(,))(p, 0)
                targetR(p) = DirectCast(Field("RtoPiece"), Short(,))(p, 0)
                index(p) = CInt(Item("IndexPiece", p))
            Next
            For i As Integer = 1 To 600
                For p As Integer = 0 To 3
                    ' Position and rotation are recorded only while the first piece is still in
                    ' play. After 600 frames, lastX and lastR therefore hold where it locked, and
                    ' the changed IndexPiece proves that it did lock.
                    If CInt(Item("IndexPiece", p)) = index(p) Then
                        lastX(p) = CShort(Item("XPiece", p))
                        lastR(p) = CShort(Item("RPiece", p))
                    End If
                Next
                Game.MovePiecePlayers()
                SetField("Counter1", (CInt(Field("Counter1")) + 1) And 255)
            Next
            For p As Integer = 0 To 3
                Assert.NotEqual(index(p), CInt(Item("IndexPiece", p)))
                Assert.Equal(targetX(p), lastX(p))
                Assert.Equal(targetR(p), lastR(p))
            Next
        Next
    End Sub

    <Fact>
    Public Sub LevelGameAsksForLinesRanksFinishersAndMovesOnToTheNextLevel()
        NewGame()
        ' A level game asks for 5 lines at first. With 1 left, clearing a single row completes the
        ' level in first place.
        Assert.Equal(5S, Item("LMancPlayer", 0))
        SetItem("LMancPlayer", 0, 1)
        ClearTheBottomRow()
        Assert.True(Item("IsLevelComplete", 0))
        Assert.Equal(1S, Item("FinalPos", 0))
        For p As Integer = 1 To 3
            SetItem("IsGameOver", p, True)
        Next
        Frame()
        Assert.True(Field("IsEnd"))

        ' With Counter3 at 0 and Space held, the end screen moves on: the round becomes 2, players
        ' who were out stay out, and 7 lines are asked for.
        SetField("Counter3", 0)
        Init.KeyboardStateNow(SlimDX.DirectInput.Key.Space) = True
        Frame()
        Assert.Equal(2S, Field("NRound"))
        Assert.False(Item("IsLevelComplete", 0))
        Assert.True(Item("IsGameOver", 1))
        Assert.Equal(7S, Item("LMancPlayer", 0))

        SetField("RoundsToEnd", 10)
        SetField("NRound", 5)
        SetField("IsStart", False)
        SetField("IsEnd", True)
        Frame()
        Assert.Equal(6S, Field("NRound"))
        Assert.Equal({0, 0, 0, 0, 9999}, {Board(6, 22, 0), Board(7, 22, 0), Board(8, 22, 0), Board(9, 22, 0), Board(10, 22, 0)})

        SetField("RoundsToEnd", 6)
        SetField("IsStart", False)
        SetField("IsEnd", True)
        Frame()
        ' Space is let go only after the last frame, because KeyboardStateNow belongs to Init and
        ' not to this test.
        Init.KeyboardStateNow(SlimDX.DirectInput.Key.Space) = False
        Assert.Equal(1S, Field("TypeScreen"))
    End Sub

    <Fact>
    Public Sub LaterLevelsAddBlocksOrRaiseGarbageRowsAfterLocks()
        NewGame()
        ' From round 11, a lock with CounterLL at 9 adds blocks: the square's four cells plus one
        ' more give the five cells counted.
        SetField("NRound", 11)
        SetItem("CounterLL", 0, 9)
        PlaceSquare(6, 24)
        Frame(4)
        Dim filled As Integer = 0
        For c As Integer = 6 To 15
            For r As Integer = 6 To 25
                If Board(c, r, 0) < 9999 Then filled += 1
            Next
        Next
        Assert.Equal(5, filled)

        NewGame()
        ' From round 16, a lock with CounterLL at 6 raises a garbage row instead. The stack moves
        ' up so that row 23 is filled, and the new bottom row has from 2 to 10 gaps.
        SetField("NRound", 16)
        SetItem("CounterLL", 0, 6)
        PlaceSquare(6, 24)
        Frame(4)
        Assert.True(Board(6, 23, 0) < 9999, "the stack goes up a row")
        Dim gaps As Integer = 0
        For c As Integer = 6 To 15
            If Board(c, 25, 0) = 9999 Then gaps += 1
        Next
        Assert.InRange(gaps, 2, 10)
    End Sub

    <Fact>
    Public Sub TimedGameCountsDownAndRanksThePlayersByPoints()
        ' Mode 1 is the timed game and starts at 3 minutes; 60 frames take one second off, leaving
        ' 2:59.
        NewGame(1)
        Assert.Equal(3S, Field("MinGame"))
        For i As Integer = 1 To 60
            Frame()
        Next
        Assert.Equal({2S, 59S}, {CShort(Field("MinGame")), CShort(Field("SecGame"))})
        SetField("MinGame", 0)
        SetField("SecGame", 0)
        ' With the time at 0:00, the points 30, 90, 10 and 60 rank the players 3rd, 1st, 4th and
        ' 2nd once CheckLines has seen each of them.
        Dim points() As Integer = {30, 90, 10, 60}
        For p As Integer = 0 To 3
            SetItem("PuntiPlayer", p, points(p))
            Game.CheckLines(p)
        Next
        Frame()
        Assert.True(Field("IsEnd"))
        Assert.Equal(New Short() {3, 1, 4, 2}, Field("FinalPos"))
    End Sub

    <Fact>
    Public Sub LinesGameEndsForAPlayerWhoReachesTheGoalWithAPlace()
        NewGame(2)
        ' At 24 lines, the single row cleared reaches the goal: player 0's game ends in first
        ' place while player 1 plays on.
        SetItem("LinesPlayer", 0, 24)
        ClearTheBottomRow()
        Assert.True(Item("IsLevelComplete", 0))
        Assert.Equal(1S, Item("FinalPos", 0))
        Assert.False(Item("IsLevelComplete", 1))
    End Sub

    <Fact>
    Public Sub BlockedMovesAndRotationsAreUndone()
        NewGame()
        SetItem("NPiece", 0, 1)
        SetItem("RPiece", 0, 1)
        ' Piece 1 turned once is pushed left ten times, which takes it against the wall. One more
        ' try must then leave XPiece unchanged, and a rotation there must be undone, keeping
        ' RPiece at 1.
        For i As Integer = 1 To 10
            Game.TryMoveSx(0)
        Next
        Dim x As Short = CShort(Item("XPiece", 0))
        Game.TryMoveSx(0)
        Assert.Equal(x, Item("XPiece", 0))
        Game.TryRotPiece(0)
        Assert.Equal(1S, Item("RPiece", 0))
    End Sub

End Class
