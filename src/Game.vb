Imports Tetrix4.Init
Imports SlimDX
Imports SlimDX.Direct3D9
Imports SlimDX.DirectInput
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices
Imports System.IO

'VERSION 4.0 for .NET-----08 marzo 2011----------------------------------------
Public Module Game

    '$Region "Variabili Locali"
    Private TypeScreen As Int16
    ''' <summary>
    ''' Counter1 is a frame counter that wraps at 255; it times the blinking of the suggestion ghost
    ''' and lets computer players steer only on odd frames. Counter3 and Counter4 each lose one per
    ''' frame down to zero: Counter3 holds off the end-of-level Space key for 90 frames after a line
    ''' animation, and Counter4 keeps the sound on/off label visible for 60 frames.
    ''' </summary>
    Private Counter1 As Int16
    ''' <summary>
    ''' Vertical position of the title image, lowered by 16 every frame in DrawTitolo; it also
    ''' decides when the title screen may or must give way to the menu.
    ''' </summary>
    Private Counter2 As Int16
    Private Counter3 As Int16
    Private Counter4 As Int16
    ''' <summary>
    ''' Toggled by P or by a joystick pause bit; while set, LoopGame skips piece movement and the
    ''' game clock. It is forced off while the start, end or quit overlays are shown.
    ''' </summary>
    Private IsPause As Boolean
    ''' <summary>
    ''' Quit-confirmation flag, toggled by Escape and kept only on the game screen outside the start
    ''' and end overlays; pressing Return while it is set returns to the menu.
    ''' </summary>
    Private IsEsc As Boolean
    ''' <summary>
    ''' Set by StartLevel so the boards wait behind the goal overlay; Space clears it in
    ''' MovePiecePlayers.
    ''' </summary>
    Private IsStart As Boolean
    ''' <summary>
    ''' Set once all four players are out or finished; Space then starts the next round or returns
    ''' to the menu.
    ''' </summary>
    Private IsEnd As Boolean
    ''' <summary>
    ''' Frames since the last clock tick; SetTimeGame changes the seconds once every 60 calls.
    ''' </summary>
    Private CounterTime As Int16
    ''' <summary>
    ''' MinGame and SecGame form the displayed clock: it counts up in the level and line modes and
    ''' counts down from the chosen minutes in the timed mode, as IsIncTime selects.
    ''' </summary>
    Private MinGame As Int16
    Private SecGame As Int16
    Private IsIncTime As Boolean

    ''' <summary>
    ''' Goal sentence built by SetNames, shown in the top bar and in the start overlay.
    ''' </summary>
    Private TopString As String

    '$Region "Variabili per la pagina OPZIONI"
    Private NMOn As Int16
    ''' <summary>
    ''' Like NMOn above and the NGOn, NROn, NLOn, NTOn and NSOn fields below, this records what the
    ''' mouse is over this frame (-1 or False for nothing); the input code sets it and the drawing
    ''' code reads it only to highlight the hovered item.
    ''' </summary>
    Private IsOnOk As Boolean
    ''' <summary>
    ''' Game mode: 0 plays rounds toward a line quota, 1 plays against a countdown, 2 plays until a
    ''' total line count; the value is saved with the options.
    ''' </summary>
    Private TypeGame As Int16
    Private NGOn As Int16
    ''' <summary>
    ''' Index of the player whose name is being typed on the options screen, or -1; a click on a
    ''' name sets it and Return clears it.
    ''' </summary>
    Private NGModify As Int16
    Private NROn As Int16
    Private NLOn As Int16
    Private NTOn As Int16
    Private NSOn As Int16
    ''' <summary>
    ''' SelRounds, SelLines and SelTime hold option indices 0..3, and only the one matching TypeGame
    ''' is kept; SetOptions sets the other two to -1. SetNames turns the kept index into 5/10/15/20
    ''' rounds, 3/5/10/20 minutes or 25/50/100/200 lines.
    ''' </summary>
    Private SelRounds As Int16
    ''' <summary>
    ''' Current round, counted from 1. Rounds 6 to 10 start with preset blocks from SetLevels, and
    ''' rounds above 10 also run SetLastLevels after each landing.
    ''' </summary>
    Private NRound As Int16
    Private SelLines As Int16
    Private SelTime As Int16
    ''' <summary>
    ''' Total lines a player needs in mode 2 before its board counts as finished.
    ''' </summary>
    Private LinesToWin As Int16
    Private RoundsToEnd As Int16
    ''' <summary>
    ''' Width in pixels of the last DrawString call, added up glyph by glyph in DrawC and reset at
    ''' the start of each call.
    ''' </summary>
    Private XEndText As Int16
    Private Xprova As Int16

    '$Region "Variabili per la pagina GIOCATORI"
    Private CurrPos As Int16
    Private IndexP As Int16

    '$Region "Grafica e suoni"
    Private SpriteTitolo As Texture
    ''' <summary>
    ''' A 1×1 texture that DrawMaschera stretches and tints; the alpha of the tint sets how dark the
    ''' overlay panel is.
    ''' </summary>
    Private SpriteMask As Texture
    ''' <summary>
    ''' Strip of 18-pixel tiles, 288 pixels wide in LoadGraphics, so the low nibble of a cell value
    ''' (0..15) selects its source column at tile×18.
    ''' </summary>
    Private SpritePezzi As Texture
    Private SpriteRect As Texture
    Private SpriteBar As Texture
    Private SpriteGioc As Texture
    Private SpriteC As Texture
    Private SpriteCursor As Texture
    ''' <summary>
    ''' Off-screen copy of the background picture that DrawSfondo blits onto the back buffer each
    ''' frame.
    ''' </summary>
    Private SurfaceSfondo As Surface
    Private backB As Surface

    ''' <summary>
    ''' Flipped by F5 during play; while False, PlaySounds does nothing.
    ''' </summary>
    Private IsSound As Boolean

    ''' <summary>
    ''' When set, LoopGame draws SpriteCursor at the mouse position after everything else; it is
    ''' cleared on entering a game and set again on returning to the menu.
    ''' </summary>
    Public IsCursorVisible As Boolean
    ''' <summary>
    ''' Mouse position in client coordinates, refreshed once per frame; every hit test in SetMenu
    ''' and SetOptions reads it.
    ''' </summary>
    Public pPoint As Point
    Public messg As String


    Public dinput As New SlimDX.DirectInput.DirectInput()
    Public cooperativeLevel As CooperativeLevel
    Public direct3D As New SlimDX.Direct3D9.Direct3D()

    '$Region "Punteggio per le linee multiple"
    Private PtLines(6) As Int16

    ''' <summary>
    ''' Scratch copies of one board for the placement scoring in SetMoveCPU and PieceEnd. A neighbor
    ''' that has been counted is overwritten with 9999, so it cannot score twice.
    ''' </summary>
    Private TabPiecesP(21, 31) As Int32
    Private TabPiecesH(21, 31) As Int32
    ''' <summary>
    ''' Which piece sets feed MakeRandomPieces: entry 0 covers pieces 0..6 and entry 1 covers pieces
    ''' 7..24. SetOptions never lets both become False.
    ''' </summary>
    Private SelSet(1) As Boolean

    '$Region "Dati dei caratteri"
    Private Xbmp(5) As Int16
    ''' <summary>
    ''' Font metrics for six text sizes, all filled by LoadDtChrs: Xbmp and Ybmp give each glyph
    ''' texture's size, ChrW and ChrH the atlas cell, and LrgC(c, size) the drawn width of glyph c,
    ''' where c is the character code minus 32.
    ''' </summary>
    Private Ybmp(5) As Int16
    Private ChrW(5) As Byte
    Private ChrH(5) As Byte
    Private LrgC(255, 5) As Byte

    '$Region "Variabili per i 4 giocatori"
    Private NameInGame(3) As String
    ''' <summary>
    ''' NamesPlayer holds the names typed on the options page, which are saved with the options;
    ''' NameInGame above holds the labels shown in play, which SetNames rebuilds so that computer
    ''' players are labelled with their level.
    ''' </summary>
    Private NamesPlayer(3) As String
    Private PuntiPlayer(3) As Int32
    ''' <summary>
    ''' Text of the floating score message under each board; it stays visible while CounterPtP for
    ''' that player is above zero.
    ''' </summary>
    Private PtPiePlayer(3) As String
    Private CounterPtP(3) As Int16
    ''' <summary>
    ''' Landings counted by SetLastLevels between two of its insertions of extra blocks.
    ''' </summary>
    Private CounterLL(3) As Int16
    Private LinesPlayer(3) As Int16
    ''' <summary>
    ''' Lines still needed to finish the round in mode 0; it stays 0 in the other modes and for
    ''' players who are out.
    ''' </summary>
    Private LMancPlayer(3) As Int16
    ''' <summary>
    ''' Lines cleared in the current chain. CheckLines adds one per cleared row and scores the chain
    ''' through PtLines once no full row is left.
    ''' </summary>
    Private LnCnsPlayer(3) As Int16
    ''' <summary>
    ''' Finishing place shown on a completed board; SetPosition assigns it in finishing order, or
    ''' SetClassPt assigns it by points in the timed mode.
    ''' </summary>
    Private FinalPos(3) As Int16
    Private ColorPlayer(3) As Color
    ''' <summary>
    ''' Key codes indexed as (action, player): action 0 moves left, 1 moves right, 2 drops faster
    ''' and 3 rotates.
    ''' </summary>
    Private KeysPlayer(3, 3) As Int16

    ''' <summary>
    ''' Per-player flag for the blinking ghost of the best placement; F1..F4 and joystick bit 32
    ''' toggle it.
    ''' </summary>
    Private IsSuggest(3) As Boolean

    ''' <summary>
    ''' TypeControl 0 plays from the keyboard, 1 from a joystick and 2 by the computer; CPULevel
    ''' picks the difficulty used by SetMoveCPU and MovePiecePlayers.
    ''' </summary>
    Private TypeControl(3) As Int16 '0 tastiera 1 joystick 2 CPU
    Private CPULevel(3) As Int16 '0 principiante 1 medio 2 esperto
    ''' <summary>
    ''' Frames since a computer player last forced its piece down one row.
    ''' </summary>
    Private CPUCounter(3) As Int16

    ''' <summary>
    ''' KNowPlayer holds the action bits pressed this frame only (1 left, 2 right, 4 down, 8 rotate,
    ''' 16 pause, 32 ghost); KOldPlayer holds the bits held this frame, against which the next
    ''' frame's presses are detected.
    ''' </summary>
    Private KNowPlayer(3) As Byte
    Private KOldPlayer(3) As Byte

    ''' <summary>
    ''' Frames since the piece last fell one row; when it passes MaxCountPiece, the piece falls 18
    ''' pixels.
    ''' </summary>
    Private CountPiece(3) As Int16

    ''' <summary>
    ''' Gravity delay in frames. StartLevel resets it to 54, and each minute of play shortens it, so
    ''' pieces fall faster.
    ''' </summary>
    Private MaxCountPiece(3) As Int16

    ''' <summary>
    ''' Set when a piece locks, so a drop key still held does not at once force down the new piece;
    ''' releasing the key clears it.
    ''' </summary>
    Private StopDown(3) As Boolean

    ''' <summary>
    ''' IsGameOver is set when a locked piece reaches row 5 and lasts for the whole match;
    ''' IsLevelComplete marks a board that met its goal for the current round.
    ''' </summary>
    Private IsGameOver(3) As Boolean
    Private IsLevelComplete(3) As Boolean

    '$Region "Variabili per il current Piece"
    Private IndexPiece(3) As Int32
    ''' <summary>
    ''' IndexPiece is each player's position in the shared NRandPiece sequence; NextPiece is the
    ''' preview piece, and NPiece (below) is the piece falling now.
    ''' </summary>
    Private NextPiece(3) As Int16
    ''' <summary>
    ''' Piece position in pixels, moved in 18-pixel steps; GetXYPiece turns it into the board cell
    ''' under the top-left corner of the 6×6 template.
    ''' </summary>
    Private XPiece(3) As Int16
    Private YPiece(3) As Int16
    Private NPiece(3) As Int16
    ''' <summary>
    ''' Index of the current rotation in PieceX; rotations marked "-" do not exist for that piece.
    ''' </summary>
    Private RPiece(3) As Int16
    ''' <summary>
    ''' Stack height of each board (25 minus the topmost occupied row), set by CheckLines; it slows
    ''' the computer's forced drops as the stack grows.
    ''' </summary>
    Private AltCol(3) As Int16

    ''' <summary>
    ''' Boards indexed (column 0..21, row 0..31, player). Play happens in columns 6..15 and rows
    ''' 0..25; rows 0..25 are drawn, and a locked cell in row 5 ends that player's game.
    ''' </summary>
    Private TabPieces(21, 31, 3) As Int32

    '$Region "Line complete"
    Private YLineComplete(3) As Int16
    ''' <summary>
    ''' YLineComplete is the row being cleared (0 when none), and CLineComplete counts the frames of
    ''' its flash animation; while a row is being cleared, that player's piece does not move.
    ''' </summary>
    Private CLineComplete(3) As Int16
    '$Region "VET PEZZI"
    Private VtoPiece(3, 300) As Int16
    ''' <summary>
    ''' Parallel candidate lists filled by SetMoveCPU, one slot per rotation and column: value, full
    ''' lines, contact score, height, x in pixels, landing y and rotation. After sorting, slot 0
    ''' holds the placement to follow.
    ''' </summary>
    Private PtoPiece(3, 300) As Int16
    Private LtoPiece(3, 300) As Int16
    Private HtoPiece(3, 300) As Int16
    Private XtoPiece(3, 300) As Int16
    Private YtoPiece(3, 300) As Int16
    Private RtoPiece(3, 300) As Int16

    ''' <summary>
    ''' One shared sequence of piece indices, so all four players receive the same pieces in the
    ''' same order.
    ''' </summary>
    Private NRandPiece(2999) As Byte

    ''' <summary>
    ''' Piece templates: PieceX(piece, rotation) is 36 characters read row by row as a 6×6 grid,
    ''' where X is empty and a hex digit picks a tile.
    ''' </summary>
    Private PieceX(30, 3) As String
    Private ColorPiece(30) As Color
    ''' <summary>
    ''' Scratch 6×6 template indexed (column, row), refilled by SetTbPezz and by SetMoveCPU; each
    ''' caller refills it before reading it.
    ''' </summary>
    Private TbPezz(5, 5) As Int16
    ''' <summary>
    ''' One glyph atlas texture per text size, indexed by the size argument of DrawString.
    ''' </summary>
    Private SpriteText(5) As Texture

    Private Sub NascondiCursore()
        IsCursorVisible = False

    End Sub
    Public Sub VisualizzaCursore()
        IsCursorVisible = True

    End Sub
    '$----FINE DICHIARAZIONI--------------------------------------------------------------------------------------

    Public Sub StartTetrix4()

        '$----CORPO DEL PROGRAMMA-------------------------------------------------------------------------------------

        SetVariables()

        ' The title image starts at the screen height and scrolls upward from there.
        Counter2 = ScreenHeight

        ' Screen states: 0 title, 1 menu, 2 options, 3 game; LoopGame picks the logic and drawing
        ' for each state from this value.
        TypeScreen = 0

        '$----INIZIALIZZAZIONE-------------------------------------------------------------------------------------
        SelSet(0) = True
        SelSet(1) = False
        ' No hovered or edited player name, mode 0 with the first round count, and only the first
        ' piece set; LoadOptions may replace any of these.
        NGOn = -1
        NGModify = -1
        TypeGame = 0
        SelRounds = 0
        SelLines = -1
        SelTime = -1
        For N1 As Integer = 0 To 3
            IsSuggest(N1) = False
        Next

        ' Default line-up: player 1 on the keyboard and players 2 to 4 as computer players at
        ' levels 0, 1 and 2.
        TypeControl(0) = 0
        CPULevel(0) = 0
        TypeControl(1) = 2
        CPULevel(1) = 0
        TypeControl(2) = 2
        CPULevel(2) = 1
        TypeControl(3) = 2
        CPULevel(3) = 2
        IsSound = True

        ' Loaded after the defaults so that saved choices win; if the file is missing, the
        ' defaults stay.
        LoadOptions()

        ' Runs the frame loop for the rest of the session.
        LoopGame()

        EndProg()

    End Sub
    '$----FINE PROGRAMMA---------------------------------------------------------------------------------------------
    Public Sub SetVariables()
        'direzione del joystick
        DRZ(0, 0) = 8
        ' DRZ(sign of X + 1, sign of Y + 1) turns a joystick direction into a code.
        ' ReadKeyJoy4Players acts only on 7 (X negative, Y zero: left), 3 (X positive: right) and
        ' 5 (Y positive: down).
        DRZ(0, 1) = 7
        DRZ(0, 2) = 6

        DRZ(1, 0) = 1
        DRZ(1, 1) = 0
        DRZ(1, 2) = 5

        DRZ(2, 0) = 2
        DRZ(2, 1) = 3
        DRZ(2, 2) = 4

        '$----INIZIALIZZAZIONI NOMI E COLORI---------------------------------------------------------------------------
        NamesPlayer(0) = "GIOCATORE 1"
        ' Default names; LoadOptions may replace the whole array.
        NamesPlayer(1) = "GIOCATORE 2"
        NamesPlayer(2) = "GIOCATORE 3"
        NamesPlayer(3) = "GIOCATORE 4"
        ' One color per player, used to tint that player's options row and board frame.
        ColorPlayer(0) = Color.Red
        ColorPlayer(1) = Color.FromArgb(255, 20, 50, 250)
        ColorPlayer(2) = Color.FromArgb(255, 250, 200, 0)
        ColorPlayer(3) = Color.FromArgb(255, 50, 220, 50)

        '$Region "Disegno pezzi"----------------------------------------------------------------------------------------
        For N1 As Integer = 0 To 30
            'vuoto
            For N2 As Integer = 0 To 3
                ' Every rotation starts as "-", meaning absent; only the rotations assigned below
                ' exist.
                PieceX(N1, N2) = "-"
            Next
            ' Fallback color for piece indices that have no shape of their own.
            ColorPiece(N1) = Color.DarkGoldenrod
        Next
        '$Region "PEZZI DA 1"
        PieceX(0, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXXX56XXXX78XX"
        ' The hex digit of each template cell selects an 18-pixel tile from SpritePezzi; SetTbPezz
        ' adds the piece index × 16, so a placed cell keeps both its tile and its color.
        ColorPiece(0) = System.Drawing.Color.FromArgb(255, 16, 16, 255)
        '$Region "PEZZI DA 4"
        PieceX(1, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX1992X"
        ' A piece with two rotations leaves indices 2 and 3 as "-"; TryRotPiece skips them, and
        ' SetMoveCPU stops at the first one.
        PieceX(1, 1) = "XXXXXXXXXXXXXX3XXXXXAXXXXXAXXXXX4XXX"
        ColorPiece(1) = System.Drawing.Color.FromArgb(255, 255, 16, 16)
        '$Region "PEZZI DA 5"
        PieceX(2, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXXX3XXXX1B2XX"
        PieceX(2, 1) = "XXXXXXXXXXXXXXXXXXXXX3XXXX1EXXXXX4XX"
        PieceX(2, 2) = "XXXXXXXXXXXXXXXXXXXXXXXXX1D2XXXX4XXX"
        PieceX(2, 3) = "XXXXXXXXXXXXXXXXXXXX3XXXXXC2XXXX4XXX"
        ColorPiece(2) = System.Drawing.Color.FromArgb(255, 16, 255, 16)
        '$Region "PEZZI DA 6"
        PieceX(3, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXXXX52XXX18XX"
        PieceX(3, 1) = "XXXXXXXXXXXXXXXXXXXX3XXXXX76XXXXX4XX"
        ColorPiece(3) = System.Drawing.Color.FromArgb(255, 255, 255, 16)
        '$Region "PEZZI DA 7"
        PieceX(4, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXXX16XXXXX72X"
        PieceX(4, 1) = "XXXXXXXXXXXXXXXXXXXXX3XXXX58XXXX4XXX"
        ColorPiece(4) = System.Drawing.Color.FromArgb(255, 16, 255, 255)
        '$Region "PEZZI DA 8"
        PieceX(5, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXXXXX3XXX198X"
        PieceX(5, 1) = "XXXXXXXXXXXXXXXXXXXX16XXXXXAXXXXX4XX"
        PieceX(5, 2) = "XXXXXXXXXXXXXXXXXXXXXXXXXX592XXX4XXX"
        PieceX(5, 3) = "XXXXXXXXXXXXXXXXXXXX3XXXXXAXXXXX72XX"
        ColorPiece(5) = System.Drawing.Color.FromArgb(255, 255, 16, 255)
        '$Region "PEZZI DA 9"
        PieceX(6, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXXX3XXXXX792X"
        PieceX(6, 1) = "XXXXXXXXXXXXXXXXXXXXX3XXXXXAXXXX18XX"
        PieceX(6, 2) = "XXXXXXXXXXXXXXXXXXXXXXXXXX196XXXXX4X"
        PieceX(6, 3) = "XXXXXXXXXXXXXXXXXXXX52XXXXAXXXXX4XXX"
        ColorPiece(6) = System.Drawing.Color.FromArgb(255, 255, 128, 16)
        '$Region "PEZZI DA 10"
        PieceX(7, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX19992"
        PieceX(7, 1) = "XXXXXXXX3XXXXXAXXXXXAXXXXXAXXXXX4XXX"
        ColorPiece(7) = Color.FromArgb(255, 190, 130, 160)
        '$Region "PEZZI DA 11"
        PieceX(8, 0) = "XXXXXXXXXXXXXXXXXXXXX3XXXX1F2XXXX4XX"
        ColorPiece(8) = Color.FromArgb(255, 250, 180, 60)
        '$Region "PEZZI DA 12"
        PieceX(9, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXXX3X3XXX798X"
        PieceX(9, 1) = "XXXXXXXXXXXXXXXXXXXX16XXXXXAXXXX18XX"
        PieceX(9, 2) = "XXXXXXXXXXXXXXXXXXXXXXXXXX596XXX4X4X"
        PieceX(9, 3) = "XXXXXXXXXXXXXXXXXXXX52XXXXAXXXXX72XX"
        ColorPiece(9) = Color.FromArgb(255, 120, 220, 120)
        '$Region "PEZZI DA 13"
        PieceX(10, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXXX56XXXX7B2X"
        PieceX(10, 1) = "XXXXXXXXXXXXXXXXXXXXX3XXXX5EXXXX78XX"
        PieceX(10, 2) = "XXXXXXXXXXXXXXXXXXXXXXXXXX1D6XXXX78X"
        PieceX(10, 3) = "XXXXXXXXXXXXXXXXXXXX56XXXXC8XXXX4XXX"
        ColorPiece(10) = Color.FromArgb(255, 250, 110, 100)
        '$Region "PEZZI DA 14"
        PieceX(11, 0) = "XXXXXXXXXXXXXXXXXXXXXX3XXX598XXX4XXX"
        PieceX(11, 1) = "XXXXXXXXXXXXXXXXXXXX16XXXXXAXXXXX72X"
        ColorPiece(11) = Color.FromArgb(255, 50, 180, 240)
        '$Region "PEZZI DA 15"
        PieceX(12, 0) = "XXXXXXXXXXXXXXXXXXXXXX3XXX1D8XXXX4XX"
        PieceX(12, 1) = "XXXXXXXXXXXXXXXXXXXX16XXXXXC2XXXX4XX"
        PieceX(12, 2) = "XXXXXXXXXXXXXXXXXXXXX3XXXX5B2XXX4XXX"
        PieceX(12, 3) = "XXXXXXXXXXXXXXXXXXXXX3XXXX1EXXXXX72X"
        ColorPiece(12) = Color.FromArgb(255, 160, 220, 120)
        '$Region "PEZZI DA 16"
        PieceX(13, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXXX5D2XXX78XX"
        PieceX(13, 1) = "XXXXXXXXXXXXXXXXXXXX3XXXXXC6XXXX78XX"
        PieceX(13, 2) = "XXXXXXXXXXXXXXXXXXXXXXXXXXX56XXX1B8X"
        PieceX(13, 3) = "XXXXXXXXXXXXXXXXXXXX56XXXX7EXXXXX4XX"
        ColorPiece(13) = Color.FromArgb(255, 140, 220, 160)
        '$Region "PEZZI DA 17"
        PieceX(14, 0) = "XXXXXXXXXXXXXXXXXXXX3XXXXX796XXXXX4X"
        PieceX(14, 1) = "XXXXXXXXXXXXXXXXXXXXX52XXXXAXXXX18XX"
        ColorPiece(14) = Color.FromArgb(255, 120, 20, 20)
        '$Region "PEZZI DA 18"
        PieceX(15, 0) = "XXXXXXXXXXXXXXXXXXXX3XXXXX7D2XXXX4XX"
        PieceX(15, 1) = "XXXXXXXXXXXXXXXXXXXXX3XXXXXC2XXX18XX"
        PieceX(15, 2) = "XXXXXXXXXXXXXXXXXXXXX3XXXX1B6XXXXX4X"
        PieceX(15, 3) = "XXXXXXXXXXXXXXXXXXXXX52XXX1EXXXXX4XX"
        ColorPiece(15) = Color.FromArgb(255, 20, 120, 20)
        '$Region "PEZZI DA 19"
        PieceX(16, 0) = "XXXXXXXXXXXXXXXXXXXX3XXXXXAXXXX1B2XX"
        PieceX(16, 1) = "XXXXXXXXXXXXXXXXXXXXXX3XXX19EXXXXX4X"
        PieceX(16, 2) = "XXXXXXXXXXXXXXXXXXXX1D2XXXXAXXXXX4XX"
        PieceX(16, 3) = "XXXXXXXXXXXXXXXXXXX3XXXXXC92XXX4XXXX"
        ColorPiece(16) = Color.FromArgb(255, 20, 20, 120)
        '$Region "PEZZI DA 20"
        PieceX(17, 0) = "XXXXXXXXXXXXXXXXXXX3XXXXXAXXXXX792XX"
        PieceX(17, 1) = "XXXXXXXXXXXXXXXXXXXXX3XXXXXAXXX198XX"
        PieceX(17, 2) = "XXXXXXXXXXXXXXXXXXX196XXXXXAXXXXX4XX"
        PieceX(17, 3) = "XXXXXXXXXXXXXXXXXXX592XXXAXXXXX4XXXX"
        ColorPiece(17) = Color.FromArgb(255, 20, 120, 120)
        '$Region "PEZZI DA 21"
        PieceX(18, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXX3XXXXX7992X"
        PieceX(18, 1) = "XXXXXXXXXXXXXXX3XXXXXAXXXXXAXXXX18XX"
        PieceX(18, 2) = "XXXXXXXXXXXXXXXXXXXXXXXXX1996XXXXX4X"
        PieceX(18, 3) = "XXXXXXXXXXXXXX52XXXXAXXXXXAXXXXX4XXX"
        ColorPiece(18) = Color.FromArgb(255, 120, 20, 250)
        '$Region "PEZZI DA 22"
        PieceX(19, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXXXXX3XX1998X"
        PieceX(19, 1) = "XXXXXXXXXXXXXX16XXXXXAXXXXXAXXXXX4XX"
        PieceX(19, 2) = "XXXXXXXXXXXXXXXXXXXXXXXXX5992XX4XXXX"
        PieceX(19, 3) = "XXXXXXXXXXXXXX3XXXXXAXXXXXAXXXXX72XX"
        ColorPiece(19) = Color.FromArgb(255, 160, 250, 20)
        '$Region "PEZZI DA 23"
        PieceX(20, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXXX3XXXX1B92X"
        PieceX(20, 1) = "XXXXXXXXXXXXXXX3XXXXXAXXXX1EXXXXX4XX"
        PieceX(20, 2) = "XXXXXXXXXXXXXXXXXXXXXXXXX19D2XXXX4XX"
        PieceX(20, 3) = "XXXXXXXXXXXXXX3XXXXXC2XXXXAXXXXX4XXX"
        ColorPiece(20) = Color.FromArgb(255, 220, 120, 250)
        '$Region "PEZZI DA 24"
        PieceX(21, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXXXX3XXX19B2X"
        PieceX(21, 1) = "XXXXXXXXXXXXXXX3XXXX1EXXXXXAXXXXX4XX"
        PieceX(21, 2) = "XXXXXXXXXXXXXXXXXXXXXXXXX1D92XXX4XXX"
        PieceX(21, 3) = "XXXXXXXXXXXXXX3XXXXXAXXXXXC2XXXX4XXX"
        ColorPiece(21) = Color.FromArgb(255, 160, 50, 60)
        '$Region "PEZZI DA 25"
        PieceX(22, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXX196XXXXX72X"
        PieceX(22, 1) = "XXXXXXXXXXXXXXX3XXXX58XXXXAXXXXX4XXX"
        PieceX(22, 2) = "XXXXXXXXXXXXXXXXXXXXXXXXX16XXXXX792X"
        PieceX(22, 3) = "XXXXXXXXXXXXXXX3XXXXXAXXXX58XXXX4XXX"
        ColorPiece(22) = Color.FromArgb(255, 110, 90, 50)
        '$Region "PEZZI DA 26"
        PieceX(23, 0) = "XXXXXXXXXXXXXXXXXXXXXXXXXX592XX18XXX"
        PieceX(23, 1) = "XXXXXXXXXXXXXX3XXXXXAXXXXX76XXXXX4XX"
        PieceX(23, 2) = "XXXXXXXXXXXXXXXXXXXXXXXXXXX52XX198XX"
        PieceX(23, 3) = "XXXXXXXXXXXXXX3XXXXX76XXXXXAXXXXX4XX"
        ColorPiece(23) = Color.FromArgb(255, 100, 250, 100)
        '$Region "PEZZI DA 27"
        PieceX(24, 0) = "XXXXXXXXXXXXXXXXXXXXX3XXXX58XXX18XXX"
        PieceX(24, 1) = "XXXXXXXXXXXXXXXXXXX16XXXXX76XXXXX4XX"
        PieceX(24, 2) = "XXXXXXXXXXXXXXXXXXXX52XXX58XXXX4XXXX"
        PieceX(24, 3) = "XXXXXXXXXXXXXXXXXXX3XXXXX76XXXXX72XX"
        ColorPiece(24) = Color.FromArgb(255, 250, 80, 20)

        '$------------------SETTA IL PUNTEGGIO PER LE LINEE MULTIPLE-------------------------------------------
        PtLines(1) = 200
        ' Index is the number of lines cleared in one chain: for example, three lines add 1000
        ' points and show "TRIPLA 1000". PtLines(0) is never read, because a chain is scored only
        ' when it is greater than zero.
        PtLines(2) = 500
        PtLines(3) = 1000
        PtLines(4) = 3000
        PtLines(5) = 10000
        PtLines(6) = 20000

    End Sub
    Private Sub LoopGame()
        '-----variabili locali------
        Dim YT1 As Boolean = True
        Dim K As Boolean = True
        Dim FrameCount As Integer
        Dim CounterFPS As Integer
        Dim CFPS As Integer
        Dim FPS As Boolean

        ' Input devices are acquired once here and again only after the device is rebuilt.
        Tastiera.Acquire()
        IlMouse.Acquire()

        Do

            FPS = False
            If FPS Then

                If Environment.TickCount - CFPS >= 1000 Then
                    ' Reset the time for the next FPS loop
                    CFPS = Environment.TickCount
                    ' Display the FPS number, then reset
                    ' it to count next time
                    FrameCount = CounterFPS
                    CounterFPS = 0
                End If

                ' Increment the number of frames
                CounterFPS = CounterFPS + 1
            End If

            ' SetTasti2 must run before ReadKeyJoy4Players, which treats KeyboardStateOld as the
            ' held state that was just refreshed.
            SetTasti2()
            SetMouse2()
            ' Cursor.Position is in screen coordinates; converting it to the form's client area
            ' lines it up with the drawing coordinates used by the hit tests.
            pPoint = Form1.PointToClient(Cursor.Position)

            ReadKeyJoy4Players()

            ' Logic runs before drawing, so a frame shows the state of this same frame; the title
            ' screen has no logic step because DrawTitolo moves it.
            Select Case TypeScreen
                Case 1
                    SetMenu()
                Case 2
                    SetOptions()
                Case 3
                    ' While paused or asking to quit, pieces and clock freeze, but the boards are
                    ' still drawn under the overlay.
                    If Not (IsPause) And Not (IsEsc) Then
                        MovePiecePlayers()
                        SetTimeGame()
                    End If

            End Select

            device.BeginScene()

            ' The background blit covers the whole back buffer, which is why the scene needs no
            ' Clear before the sprites are drawn.
            DrawSfondo()
            sprite.Begin(SpriteFlags.AlphaBlend)
            Select Case K
                Case True
                    '-------------------------------CORPO DEL DRAW FRAME-------------------------------
                    Select Case TypeScreen
                        Case 0
                            DrawTitolo()
                        Case 1
                            DrawMenu()
                        Case 2
                            DrawOptions()
                        Case 3
                            DrawPlayers()

                    End Select

            End Select
            ' The cursor is drawn last, so it stays above every panel.
            If IsCursorVisible Then
                PutText(SpriteCursor, pPoint.X, pPoint.Y, 0, 0, 32, 42, Color.White)
            End If

            sprite.End()

            device.EndScene()

            ' If Present reports a lost device, the game pauses and waits, pumping window
            ' messages, until the device can be reset or rebuilt.
            Dim presentResult As Result = device.Present()
            If presentResult = SlimDX.Direct3D9.ResultCode.DeviceLost Then
                IsPause = True
                Dim coopResult As Result
                Do
                    coopResult = device.TestCooperativeLevel()
                    If coopResult = SlimDX.Direct3D9.ResultCode.DeviceLost Then
                        Application.DoEvents()
                    End If
                Loop While coopResult = SlimDX.Direct3D9.ResultCode.DeviceLost

                ' When a reset is possible, the sprite and device are released and a new hardware
                ' device is created from settaggio. The attempt repeats until it succeeds, then
                ' SetDevice runs and both input devices are acquired again.
                If coopResult = SlimDX.Direct3D9.ResultCode.DeviceNotReset Then
                    sprite.Dispose()
                    device.Dispose()

                    Do
                        Try
                            device = New SlimDX.Direct3D9.Device(direct3D, 0, SlimDX.Direct3D9.DeviceType.Hardware, Form1.Handle, CreateFlags.MixedVertexProcessing, {settaggio})

                            SetDevice()
                            Tastiera.Acquire()
                            IlMouse.Acquire()

                            Exit Do
                        Catch ex As Exception
                            Application.DoEvents()
                        End Try

                    Loop

                End If

            End If

            ' Lets the form handle its messages between frames, since this loop never returns to
            ' the message loop.
            Application.DoEvents()

            ' KeyboardStateNow is true only on the frame a key goes down, so each press toggles
            ' once.
            If KeyboardStateNow(Key.Escape) Then
                IsEsc = IsEsc Xor YT1
            End If
            ' Outside play, or while the start or end overlay is shown, the quit prompt cannot
            ' stay open.
            If Not (TypeScreen = 3) Or (IsStart) Or (IsEnd) Then
                IsEsc = False
            End If
            If (IsEsc) Then
                If KeyboardStateNow(Key.Return) Then
                    TypeScreen = 1
                    VisualizzaCursore()
                End If
            End If
            If KeyboardStateNow(Key.F12) Then
                SaveScreenShot()
            End If

            If KeyboardStateNow(Key.P) Then
                IsPause = IsPause Xor YT1
            End If

            ' Joystick bit 16 toggles pause and bit 32 toggles the player's ghost; both are edge
            ' bits, so each press counts once.
            For N1 As Integer = 0 To 3
                If (KNowPlayer(N1) And 16) <> 0 Then
                    IsPause = IsPause Xor YT1
                End If

                If (KNowPlayer(N1) And 32) <> 0 Then
                    IsSuggest(N1) = IsSuggest(N1) Xor YT1
                End If
            Next

            ' The start, end and quit overlays take priority over the pause overlay.
            If IsStart Or IsEnd Or IsEsc Then
                IsPause = False
            End If
            ' F1..F4 toggle the suggestion ghost for players 0..3.
            For N1 As Integer = Key.F1 To Key.F4
                If KeyboardStateNow(N1) Then
                    IsSuggest(N1 - Key.F1) = IsSuggest(N1 - Key.F1) Xor YT1
                End If
            Next

            ' Counter1 cycles 0..255; the masks of its low bits elsewhere give steady blink and
            ' half-rate timings.
            Counter1 = (Counter1 + 1) And 255

            ' Counter3 and Counter4 run down once per frame and stop at zero.
            If Counter3 > 0 Then
                Counter3 -= 1
            End If
            If Counter4 > 0 Then
                Counter4 -= 1
            End If

        Loop

    End Sub

    Public Sub DrawSfondo()

        ' Copies the whole background surface onto the back buffer at one-to-one size; any failure
        ' leaves that frame without a background.
        Try
            device.StretchRectangle(SurfaceSfondo, New Rectangle(0, 0, ScreenWidth, ScreenHeight), backB, New Rectangle(0, 0, ScreenWidth, ScreenHeight), TextureFilter.None)
        Catch

        End Try

    End Sub
    ''' <summary>
    ''' Draws a w×h rectangle of the mask texture tinted by c at (x, y); the sprite batch
    ''' alpha-blends it, so c's alpha sets the darkening, for example 150 for the pause panel.
    ''' </summary>
    Public Sub DrawMaschera(ByVal x As Int16, ByVal y As Int16, ByVal w As Int16, ByVal h As Int16, ByVal c As Color)
        Try

            ' The transform has no rotation and unit scale, so it only moves the drawing to (x,
            ' y).
            sprite.Transform = Matrix.Transformation2D(New Vector2(0, 0), 0.0F, New Vector2(1, 1), New Vector2(480, 360), 0.0F, New Vector2(x, y))
            sprite.Draw(SpriteMask, New Rectangle(0, 0, w, h), New Vector3(0, 0, 0), New Vector3(0, 0, 0), c)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Advances the game clock one frame. There is no clock during the start and end overlays, and
    ''' in the timed mode the countdown stops at 0:00.
    ''' </summary>
    Public Sub SetTimeGame()
        If IsStart Or IsEnd Then Exit Sub
        If TypeGame = 1 Then
            If MinGame = 0 And SecGame = 0 Then Exit Sub
        End If

        ' 60 calls make one second. In count-up modes, 0:59 becomes 1:00 on the next second and
        ' every player's gravity delay shortens by 2 frames, so 54 falls to 48 after three
        ' minutes.
        CounterTime = CounterTime + 1
        If CounterTime > 59 Then
            CounterTime = 0
            If IsIncTime Then
                SecGame = SecGame + 1
                If SecGame > 59 Then
                    SecGame = 0
                    MinGame = MinGame + 1
                    For N1 As Integer = 0 To 3
                        MaxCountPiece(N1) -= 2
                    Next
                End If
            Else
                ' Countdown example: 3:00 becomes 2:59 on the first second and every gravity delay
                ' shortens by one frame; each further minute boundary shortens it again.
                SecGame -= 1
                If SecGame < 0 Then
                    SecGame = 59
                    MinGame -= 1
                    For N1 As Integer = 0 To 3
                        MaxCountPiece(N1) -= 1
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes the options as eight consecutive BinaryFormatter objects into memory, then copies
    ''' them to opzioni.dat under Perc2. LoadOptions reads the same eight objects back, so their
    ''' order and types must match on both sides.
    ''' </summary>
    Public Sub SaveOptions()
        Dim _memorystream As New MemoryStream()
        Dim _binaryformatter As New BinaryFormatter()
        Using fstream As New FileStream(Perc2 & "opzioni.dat", FileMode.Create)
            Try

                fstream.Seek(0, SeekOrigin.Begin)
                _binaryformatter.Serialize(_memorystream, NamesPlayer)
                _binaryformatter.Serialize(_memorystream, TypeControl)
                _binaryformatter.Serialize(_memorystream, CPULevel)
                _binaryformatter.Serialize(_memorystream, TypeGame)
                _binaryformatter.Serialize(_memorystream, SelRounds)
                _binaryformatter.Serialize(_memorystream, SelLines)
                _binaryformatter.Serialize(_memorystream, SelTime)
                _binaryformatter.Serialize(_memorystream, SelSet)

                ' The file is replaced only after all eight objects are serialized; an exception
                ' before this point is logged to the debug output and the file created by
                ' FileMode.Create stays empty.
                _memorystream.WriteTo(fstream)
            Catch ex As Exception
                Debug.WriteLine("-")

                Debug.WriteLine(ex.Message)
                Debug.WriteLine(ex.StackTrace)
            Finally
                fstream.Close()
                _binaryformatter = Nothing
                _memorystream.Close()
            End Try
        End Using

    End Sub
    ''' <summary>
    ''' Restores the saved options in the order SaveOptions wrote them; a failure part way leaves
    ''' the fields already read loaded and the rest at their defaults.
    ''' </summary>
    Public Sub LoadOptions()
        ' On a first run there is no options file yet, and the defaults stay.
        If File.Exists(Perc2 & "opzioni.dat") Then
            Using fstream As New FileStream((Perc2 & "opzioni.dat"), FileMode.Open)
                Dim Formatter As New BinaryFormatter()

                Try

                    fstream.Seek(0, SeekOrigin.Begin)
                    ' Each Deserialize call reads the next object in sequence, so no field can be
                    ' skipped or read out of order.
                    NamesPlayer = DirectCast(Formatter.Deserialize(fstream), String())

                    TypeControl = DirectCast(Formatter.Deserialize(fstream), Short())
                    CPULevel = DirectCast(Formatter.Deserialize(fstream), Short())
                    TypeGame = CShort(Formatter.Deserialize(fstream))
                    SelRounds = CShort(Formatter.Deserialize(fstream))
                    SelLines = CShort(Formatter.Deserialize(fstream))
                    SelTime = CShort(Formatter.Deserialize(fstream))
                    SelSet = DirectCast(Formatter.Deserialize(fstream), Boolean())

                Catch
                Finally
                    fstream.Close()
                End Try
            End Using
        End If
        ' A player saved as a joystick user falls back to the keyboard when that joystick is not
        ' active now.
        For N2 As Integer = 0 To 3
            If Not JoyAttivo(N2) Then
                If TypeControl(N2) = 1 Then
                    TypeControl(N2) = 0
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Scrolls the title image up 16 pixels per frame until it stops at y = 100. Space is accepted
    ''' only once Counter2 is below -2000, and the menu opens by itself below -5000; from a start of
    ''' 768, that takes about 173 and 361 frames.
    ''' </summary>
    Public Sub DrawTitolo()
        Counter2 -= 16
        If Counter2 < -2000 Then
            If KeyboardStateNow(Key.Space) Or Counter2 < -5000 Then
                TypeScreen = 1
                VisualizzaCursore()
            End If
        End If
        Dim dy As Int16 = Counter2

        If dy < 100 Then
            dy = 100
        End If

        PutText(SpriteTitolo, 30, dy, 0, 0, 940, 586, Color.White)

    End Sub

    ''' <summary>
    ''' Draws the three menu buttons 130 pixels apart, starting at y = 190; each label is centred by
    ''' subtracting half its LenString width from x = 512, and the hovered label turns pink.
    ''' </summary>
    Public Sub DrawMenu()
        Dim c As Color, stringa As String
        Dim String1() As String = New String() {"GIOCA", "OPZIONI", "ESCI"}
        Dim colore1() As Color = New Color() {Color.FromArgb(20, 240, 20), Color.FromArgb(40, 180, 250), Color.FromArgb(240, 20, 20)}
        Dim lx As Int16
        Dim y1 As Int16
        Try
            For J As Integer = 0 To 2
                ' These rows must match the hit rectangles in SetMenu.
                y1 = J * 130 + 190
                c = colore1(J)
                PutText(SpriteGioc, 180, y1, 0, 0, 312, 80, c)
                PutText(SpriteGioc, 420, y1, 612, 0, 1024, 80, c)
                stringa = String1(J)
                lx = LenString(stringa, 5)
                c = Color.White
                If NMOn = J Then
                    c = Color.DeepPink
                End If

                ' On any drawing failure the menu calls EndProg.
                DrawString(stringa, CShort(512 - lx / 2), CShort(y1 + 12), 5, c)
            Next J
        Catch ex As Exception
            EndProg()
        End Try

    End Sub
    ''' <summary>
    ''' Hit-tests the mouse against the three button rows drawn by DrawMenu, each 80 pixels tall
    ''' between x 184 and 826, and acts on a click that began this frame.
    ''' </summary>
    Public Sub SetMenu()

        Dim xx As Int32 = pPoint.X
        Dim yy As Int32 = pPoint.Y
        Dim mS1 As Boolean = MouseButtonNow(0)
        Dim y1 As Int16

        NMOn = -1
        For n1 As Integer = 0 To 2
            y1 = n1 * 130 + 190
            If xx > 180 + 4 And xx < 826 And yy > y1 And yy < y1 + 80 Then
                NMOn = n1

                If mS1 Then
                    Select Case n1
                        Case 0
                            ' A new game is prepared before the screen switches, so the first game
                            ' frame already shows the new boards.
                            StartNewPart()
                            TypeScreen = 3
                            NascondiCursore()
                        Case 1
                            TypeScreen = 2
                        Case 2
                            EndProg()
                    End Select

                End If
            End If
        Next

    End Sub

    '$------------------------------SCHERMATA OPZIONI-----------------------------------------------------------------

    Public Sub DrawOptions()
        ' Draws the options page in four bands: player controls, game mode with its four choices,
        ' piece sets and the OK bar. Every rectangle here must match the hit tests in SetOptions.
        Dim ctesto As Color
        Dim clore As Color
        Dim cnormal As Color = Color.FromArgb(255, 255, 255, 255)
        Dim cleggero As Color = Color.FromArgb(70, 255, 255, 255)
        Dim xc As Int16
        Dim stringa As String
        Dim String1() As String = New String() {"Principiante", "Intermedio", "Esperto"}
        Dim String2() As String = New String() {"Gioco a Livelli", "Gioco a Tempo", "Gioco a Linee"}
        Dim String3() As String = New String() {"5 liv.", "10 liv.", "15 liv.", "20 liv."}
        Dim String4() As String = New String() {"3 min.", "5 min.", "10 min.", "20 min."}
        Dim String5() As String = New String() {"25 linee", "50 linee", "100 linee", "200 linee"}
        Dim String7() As String = New String() {"Pezzi da 4", "Pezzi da 5"}

        PutText(SpriteBar, 0, 0, 0, 0, 1024, 45, Color.DarkCyan)
        stringa = "SELEZIONARE I CONTROLLI PER I GIOCATORI"
        xc = LenString(stringa, 2)
        DrawString(stringa, CShort(512 - xc / 2), 11, 2, Color.White)
        For N1 As Integer = 0 To 3
            ' Player rows are 74 pixels apart, starting at y = 40.
            Dim y1 As Int16 = N1 * 74 + 40
            PutText(SpriteGioc, 0, y1, 0, 0, 1024, 80, ColorPlayer(N1))
            ' Name typing is driven from this drawing code, so keys reach a name only while the
            ' options page is being drawn.
            If NGModify = N1 Then
                KeyToString(NamesPlayer(N1))
            End If

            stringa = NamesPlayer(N1)
            If NGModify = N1 Then
                stringa = stringa & "_"
            End If
            ctesto = If(NGOn = N1, Color.Red, Color.White)
            DrawString(stringa, 26, y1 + 12, 5, ctesto)
            'joystick------
            Dim j1 As Int16 = TypeControl(N1)
            ' The chosen control is drawn at full white and the others faded to alpha 70; the
            ' joystick icon appears only when that joystick is active.
            clore = If((j1 = 0), cnormal, cleggero)

            PutText(SpriteC, 420, y1 + 12, 0, 0, 90, 60, clore)
            If JoyAttivo(N1) Then
                clore = If((j1 = 1), cnormal, cleggero)

                PutText(SpriteC, 420 + 120, y1 + 12, 100, 0, 160, 60, clore)

            End If
            'CPU----------
            For N2 As Integer = 0 To 2
                ' Each computer level has its own icon, lit only when the player is a computer at
                ' that level.
                clore = If((j1 = 2) And (CPULevel(N1) = N2), cnormal, cleggero)

                PutText(SpriteC, 640 + N2 * 140, y1 + 12, 180, 0, 250, 60, clore)
                DrawString(String1(N2), CShort(640 + N2 * 140), CShort(y1 + 50), 1, clore)
            Next
        Next
        PutText(SpriteBar, 0, 338, 0, 0, 1024, 45, Color.DarkCyan)
        stringa = "SELEZIONARE IL TIPO DI PARTITA"
        xc = LenString(stringa, 2)
        DrawString(stringa, CShort(512 - xc / 2), 338 + 11, 2, Color.White)
        For N1 As Integer = 0 To 2
            Dim y1 As Int16 = N1 * 74 + 40 + 338
            ' Mode rows start at y = 378, 74 pixels apart; the active mode is gold and the others
            ' grey.
            clore = If(TypeGame = N1, Color.DarkGoldenrod, Color.FromArgb(255, 80, 80, 80))
            PutText(SpriteGioc, 0, y1, 0, 0, 1024, 80, clore)
            stringa = String2(N1)
            clore = If(TypeGame = N1, Color.White, Color.FromArgb(255, 90, 90, 90))

            DrawString(stringa, 26, y1 + 12, 5, clore)
            Select Case N1
                Case 0
                    For N2 As Integer = 0 To 3
                        If N2 = SelRounds Then
                            ' A yellow box marks the chosen option inside the active mode; the
                            ' other modes hold -1, so no box is drawn for them.
                            DrawMaschera(420 + N2 * 150, y1 + 20, 135, 42, Color.FromArgb(255, 250, 250, 0))

                        End If
                        ctesto = If(NROn = N2, Color.Red, Color.Blue)

                        DrawString(String3(N2), CShort(420 + 20 + N2 * 150), CShort(y1 + 4 + 20), 3, ctesto)
                    Next
                Case 1
                    For N2 As Integer = 0 To 3
                        If N2 = SelTime Then
                            DrawMaschera(420 + N2 * 150, y1 + 20, 135, 42, Color.FromArgb(255, 250, 250, 0))

                        End If
                        ctesto = If(NTOn = N2, Color.Red, Color.Blue)

                        DrawString(String4(N2), CShort(420 + 20 + N2 * 150), CShort(y1 + 4 + 20), 3, ctesto)
                    Next
                Case 2
                    For N2 As Integer = 0 To 3
                        If N2 = SelLines Then
                            DrawMaschera(420 + N2 * 150, y1 + 20, 135, 42, Color.FromArgb(255, 250, 250, 0))
                        End If

                        ctesto = If(NLOn = N2, Color.Red, Color.Blue)
                        DrawString(String5(N2), CShort(420 + 20 + N2 * 150), CShort(y1 + 10 + 20), 2, ctesto)

                    Next

            End Select
        Next

        PutText(SpriteBar, 0, 602, 0, 0, 1024, 50, Color.DarkCyan)
        stringa = "SELEZIONARE I SET DI PEZZI"
        xc = LenString(stringa, 2)
        DrawString(stringa, CShort(512 - xc / 2), 602 + 11, 2, Color.White)
        ' The two piece-set halves are 512 pixels wide, and each shows one sample piece (0 or 10)
        ' in its first rotation.
        For N1 As Integer = 0 To 1
            Dim x1 As Int16 = N1 * 512
            clore = If(SelSet(N1), Color.FromArgb(255, 200, 200, 20), Color.FromArgb(255, 80, 80, 80))

            PutText(SpriteGioc, x1, 642, 0, 0, 312, 80, clore)
            PutText(SpriteGioc, x1 + 100, 642, 612, 0, 1024, 80, clore)
            stringa = String7(N1)
            clore = If(SelSet(N1), Color.White, Color.FromArgb(255, 90, 90, 90))
            If NSOn = N1 Then clore = Color.Red
            DrawString(stringa, CShort(x1 + 60), 653, 5, clore)
            Select Case N1
                Case 0
                    DrawPiece(x1 + 340, 594, 0, 0)
                Case 1
                    DrawPiece(x1 + 340, 594, 10, 0)

            End Select

        Next

        PutText(SpriteBar, 0, 722, 0, 0, 1024, 50, Color.DarkCyan)
        stringa = "OK"
        xc = LenString(stringa, 2)
        clore = If(IsOnOk, Color.Red, Color.White)
        DrawString(stringa, CShort(512 - xc / 2), 722 + 11, 2, clore)

    End Sub
    ''' <summary>
    ''' Hit-tests the options page against the layout drawn by DrawOptions and applies clicks at
    ''' once; only the OK bar saves them to disk.
    ''' </summary>
    Public Sub SetOptions()
        Dim YT1 As Boolean = True
        Dim mS1 As Boolean = MouseButtonNow(0)
        Dim SelSet2(1) As Boolean
        Dim xx As Int32 = pPoint.X
        Dim x1 As Int16
        Dim yy As Int32 = pPoint.Y
        Dim y1 As Int16

        NGOn = -1

        For n1 As Integer = 0 To 3
            y1 = n1 * 74 + 40
            ' Hovering a name highlights it, and clicking it starts typing into it.
            If xx > 6 And xx < 418 And yy > y1 And yy < y1 + 72 Then
                NGOn = n1
                If mS1 Then NGModify = n1
            End If
            If mS1 Then
                ' Icon areas per player: keyboard between x 420 and 500, joystick between 540 and
                ' 640 (only when active), and three computer icons 70 pixels wide at x = 640, 780
                ' and 920.
                If xx > 420 And xx < 500 And yy > y1 + 12 And yy < y1 + 72 Then
                    TypeControl(n1) = 0
                End If
            End If
            If JoyAttivo(n1) Then
                If mS1 Then
                    If xx > 420 + 120 And xx < 640 And yy > y1 + 12 And yy < y1 + 72 Then
                        TypeControl(n1) = 1
                    End If
                End If
            End If
            For n2 As Integer = 0 To 2
                If mS1 Then
                    x1 = 420 + 220 + n2 * 140
                    If xx > x1 And xx < x1 + 70 And yy > y1 + 12 And yy < y1 + 72 Then
                        TypeControl(n1) = 2
                        CPULevel(n1) = n2
                    End If

                End If
            Next
        Next
        For n1 As Integer = 0 To 2
            y1 = n1 * 74 + 40 + 338
            Select Case n1
                Case 0
                    NROn = -1
                    For n2 As Integer = 0 To 3
                        x1 = 420 + n2 * 150
                        ' Each mode has four boxes 135×42 starting at x = 420 and 150 pixels
                        ' apart; clicking one selects that mode and clears the choices of the
                        ' other two.
                        If xx > x1 And xx < x1 + 135 And yy > y1 + 20 And yy < y1 + 62 Then
                            NROn = n2
                            If mS1 Then

                                SelRounds = n2
                                SelTime = -1
                                SelLines = -1
                                TypeGame = 0
                            End If
                        End If
                    Next
                Case 1
                    NTOn = -1
                    For n2 As Integer = 0 To 3
                        x1 = 420 + n2 * 150
                        If xx > x1 And xx < x1 + 135 And yy > y1 + 20 And yy < y1 + 62 Then
                            NTOn = n2
                            If mS1 Then
                                SelRounds = -1
                                SelTime = n2
                                SelLines = -1
                                TypeGame = 1
                            End If
                        End If
                    Next
                Case 2
                    NLOn = -1
                    For n2 As Integer = 0 To 3
                        x1 = 420 + n2 * 150
                        If xx > x1 And xx < x1 + 135 And yy > y1 + 20 And yy < y1 + 62 Then
                            NLOn = n2
                            If mS1 Then
                                SelRounds = -1
                                SelTime = -1
                                SelLines = n2
                                TypeGame = 2
                            End If
                        End If
                    Next
            End Select
        Next

        NSOn = -1
        SelSet2(0) = SelSet(0)
        SelSet2(1) = SelSet(1)

        ' Clicking a piece set toggles it; if both sets would end up off, the copy taken above
        ' restores the previous pair, so at least one set stays on.
        For n1 As Integer = 0 To 1
            x1 = n1 * 512
            If xx > x1 And xx < x1 + 506 And yy > 644 And yy < 644 + 70 Then
                NSOn = n1
                If mS1 Then
                    SelSet(n1) = SelSet(n1) Xor YT1
                    If Not (SelSet(0) Or SelSet(1)) Then
                        SelSet(0) = SelSet2(0)
                        SelSet(1) = SelSet2(1)
                    End If

                End If
            End If
        Next
        ' The OK bar saves the options and returns to the menu.
        If xx > 6 And xx < 1018 And yy > 722 And yy < 722 + 42 Then
            IsOnOk = True
            If mS1 Then
                SaveOptions()
                TypeScreen = 1
            End If
        Else
            IsOnOk = False
        End If

    End Sub

    '$Region "Nomi e obiettivi della partita"
    Public Sub SetNames()
        ' Resets the per-round counters, sets each player's goal and clock for the current mode,
        ' builds TopString and labels each player for play; StartLevel calls it at the start of
        ' every round.
        CounterTime = 0
        CurrPos = 1
        Dim lm As Int16
        For N1 As Integer = 0 To 3
            CPUCounter(N1) = 0
            CounterLL(N1) = 0
            LMancPlayer(N1) = 0
            FinalPos(N1) = 0
            AltCol(N1) = 0
            IsLevelComplete(N1) = False
        Next
        Dim String1() As String = New String() {"Principiante", "Intermedio", "Esperto", "SUPER"}
        Dim String2() As String = New String() {"5", "10", "15", "20"}
        Dim String3() As String = New String() {"3", "5", "10", "20"}
        Dim String4() As String = New String() {"25", "50", "100", "200"}
        ' Lines needed per round, indexed by round minus one; round 7, for example, reads entry 6
        ' and needs 6 lines.
        Dim LineeLivello() As Short = New Short() {5, 7, 9, 12, 15, 5, 6, 8, 10, 15, 7, 8, 10, 12, 15, 8, 10, 15, 20, 30}

        Select Case TypeGame
            Case 0
                lm = LineeLivello(NRound - 1)
                For N1 As Integer = 0 To 3
                    LMancPlayer(N1) = lm
                    ' Players who are already out have nothing left to clear.
                    If IsGameOver(N1) Then LMancPlayer(N1) = 0
                Next
                RoundsToEnd = CShort(String2(SelRounds))
                TopString = String.Format("LIVELLO {0}/{1} - COMPLETARE {2} LINEE PER TERMINARE IL LIVELLO", NRound, RoundsToEnd, lm)
                IsIncTime = True
            Case 1
                TopString = String.Format("REALIZZARE IL MAGGIOR NUMERO DI PUNTI IN {0} MINUTI", String3(SelTime))
                IsIncTime = False
                ' The countdown starts at whole minutes with SecGame at 0, so the first tick
                ' shows, for example, 2:59.
                MinGame = CShort(String3(SelTime))
            Case 2
                LinesToWin = CShort(String4(SelLines))
                TopString = String.Format("COMPLETARE {0} LINEE PER VINCERE LA PARTITA", LinesToWin)
                IsIncTime = True
        End Select

        For N1 As Integer = 0 To 3
            If TypeControl(N1) < 2 Then
                NameInGame(N1) = NamesPlayer(N1)
            Else
                ' A computer player is labelled, for example, "CPU 2 (Intermedio)" from its slot
                ' and level.
                NameInGame(N1) = "CPU " & (N1 + 1) & " (" & String1(CPULevel(N1)) & ")"
            End If
        Next

    End Sub

    '$------------------------------SCHERMATA GIOCATORI-----------------------------------------------------------------
    Public Sub DrawPlayers()
        ' Draws the game screen: the top bar with the goal and the clock, then each player's
        ' 256-pixel-wide column with board, score, line count, falling piece, preview and ghost,
        ' then any overlay for pause, quit, start, end or the sound label.
        PutText(SpriteBar, 0, 0, 0, 0, 1024, 50, Color.DarkCyan)
        Dim lx As Int16 = LenString(TopString, 2)
        DrawString(TopString, CShort(512 - lx / 2), 11, 2, Color.White)
        ' Minutes without padding and seconds in two digits, for example "2:05".
        Dim stringa As String = Strings.Format(MinGame, "0") & ":" & Strings.Format(SecGame, "00")
        lx = LenString(stringa, 2)
        DrawString(stringa, 1000 - lx, 11, 2, Color.White)
        Dim stringa2 As String
        Dim XG As Int16
        Dim NLinee As Int16
        Dim YCY As Int16
        Dim clore As Color
        Dim Sigla As String
        Dim CCY As Int16
        Dim VP As Int32
        Dim CP As Color

        For N1 As Integer = 0 To 3
            XG = N1 * 256
            PutText(SpriteRect, XG, 0, 0, 0, 256, 768, ColorPlayer(N1))
            ' While CounterPtP runs down, the last score message shows on a dark strip under the
            ' board.
            If CounterPtP(N1) > 0 Then
                DrawMaschera(XG + 30, 710, 196, 26, Color.FromArgb(100, 0, 0, 0))
                stringa = "- " & PtPiePlayer(N1) & " -"
                lx = LenString(stringa, 2)
                clore = Color.White
                Try
                    Sigla = Left(PtPiePlayer(N1), 2)
                    ' Messages whose text starts with "TE" or "CI", as the four- and five-line
                    ' chain labels do, take a color from ColorPiece that changes every frame,
                    ' since CounterPtP falls by one per frame.
                    If Sigla = "TE" Or Sigla = "CI" Then clore = ColorPiece(CounterPtP(N1) And 15)
                Catch ex As Exception
                End Try
                DrawString(stringa, CShort(XG + 38 + 90 - lx / 2), 710, 2, clore)
            End If

            YCY = YLineComplete(N1)
            ' During a clear animation the row is overwritten with color index CLineComplete and
            ' tile 0, so it steps through piece colors before MovePiecePlayers drops the rows
            ' above it.
            If YCY > 0 Then
                CCY = CLineComplete(N1)
                For N2 As Integer = 6 To 15
                    TabPieces(N2, YCY, N1) = CCY * 16
                Next
            End If

            ' Draws rows 0..25 of columns 6..15: row 0 at y = 230 and row 25 at y = 680, with
            ' column 6 at the column's left edge plus 38.
            For YCY = -6 To 19
                For XC As Integer = 0 To 9
                    VP = TabPieces(XC + 6, YCY + 6, N1)
                    If VP < 9999 Then
                        ' Bits 4..11 of the cell give the color index and the low nibble gives the
                        ' tile, whose source x is tile × 18.
                        CP = ColorPiece((VP And 4080) / 16)
                        VP = (VP And 15) * 18
                        PutBlock(SpritePezzi, XC * 18 + XG + 38, 338 + YCY * 18, VP, 0, VP + 18, 18, CP)
                    End If
                Next
            Next

            lx = LenString(NameInGame(N1), 2)
            DrawString(NameInGame(N1), CShort(XG + 128 - lx / 2), 64, 2, Color.White)
            DrawString("Punti", XG + 20, 92, 2, Color.White)
            lx = LenString(CStr(PuntiPlayer(N1)), 2)
            DrawString(CStr(PuntiPlayer(N1)), XG + 236 - lx, 92, 2, Color.White)
            NLinee = LinesPlayer(N1)
            stringa = "Linee"
            ' In mode 0 the counter shows the lines still missing, not the lines made.
            If LMancPlayer(N1) > 0 Then
                stringa = "Linee mancanti"
                NLinee = LMancPlayer(N1)
            End If
            DrawString(stringa, XG + 20, 120, 2, Color.White)
            lx = LenString(CStr(NLinee), 2)
            DrawString(CStr(NLinee), XG + 236 - lx, 120, 2, Color.White)

            ' The falling piece uses the same mapping as the board: XPiece 72 draws at the
            ' column's left edge plus 74, which is 36 pixels or two cells right of column 6, so
            ' the template starts at column 8 as GetXYPiece computes.
            DrawPiece(XPiece(N1) + XG + 2, YPiece(N1) + 230, NPiece(N1), RPiece(N1))
            DrawPiece(XG + 74, 122, NextPiece(N1), 0)
            ' The ghost shows the top-ranked placement in slot 0 and is visible for four frames
            ' out of every eight.
            If IsSuggest(N1) Then
                If (Counter1 And 4) <> 0 Then
                    DrawPiece(XtoPiece(N1, 0) + XG + 2, YtoPiece(N1, 0) + 230, NPiece(N1), RtoPiece(N1, 0))
                End If
            End If

            ' A board that is out or finished gets a dark panel; a finished one also shows its
            ' place when FinalPos is set.
            If IsGameOver(N1) Or IsLevelComplete(N1) Then
                DrawMaschera(XG + 38 + 16, 250, 148, 88, Color.FromArgb(150, 0, 0, 0))
                stringa = "GAME"
                stringa2 = "OVER"
                If IsLevelComplete(N1) Then
                    stringa = "COMPLETATO"
                    stringa2 = ""
                    If FinalPos(N1) > 0 Then stringa2 = String.Format("SEI {0}^", FinalPos(N1))
                End If
                lx = LenString(stringa, 2)
                DrawString(stringa, CShort(XG + 38 + 90 - lx / 2), 266, 2, Color.White)
                lx = LenString(stringa2, 2)
                DrawString(stringa2, CShort(XG + 38 + 90 - lx / 2), 298, 2, Color.White)
            End If
        Next

        If IsPause Then
            DrawMaschera(40, 400, 944, 160, Color.FromArgb(150, 0, 0, 0))
            stringa = "PAUSA"
            lx = LenString(stringa, 3)
            DrawString(stringa, CShort(512 - lx / 2), 465, 3, Color.White)
        End If
        If IsEsc Then
            DrawMaschera(40, 400, 944, 160, Color.FromArgb(150, 0, 0, 0))
            stringa = "VUOI TERMINARE LA PARTITA?"
            lx = LenString(stringa, 3)
            DrawString(stringa, CShort(512 - lx / 2), 440, 3, Color.White)
            stringa = "ESC=CONTINUA A GIOCARE / INVIO=TERMINA"
            lx = LenString(stringa, 3)
            DrawString(stringa, CShort(512 - lx / 2), 490, 3, Color.White)
        End If
        If IsStart Then
            DrawMaschera(40, 400, 944, 160, Color.FromArgb(150, 0, 0, 0))
            lx = LenString(TopString, 3)
            DrawString(TopString, CShort(512 - lx / 2), 440, 3, Color.White)
            stringa = "PREMERE SPAZIO PER INIZIARE"
            lx = LenString(stringa, 3)
            DrawString(stringa, CShort(512 - lx / 2), 490, 3, Color.White)
        End If
        If IsEnd Then
            DrawMaschera(40, 400, 944, 160, Color.FromArgb(150, 0, 0, 0))
            ' Modes 1 and 2 end the match at once; mode 0 says the match is over only after the
            ' last round.
            If TypeGame > 0 Then
                stringa = "FINE DELLA PARTITA"
            Else
                stringa = "FINE LIVELLO"
                If NRound = RoundsToEnd Then stringa = "FINE DELLA PARTITA"
            End If
            lx = LenString(stringa, 3)
            DrawString(stringa, CShort(512 - lx / 2), 440, 3, Color.White)
            stringa = "PREMERE SPAZIO PER CONTINUARE"
            lx = LenString(stringa, 3)
            DrawString(stringa, CShort(512 - lx / 2), 490, 3, Color.White)
        End If
        If Counter4 > 0 Then
            If IsSound Then
                stringa = "SUONO ON"
            Else
                stringa = "SUONO OFF"
            End If
            lx = LenString(stringa, 0)
            DrawString(stringa, 1018 - lx, 41, 0, Color.White)
        End If

    End Sub

    ''' <summary>
    ''' Draws template (p, r) with its top-left corner at (x, y): the string is read six characters
    ''' per row, and each non-X character is a hex tile drawn 18 pixels from its neighbors in the
    ''' color of piece p.
    ''' </summary>
    Public Sub DrawPiece(ByVal x As Int16, ByVal y As Int16, ByVal p As Int16, ByVal r As Int16)
        Dim col1 As Color = ColorPiece(p)
        Dim C1 As Int16
        Dim riga As String = PieceX(p, r)
        Dim val1 As String
        Dim V1 As Double
        C1 = 1
        For YB As Integer = y To y + 107 Step 18
            For XB As Integer = x To x + 107 Step 18
                val1 = Mid(riga, C1, 1)
                If val1 <> "X" Then
                    ' The tile's source x is its hex value × 18, for example "B" → 11 → 198.
                    V1 = Val("&H" & val1) * 18
                    PutText(SpritePezzi, XB, YB, CShort(V1), 0, CShort(V1 + 18), 18, col1)
                End If
                C1 += 1
            Next
        Next

    End Sub

    ''' <summary>
    ''' Fills the shared 3000-entry sequence: pieces 0..6 for set 0 alone, 7..24 for set 1 alone,
    ''' and 0..24 when both sets are on.
    ''' </summary>
    Public Sub MakeRandomPieces()
        For N1 As Integer = 0 To 2999
            If SelSet(0) And Not SelSet(1) Then NRandPiece(N1) = Int(Rnd(1) * 7)
            If Not SelSet(0) And SelSet(1) Then NRandPiece(N1) = Int(Rnd(1) * 18) + 7
            If SelSet(0) And SelSet(1) Then NRandPiece(N1) = Int(Rnd(1) * 25)
        Next

    End Sub

    '$----- PARTE IL GIOCO ------------------------------------------------------------------------------------------------
    Public Sub StartNewPart()

        ' A new match restarts at round 1 with scores, line counts, game-overs and the clock
        ' cleared; StartLevel then builds the boards.
        NRound = 1
        For N1 As Integer = 0 To 3
            PtPiePlayer(N1) = 0
            CounterPtP(N1) = 0
            YLineComplete(N1) = 0
            CLineComplete(N1) = 0
            PuntiPlayer(N1) = 0
            LinesPlayer(N1) = 0
            LnCnsPlayer(N1) = 0
            IsGameOver(N1) = False
        Next
        MinGame = 0
        SecGame = 0

        StartLevel()

    End Sub

    ''' <summary>
    ''' Prepares a round: a new shared piece sequence, empty boards with walls and floor, any preset
    ''' blocks, the first two pieces for each active player, then goals and names, ending in the
    ''' start overlay.
    ''' </summary>
    Public Sub StartLevel()
        MakeRandomPieces()

        For N1 As Integer = 0 To 3
            ' A player who lost in an earlier round keeps the old board and is not restarted.
            If IsGameOver(N1) Then Continue For
            Dim N2 As Int32
            Dim N3 As Int32
            Dim X1 As Int16
            For N2 = 0 To 21
                For N3 = 0 To 30
                    ' Columns outside 6..15 become 9000 and rows 26 and below become 9001; both
                    ' are below 9999, so the collision and landing checks treat them as solid.
                    X1 = 9999
                    If N2 < 6 Or N2 > 15 Then
                        X1 = 9000
                    End If
                    If N3 >= 26 Then
                        X1 = 9001
                    End If

                    TabPieces(N2, N3, N1) = X1
                Next
            Next

            SetLevels(N1)

            IndexPiece(N1) = 0
            XPiece(N1) = 0
            YPiece(N1) = 0
            NPiece(N1) = 1
            RPiece(N1) = 0
            NextPiece(N1) = 0
            MaxCountPiece(N1) = 54
            ' Two calls are needed. The first turns the NextPiece of 0 into the current piece and
            ' reads a preview; the second makes that preview current, so the first piece played is
            ' entry 1 of the sequence and the preview is entry 2.
            NewPiece(N1)
            NewPiece(N1)

        Next

        SetNames()

        IsStart = True
        IsEnd = False

    End Sub
    '$Region "Blocchi predefiniti per i livelli da 6 a 10"
    Public Sub SetLevels(ByVal g As Integer)
        ' Rounds 6 to 10 start with preset blocks. The pattern for the round is read ten
        ' characters per row, from column 6, starting at the row in nl2; each hex character
        ' becomes color index × 16 with tile 0, and "." leaves the cell empty.
        Dim stringa As String
        Dim nl() As String = New String(4) {}
        nl(0) = "0000..000011..11..112.222222.2.33333333."
        ' Start rows make each pattern end on row 25: the 40-character patterns start at row 22
        ' and the 50-character ones at row 21.
        Dim nl2() As Short = New Short() {22, 21, 21, 21, 22}

        nl(1) = "..4444444455..5555556666..6666777777..7788888888.."
        nl(2) = "99999999..AAAAAA..AABBBB..BBBBCC..CCCCCC..DDDDDDDD"
        nl(3) = "00......00..11..11......22......33..33..44......44"
        nl(4) = "....55......66..66..77......77..888888.."

        Dim jl As Integer
        Dim X1 As Integer
        Dim Y1 As Short
        Dim val1 As String
        If (NRound >= 6) And (NRound <= 10) Then
            X1 = NRound - 6
            stringa = nl(X1)
            jl = 6
            Y1 = nl2(X1)
            Try
                For i As Integer = 1 To Len(stringa)
                    val1 = Mid(stringa, i, 1)
                    If val1 <> "." Then
                        TabPieces(jl, Y1, g) = Val("&h" & val1) * 16
                    End If
                    jl += 1
                    If jl >= 16 Then
                        jl = 6
                        Y1 = Y1 + 1
                    End If

                Next

            Catch ex As Exception
                EndProg()
            End Try

        End If

    End Sub

    ''' <summary>
    ''' From round 11 on, this runs after each landing and, once enough landings have passed with a
    ''' low stack, makes the board harder. Rounds 11 to 15 drop one block into a random column;
    ''' rounds 16 to 20 push everything up one row and add a row of random blocks at the bottom.
    ''' </summary>
    Private Sub SetLastLevels(ByVal Ga As Int32)
        Dim X1 As Int16
        Dim rdt As Int32
        Dim JRDM As Single
        Dim Y1 As Int32
        Dim VV As Int32
        Dim XV As Int32
        Dim YV As Int32
        Dim lcY As Int32
        Try
            ' Nothing is added while a row is being cleared.
            If YLineComplete(Ga) > 0 Then Exit Sub
            rdt = 20 - NRound

            CounterLL(Ga) += 1
            ' The wait shrinks as rounds advance: round 12 gives rdt = 8 and acts on every 9th
            ' landing, and round 18 gives rdt = 2 and acts on every 6th.
            If CounterLL(Ga) < (5.0 + rdt / 2) Then
                Exit Sub
            End If
            CounterLL(Ga) = 0

            ' It acts only when rows 6 to 14+rdt are all empty; in round 12 only rows 23..25 may
            ' hold blocks, and any higher block cancels the addition.
            For YV = 6 To 14 + rdt

                For XV = 6 To 15
                    VV = TabPieces(XV, YV, Ga)
                    If VV < 9999 Then Exit Sub

                Next

            Next

            ' Rounds 11 to 15 fall through to the single-block step below.
            If (NRound >= 11) And (NRound <= 15) Then

            ElseIf (NRound >= 16) And (NRound <= 20) Then
                GoTo LibFullLines

            Else
                Return

            End If

RinRandBlock:
            ' Picks a column from 6..15 and finds its lowest empty cell, searching upward from row
            ' 25; a full column ends the step.
            JRDM = Int(Rnd(1) * 10) + 6
            For X1 = 25 To 6 Step -1
                Y1 = TabPieces(JRDM, X1, Ga)
                If Y1 = 9999 Then Exit For
            Next
            If X1 < 6 Then Return

            lcY = 0
            For YV = 6 To 15
                VV = TabPieces(YV, X1, Ga)
                If VV < 9999 Then lcY += 1
            Next

            ' The block is placed only if its row has at most 8 other blocks, so the insertion
            ' never completes a line; otherwise another column is tried.
            If lcY < 9 Then
                TabPieces(JRDM, X1, Ga) = 0

            Else
                GoTo RinRandBlock
            End If
            Exit Sub

LibFullLines:

            ' Rows 6..24 each take a copy of the row below, which frees row 25.
            For XV = 6 To 24
                For YV = 6 To 15
                    TabPieces(YV, XV, Ga) = TabPieces(YV, XV + 1, Ga)

                Next
            Next

LLAGGIUNGI:
            For XV = 6 To 15
                TabPieces(XV, 25, Ga) = 9999
            Next

            ' Each bottom cell is filled with a chance of 5 in 6, in color 0..7 with tile 0; rows
            ' with more than 8 blocks are rolled again, so at least two holes remain.
            For XV = 6 To 15
                If Int(Rnd(1) * 6) > 0 Then
                    TabPieces(XV, 25, Ga) = Int(Rnd(1) * 8) * 16
                End If
            Next

            lcY = 0
            For XV = 6 To 15
                If TabPieces(XV, 25, Ga) < 9999 Then
                    lcY += 1

                End If
            Next

            If lcY > 8 Then GoTo LLAGGIUNGI

        Catch ex As Exception
            EndProg()
        End Try
    End Sub

    ''' <summary>
    ''' Makes the preview piece current, reads the next entry of the shared sequence as the new
    ''' preview, places the piece at the spawn point and ranks its placements.
    ''' </summary>
    Public Sub NewPiece(ByVal g As Integer)
        CountPiece(g) = 0

        NPiece(g) = NextPiece(g)
        IndexPiece(g) += 1

        ' After the last entry the sequence restarts at entry 70, not at 0.
        If IndexPiece(g) > 2999 Then
            IndexPiece(g) = 70
        End If
        NextPiece(g) = NRandPiece(IndexPiece(g))
        ' x = 72 puts the template at columns 8..13 and y = 0 at rows 0..5.
        XPiece(g) = 72
        YPiece(g) = 0
        RPiece(g) = 0

        SetMoveCPU(g)

    End Sub

    ''' <summary>
    ''' Ranks every straight drop of the current piece. For each existing rotation and each of 16
    ''' horizontal positions, it finds where the piece would land, scores the placement and records
    ''' it. Then it sorts the records best first and, for a weaker computer player, copies a lesser
    ''' record into slot 0.
    ''' </summary>
    Public Sub SetMoveCPU(ByVal g As Integer)
        Dim RP1 As Int16
        Dim XX As Int32
        Dim YY As Int32
        Dim N1 As Int32
        Dim N2 As Int32
        Dim N3 As Int32
        Dim N4 As Int32
        Dim N5 As Int32
        Dim N6 As Int32
        Dim HPiece As Int32
        Dim LnPiece As Int32
        Dim NCell As Int32
        Dim PtPez As Int16

        Dim BlocchiOK As Int16
        Dim BloccoPiece As Int16
        Dim Prev1 As Int16
        Dim NP1 As Int16 = NPiece(g)
        Dim riga As String
        Dim ch1 As String

        Dim R1 As Int32
        Dim C1 As Int32

        Dim XR1 As Int32
        Dim YR1 As Int32
        Dim IsAdjP As Boolean
        Dim IsAdjR As Boolean

        Dim ValP As Int16
        Dim RndP As Int16

        ' Rotations are tried in order until the first one marked "-".
        For RotP As Integer = 0 To 3
            riga = PieceX(NP1, RotP)
            If riga = "-" Then

                Exit For
            End If
            'Tb Pezz----------
            C1 = 1
            ' Fills TbPezz(column, row) with hex tile values, 9999 for X; only the comparison with
            ' 9999 matters here.
            For XR1 = 0 To 5
                For YR1 = 0 To 5
                    ch1 = Mid(riga, C1, 1)
                    R1 = Val("&h" & ch1)
                    If ch1 = "X" Then
                        R1 = 9999
                    End If

                    TbPezz(YR1, XR1) = R1
                    C1 += 1
                Next
            Next

            ' -----------------------------------------------

            Try
                'PASSO 1: per ogni colonna il pezzo scende fino a toccare un blocco

                For nr As Int32 = -90 To 180 Step 18
                    ' nr runs from -90 to 180 pixels (template column -1 to 14) and nz from 0 to
                    ' 360 (template row 0 to 20), with the same formulas as GetXYPiece; for each
                    ' column, nz goes down until the piece lands.
                    For nz As Int32 = 0 To 360 Step 18

                        XX = Int(((nr) - 18) / 18) + 5
                        YY = Int(((nz) - 360) / 18) + 20

                        ' Template cells are scanned from the bottom right; the first one that
                        ' meets a wall or rests on something decides that column.
                        For N1 = 5 To 0 Step -1
                            For N2 = 5 To 0 Step -1
                                BlocchiOK = TbPezz(N1, N2)
                                If BlocchiOK < 9999 Then
                                    XR1 = XX + N1
                                    YR1 = YY + N2
                                    ' A cell overlapping a wall rules out the whole column,
                                    ' because the jump to PosAV ends the search for this nr.
                                    If Not ((XR1 < 0) Or (XR1 > 21) Or (YR1 < 0) Or (YR1 > 29)) Then
                                        'se il blocco va sul bordo la colonna non è valida
                                        If TabPieces(XR1, YR1, g) = 9000 Then GoTo PosAV

                                        'se sotto il blocco c'è un blocco occupato il pezzo si ferma qui
                                        If TabPieces(XR1, YR1 + 1, g) < 9999 Then

                                            'ricopia in TabPiecesP ---- del TabPieces

                                            For N3 = 5 To 16
                                                ' The first occupied cell found directly under a
                                                ' piece cell is where a straight drop from the top
                                                ' would stop. Both scratch boards get columns 5..16
                                                ' and rows 6..30, which include the walls and floor
                                                ' the scoring looks at.
                                                For N4 = 6 To 30
                                                    TabPiecesP(N3, N4) = TabPieces(N3, N4, g)
                                                    TabPiecesH(N3, N4) = TabPieces(N3, N4, g)
                                                Next
                                            Next

                                            '-----------------------------------------------
                                            'calcola lo spazio circostante al pezzo nelle varie posizioni e assegna un punteggio
                                            'per trovare le posizioni migliori e peggiori

                                            PtPez = 0
                                            ' Contact score: each piece cell on the board's edge
                                            ' scores +25 for a solid cell below it, or -15 for a
                                            ' gap there and a further -20 if the gap is two deep.
                                            ' Each side edge scores +10 against a solid neighbor
                                            ' and -5 against an empty one, and a cell above row 6
                                            ' costs 250.
                                            R1 = XX
                                            C1 = YY

                                            ' Example: a piece whose bottom row is four cells
                                            ' wide, resting on the floor from column 6, gets 4 ×
                                            ' 25 for the floor, +10 for the left wall and -5 for
                                            ' the empty column 10, so PtPez = 105.
                                            For N5 = 0 To 5
                                                For N6 = 0 To 5
                                                    If Not ((R1 < 6) Or (R1 > 15) Or (C1 < 0) Or (C1 > 25) Or (TbPezz(N6, N5) = 9999)) Then
                                                        If C1 < 6 Then
                                                            PtPez -= 250
                                                        End If

                                                        ' Only cells with no piece cell under them are
                                                        ' bottom edges; when the template cell below is part
                                                        ' of the piece, no score is given.
                                                        If IsOkTbPezz(N6, N5 + 1) Then
                                                            If (TbPezz(N6, N5 + 1) = 9999) Then

                                                                ' A counted neighbor becomes 9999 in the scratch
                                                                ' copy, so two piece cells sharing a support score
                                                                ' it once, and a second contact there scores as a
                                                                ' gap.
                                                                If TabPiecesH(R1, C1 + 1) < 9999 Then
                                                                    TabPiecesH(R1, C1 + 1) = 9999
                                                                    PtPez += 25

                                                                Else
                                                                    PtPez -= 15

                                                                    If TabPiecesH(R1, C1 + 2) = 9999 Then
                                                                        PtPez -= 20
                                                                    End If
                                                                End If

                                                            End If
                                                        Else
                                                            If TabPiecesH(R1, C1 + 1) < 9999 Then
                                                                TabPiecesH(R1, C1 + 1) = 9999
                                                                PtPez += 25

                                                            Else
                                                                PtPez -= 15
                                                                If TabPiecesH(R1, C1 + 2) = 9999 Then
                                                                    PtPez -= 20
                                                                End If
                                                            End If

                                                        End If

                                                        ' The same rule for left and right edges, using
                                                        ' TabPiecesP so that side counts stay apart from the
                                                        ' bottom counts kept in TabPiecesH.
                                                        IsAdjP = IsOkTbPezz(N6 - 1, N5)
                                                        If IsAdjP Then
                                                            If TbPezz(N6 - 1, N5) = 9999 Then
                                                                If TabPiecesP(R1 - 1, C1) < 9999 Then
                                                                    TabPiecesP(R1 - 1, C1) = 9999
                                                                    PtPez += 10

                                                                Else
                                                                    PtPez -= 5

                                                                End If

                                                            End If
                                                        Else
                                                            If TabPiecesP(R1 - 1, C1) < 9999 Then
                                                                TabPiecesP(R1 - 1, C1) = 9999
                                                                PtPez += 10

                                                            Else
                                                                PtPez -= 5

                                                            End If
                                                        End If

                                                        IsAdjR = IsOkTbPezz(N6 + 1, N5)

                                                        If IsAdjR Then
                                                            If TbPezz(N6 + 1, N5) = 9999 Then
                                                                If TabPiecesP(R1 + 1, C1) < 9999 Then
                                                                    TabPiecesP(R1 + 1, C1) = 9999
                                                                    PtPez += 10

                                                                Else
                                                                    PtPez -= 5

                                                                End If
                                                            End If
                                                        Else
                                                            If TabPiecesP(R1 + 1, C1) < 9999 Then
                                                                TabPiecesP(R1 + 1, C1) = 9999
                                                                PtPez += 10

                                                            Else
                                                                PtPez -= 5

                                                            End If
                                                        End If
                                                    End If

                                                    R1 = R1 + 1

                                                Next

                                                R1 = XX
                                                C1 += 1

                                            Next

                                            '-----------------------------------------------

                                            For N3 = 6 To 15
                                                ' Second pass: TabPiecesP gets a fresh copy of the
                                                ' board with the piece added, to count full rows,
                                                ' and TabPiecesH holds the piece alone, to measure
                                                ' how high it sits.
                                                For N4 = 6 To 25
                                                    TabPiecesP(N3, N4) = TabPieces(N3, N4, g)
                                                    TabPiecesH(N3, N4) = 9999

                                                Next

                                            Next

                                            '-----------------------------------------------
                                            R1 = XX
                                            C1 = YY

                                            For N5 = 0 To 5
                                                For N6 = 0 To 5
                                                    If (Not ((R1 < 6) Or (R1 > 15) Or (C1 < 0) Or (C1 > 25))) Then

                                                        BloccoPiece = TbPezz(N6, N5)
                                                        If BloccoPiece < 9999 Then

                                                            TabPiecesP(R1, C1) = BloccoPiece

                                                            TabPiecesH(R1, C1) = BloccoPiece

                                                        End If
                                                    End If
                                                    R1 = R1 + 1

                                                Next

                                                R1 = XX
                                                C1 += 1

                                            Next

                                            '-------------------------------RICERCA LINEE MULTIPLE E ALTEZZA PIU ALTA------------------------------

                                            LnPiece = 0
                                            ' Counts the rows 6..25 that the placement would fill
                                            ' completely.
                                            For N5 = 6 To 25
                                                NCell = 0
                                                For N6 = 6 To 15
                                                    If TabPiecesP(N6, N5) < 9999 Then
                                                        NCell += 1
                                                    End If

                                                Next
                                                If NCell = 10 Then
                                                    LnPiece += 1
                                                End If

                                            Next
                                            ' Height is 25 minus the topmost piece row, so a piece
                                            ' reaching row 23 has height 2; a piece entirely above
                                            ' row 6 keeps 25.
                                            HPiece = 25
                                            For N5 = 6 To 25
                                                For N6 = 6 To 15
                                                    If TabPiecesH(N6, N5) < 9999 Then
                                                        HPiece = 25 - N5
                                                        N6 = 16
                                                        N5 = 26

                                                    End If
                                                Next
                                            Next

                                            ' One record per rotation and column, so a call makes
                                            ' at most 4 × 16 = 64 records, within the 301 slots.
                                            LtoPiece(g, RP1) = LnPiece
                                            PtoPiece(g, RP1) = PtPez
                                            HtoPiece(g, RP1) = HPiece
                                            XtoPiece(g, RP1) = nr
                                            YtoPiece(g, RP1) = nz
                                            RtoPiece(g, RP1) = RotP
                                            RP1 = RP1 + 1
                                            ' Jumps to the next nr once this column has landed.
                                            GoTo PosAV

                                        End If

                                    End If

                                End If
                            Next
                        Next

                    Next

PosAV:
                Next

            Catch ex As Exception
                EndProg()

            End Try

        Next

        'PASSO 2 ---------selezione parametri migliori, prima le altezze
        HPiece = 30
        ' Heights become relative to the lowest candidate, so the best height scores 0.
        For XX = 0 To RP1 - 1
            If HtoPiece(g, XX) < HPiece Then
                HPiece = HtoPiece(g, XX)
            End If
        Next
        For XX = 0 To RP1 - 1
            HtoPiece(g, XX) -= HPiece
        Next

        For XX = 0 To RP1 - 1
            ' Value = 88 per full line + 2 per contact point - 48 per row of relative height. For
            ' example, one line, 60 contact points and height 2 give 88 + 120 - 96 = 112.
            ValP = LtoPiece(g, XX) * 88 + PtoPiece(g, XX) * 2 - HtoPiece(g, XX) * 48
            ' A random offset of -10..10 is added only while the player is early in the sequence,
            ' below about entry 60, so the computer's first placements vary.
            RndP = Int(Rnd(1) * 21) - 10
            If IndexPiece(g) < 60 + RndP Then ValP = ValP + RndP
            VtoPiece(g, XX) = ValP

        Next
        'ordina dal migliore (max punteggio)

        For XX = 0 To RP1 - 1
            ' Swapping whenever the earlier-indexed record has the larger value, over every index
            ' pair, leaves the records in descending order, with the best in slot 0.
            For YY = 0 To RP1 - 1
                N1 = VtoPiece(g, XX)
                N2 = VtoPiece(g, YY)
                If N1 > N2 Then
                    ExchangeV(g, XX, YY)
                End If

            Next
        Next

        'inserisce i punteggi con peggiori caratteristiche per la CPU facile

        If TypeControl(g) = 2 Then
            ' Only computer players are weakened: level 0 uses the second or third best placement,
            ' level 1 the best or second best, and higher levels keep the best.
            Prev1 = CPULevel(g)
            N3 = 0
            If Prev1 = 0 Then

                N3 = Int(Rnd(1) * 2) + 1
            End If
            If Prev1 = 1 Then
                N3 = Int(Rnd(1) * 2)
            End If

            XtoPiece(g, 0) = XtoPiece(g, N3)
            YtoPiece(g, 0) = YtoPiece(g, N3)
            RtoPiece(g, 0) = RtoPiece(g, N3)

        End If

    End Sub
    ''' <summary>
    ''' Swaps two candidate records across all seven lists together, so each record's x, y, rotation
    ''' and scores stay together during the sort.
    ''' </summary>
    Public Sub ExchangeV(ByVal g As Int32, ByVal I As Int32, ByVal j As Int32)
        Dim NC As Int16

        NC = VtoPiece(g, I)
        VtoPiece(g, I) = VtoPiece(g, j)
        VtoPiece(g, j) = NC

        NC = LtoPiece(g, I)
        LtoPiece(g, I) = LtoPiece(g, j)
        LtoPiece(g, j) = NC

        NC = PtoPiece(g, I)
        PtoPiece(g, I) = PtoPiece(g, j)
        PtoPiece(g, j) = NC

        NC = HtoPiece(g, I)
        HtoPiece(g, I) = HtoPiece(g, j)
        HtoPiece(g, j) = NC

        NC = XtoPiece(g, I)
        XtoPiece(g, I) = XtoPiece(g, j)
        XtoPiece(g, j) = NC

        NC = YtoPiece(g, I)
        YtoPiece(g, I) = YtoPiece(g, j)
        YtoPiece(g, j) = NC

        NC = RtoPiece(g, I)
        RtoPiece(g, I) = RtoPiece(g, j)
        RtoPiece(g, j) = NC

    End Sub
    ''' <summary>
    ''' True when (dx, dy) lies inside the 6×6 template; cells outside it count as empty edges in
    ''' the scoring.
    ''' </summary>
    Public Function IsOkTbPezz(ByVal dx As Int32, ByVal dy As Int32) As Boolean
        If dx < 0 Or dy < 0 Or (dx > 5) Or (dy > 5) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Builds each player's action bits for this frame from the held keyboard state or joystick
    ''' state, then turns them into press edges in KNowPlayer and held bits in KOldPlayer.
    ''' </summary>
    Public Sub ReadKeyJoy4Players()

        ' Keys per player: player 1 uses the arrows and Right Ctrl, player 2 A, D, Z and Left
        ' Ctrl, player 3 J, L, M and N, and player 4 the number pad keys 4, 6, 2 and 0.
        KeysPlayer(0, 0) = Key.LeftArrow
        KeysPlayer(1, 0) = Key.RightArrow
        KeysPlayer(2, 0) = Key.DownArrow
        KeysPlayer(3, 0) = Key.RightControl
        KeysPlayer(0, 1) = Key.A
        KeysPlayer(1, 1) = Key.D
        KeysPlayer(2, 1) = Key.Z
        KeysPlayer(3, 1) = Key.LeftControl
        KeysPlayer(0, 2) = Key.J
        KeysPlayer(1, 2) = Key.L
        KeysPlayer(2, 2) = Key.M
        KeysPlayer(3, 2) = Key.N

        KeysPlayer(0, 3) = Key.NumberPad4
        KeysPlayer(1, 3) = Key.NumberPad6
        KeysPlayer(2, 3) = Key.NumberPad2
        KeysPlayer(3, 3) = Key.NumberPad0

        Try
            Dim X As Int16
            Dim Y As Int16
            Dim XJoy As Int32
            Dim YJoy As Int32
            Dim DX1 As Int32
            Dim DY1 As Int32
            Dim DZ1 As Int16
            Dim CptNow As Byte

            Dim C1 As Boolean()
            '-------preleva i tasti in ordine per tutti i giocatori
            For N1 As Integer = 0 To 3
                ' Computer players leave their bits at zero, because MovePiecePlayers steers them
                ' from the candidate list.
                CptNow = 0

                ' Keyboard players read KeyboardStateOld, the held state just refreshed by
                ' SetTasti2, and set bit 1 for left, 2 for right, 4 for down and 8 for rotate.
                Select Case TypeControl(N1)
                    Case 0
                        'tastiera-------------------------
                        If KeyboardStateOld(KeysPlayer(0, N1)) Then  '0
                            CptNow = 1
                        End If
                        If KeyboardStateOld(KeysPlayer(1, N1)) Then  '1
                            CptNow = CptNow Or 2
                        End If
                        If KeyboardStateOld(KeysPlayer(2, N1)) Then  '2
                            CptNow = CptNow Or 4
                        End If
                        If KeyboardStateOld(KeysPlayer(3, N1)) Then '3
                            CptNow = CptNow Or 8
                        End If
                End Select
                If JoyAttivo(N1) Then

                    Select Case TypeControl(N1)

                        Case 1
                            Joystick1Data(N1)

                            C1 = statej(N1).GetButtons

                            ' The axes are divided by 5000 and reduced to their sign, so small
                            ' deflections count as centre; a direction replaces, not adds to, the
                            ' bits already set.
                            XJoy = statej(N1).X / 5000
                            YJoy = statej(N1).Y / 5000

                            DX1 = Math.Sign(XJoy)
                            DY1 = Math.Sign(YJoy)

                            DZ1 = DRZ(DX1 + 1, DY1 + 1)

                            If DZ1 = 7 Then CptNow = 1 'sx
                            If DZ1 = 3 Then CptNow = 2 'dx
                            If DZ1 = 5 Then CptNow = 4 'giù

                            ' Button 0 rotates, button 4 pauses and button 6 toggles the ghost.
                            If C1(0) Then CptNow = CptNow Or 8
                            If C1(4) Then CptNow = CptNow Or 16
                            If C1(6) Then CptNow = CptNow Or 32

                    End Select

                Else
                    X = 0
                    Y = 0
                End If

                ' (now Or old) Xor old keeps only bits that are newly set: old 0101 and now 0110
                ' give 0010, so holding a key fires its action once.
                KNowPlayer(N1) = CptNow Or KOldPlayer(N1)
                KNowPlayer(N1) = KNowPlayer(N1) Xor KOldPlayer(N1)
                KOldPlayer(N1) = CptNow
            Next

        Catch

        End Try
    End Sub
    '$Region "sposta in orizzontale e in verticale del blocco giocante"
    Public Sub MovePiecePlayers()
        Dim YT1 As Boolean = True
        ' F5 flips sound and shows its state for 60 frames; turning sound off also stops any
        ' playing clip.
        If KeyboardStateNow(Key.F5) Then
            Counter4 = 60
            IsSound = IsSound Xor YT1
            If Not (IsSound) Then
                StopSounds()

            End If
        End If

        ' Until Space is pressed, the start overlay holds every board still.
        If IsStart Then
            If KeyboardStateNow(Key.Space) Then
                IsStart = False
            End If
        Else
            If Not (IsEnd) Then

                ' The round ends when every player is out or finished; in the timed mode, places
                ' are then given by points.
                Dim Ng1 As Int32 = 0
                For N1 As Integer = 0 To 3
                    If IsGameOver(N1) Or IsLevelComplete(N1) Then Ng1 += 1

                Next
                If Ng1 = 4 Then

                    IsEnd = True
                    If TypeGame = 1 Then
                        SetClassPt()

                    End If

                End If

            Else
                ' At the end of a round, a player who is out shows no missing lines.
                For N1 As Integer = 0 To 3
                    If IsGameOver(N1) Then LMancPlayer(N1) = 0
                Next

                ' Space is ignored for 90 frames after a line animation; then it returns to the
                ' menu, except in mode 0 before the last round, where it starts the next round.
                If Counter3 = 0 Then
                    If KeyboardStateNow(Key.Space) Then
                        If TypeGame > 0 Then
                            TypeScreen = 1
                            VisualizzaCursore()
                        Else
                            If NRound = RoundsToEnd Then
                                TypeScreen = 1
                                VisualizzaCursore()
                                Exit Sub

                            End If

                            NRound = NRound + 1
                            StartLevel()

                        End If
                        Exit Sub

                    End If

                End If

            End If

            ' Each board advances even on the end screen, so a running clear animation can finish.
            For N1 As Integer = 0 To 3
                If CounterPtP(N1) > 0 Then
                    CounterPtP(N1) -= 1
                End If
                If IsGameOver(N1) Then Continue For

                Dim YCY As Int16 = YLineComplete(N1)

                ' Clear animation: on the first frame AdjustBlocks fixes the tiles next to the
                ' row. On the frame where the counter passes 16, every row above shifts down one
                ' and CheckLines looks for the next full row, so a chain clears one row at a time.
                If YCY > 0 Then
                    Counter3 = 90
                    Dim CCY As Int16 = CLineComplete(N1)

                    If CCY = 0 Then

                        AdjustBlocks(YCY, N1)

                    End If

                    CLineComplete(N1) = CCY + 1

                    If CCY > 16 Then
                        YLineComplete(N1) = 0
                        For N2 As Integer = YCY To 6 Step -1
                            For N3 As Integer = 6 To 15
                                TabPieces(N3, N2, N1) = TabPieces(N3, N2 - 1, N1)
                            Next
                        Next
                        CheckLines(N1)
                    End If
                Else

                    ' A board that met its goal stops taking pieces but still animates any row it
                    ' is clearing.
                    If IsLevelComplete(N1) Then GoTo NChkGmP
                    '$Region "DEFINIZIONE DEL MOTORE CPU"
                    Dim MvDown As Boolean = False
                    Dim AutoDown As Boolean = True
                    Dim K1 As Int16 = TypeControl(N1)

                    ' Humans drop faster while the down bit is held; computer players force one
                    ' row down every TriggerCPU + 1 frames.
                    If K1 < 2 Then
                        If (KOldPlayer(N1) And 4) = 4 Then MvDown = True

                    Else
                        CPUCounter(N1) = CPUCounter(N1) + 1
                        Dim CPUCnt As Int16 = CPUCounter(N1)
                        Dim LvCPU As Int16 = AltCol(N1)
                        Dim TriggerCPU As Int16

                        ' Base delay by level (7, 5, 3, 0 frames), lengthened by 2 for each height
                        ' threshold passed; a beginner with a stack 13 high waits 7 + 2 + 2 = 11,
                        ' so it drops every 12 frames.
                        Select Case CPULevel(N1)
                            Case 0
                                TriggerCPU = 7
                            Case 1
                                TriggerCPU = 5
                            Case 2
                                TriggerCPU = 3
                                If LvCPU > 16 Then TriggerCPU = TriggerCPU + 2
                            Case 3
                                TriggerCPU = 0
                                If LvCPU > 16 Then TriggerCPU = TriggerCPU + 2
                                If LvCPU > 17 Then TriggerCPU = TriggerCPU + 2

                        End Select

                        If LvCPU > 10 Then TriggerCPU = TriggerCPU + 2
                        If LvCPU > 12 Then TriggerCPU = TriggerCPU + 2
                        If LvCPU > 14 Then TriggerCPU = TriggerCPU + 2

                        If CPUCnt > TriggerCPU Then
                            CPUCnt = 0
                            MvDown = True
                            StopDown(N1) = False
                        End If

                        CPUCounter(N1) = CPUCnt
                    End If

                    ' After a lock, a down key still held is ignored for the new piece until it is
                    ' released; computer players clear StopDown above, so this never blocks them.
                    If Not (StopDown(N1) And MvDown) Then
                        StopDown(N1) = False
                        If MvDown Then
                            ' Setting the counter past the delay makes the piece fall one row this
                            ' frame.
                            CountPiece(N1) = MaxCountPiece(N1) + 1
                        End If

                    End If
                    ' The landing test runs only when the piece is about to fall or is being
                    ' pushed down. With a delay of 54, a piece that has come to rest can still
                    ' slide or turn for about 53 frames before it locks.
                    If CountPiece(N1) >= MaxCountPiece(N1) - 1 Then AutoDown = False

                    If MvDown Then
                        AutoDown = False
                    End If

                    ' At y = 360 the piece is clamped to the bottom and locked.
                    If (YPiece(N1) >= 360) And (AutoDown = False) Then
                        YPiece(N1) = 360
                        PieceEnd(N1)
                    ElseIf IsPieceEnd(N1) And (AutoDown = False) Then
                        PieceEnd(N1)
                    Else

                        Dim KNowX As Byte = 0

                        If K1 < 2 Then
                            KNowX = KNowPlayer(N1)
                        Else

                            ' Computer players steer only on odd frames: one step toward the
                            ' target x and one rotation toward the target turn per move.
                            If (Counter1 And 1) Then
                                Dim XTP As Int16 = XtoPiece(N1, 0)
                                Dim RTP As Int16 = RtoPiece(N1, 0)

                                If XPiece(N1) > XTP Then
                                    KNowX = KNowX Or 1
                                End If
                                If XPiece(N1) < XTP Then
                                    KNowX = KNowX Or 2
                                End If
                                If RPiece(N1) <> RTP Then
                                    KNowX = KNowX Or 8
                                End If

                            End If

                        End If

                        ' Masking with 3 rejects left and right pressed together.
                        If (KNowX And 3) = 1 Then TryMoveSx(N1)
                        If (KNowX And 3) = 2 Then TryMoveDx(N1)
                        If (KNowX And 8) <> 0 Then TryRotPiece(N1)
                        CountPiece(N1) += 1
                        ' A fall that collides is undone, so a resting piece stays put until the
                        ' landing test locks it.
                        If CountPiece(N1) > MaxCountPiece(N1) Then
                            CountPiece(N1) = 0
                            YPiece(N1) += 18

                            If IsPieceCollis(N1) Then YPiece(N1) -= 18

                        End If
                    End If

                End If

NChkGmP:
            Next
        End If

    End Sub
    ''' <summary>
    ''' TryMoveSx and TryMoveDx move 18 pixels and undo the move when the new position overlaps
    ''' anything solid.
    ''' </summary>
    Public Sub TryMoveSx(ByVal g As Int32)
        XPiece(g) -= 18
        If IsPieceCollis(g) Then XPiece(g) += 18
    End Sub
    Public Sub TryMoveDx(ByVal g As Int32)
        XPiece(g) += 18
        If IsPieceCollis(g) Then XPiece(g) -= 18

    End Sub
    ''' <summary>
    ''' Advances to the next rotation that exists, wrapping after 3; if that rotation overlaps
    ''' anything, the old one is kept.
    ''' </summary>
    Public Sub TryRotPiece(ByVal g As Int32)
        Dim Prev1 As Short = RPiece(g)
        Dim NP1 As Short = NPiece(g)
        Dim ct As Short = Prev1
        Do

            ct += 1
            If ct = 4 Then ct = 0
        Loop While PieceX(NP1, ct) = "-"

        RPiece(g) = ct
        If IsPieceCollis(g) Then RPiece(g) = Prev1
    End Sub
    ''' <summary>
    ''' Turns pixel position into the board cell under the template's top-left corner: x 72 gives
    ''' Int(54/18) + 5 = 8, y 0 gives Int(-20) + 20 = 0, and y 360 gives row 20.
    ''' </summary>
    Public Sub GetXYPiece(ByRef a As Int32, ByRef b As Int32, ByVal g As Int32)
        a = Int(((XPiece(g)) - 18) / 18) + 5
        b = Int(((YPiece(g)) - 360) / 18) + 20

    End Sub
    '$Region "GESTIONE DEL PEZZO FERMO NEL PIANO DI GIOCO"
    Public Sub PieceEnd(ByVal g As Int32)

        ' Locks the falling piece. It scores contacts, writes the piece into the board, ends the
        ' player's game if anything reaches row 5, and otherwise checks lines, applies late-round
        ' additions and brings in the next piece.
        StopDown(g) = True
        Dim X1 As Int32
        Dim Y1 As Int32
        Dim PunteggioNP As Int32
        Dim V1 As Int32
        Dim V2 As Int32
        Dim N1 As Int32
        Dim N2 As Int32
        Dim S2 As Int16
        '-----------------------------------------------
        Try
            GetXYPiece(X1, Y1, g)
            ' TbPezz is refilled from the current piece, since SetMoveCPU may have left another
            ' piece's template in it.
            SetTbPezz(g)
            'ricopia in TabPiecesP ---- del TabPieces
            For N1 = 5 To 16
                ' Columns 5..16 and rows 0..26 cover every neighbor that the scoring below can
                ' read.
                For N2 = 0 To 26
                    TabPiecesP(N1, N2) = TabPieces(N1, N2, g)

                Next
            Next

            '-----------------------------------------------
            PunteggioNP = 0
            V1 = X1
            V2 = Y1
            ' Each piece cell on the board scores 10 for each occupied neighbor to its left,
            ' right, below, below-left and below-right; walls and floor count as occupied. The
            ' piece is not yet in the board, so its own cells never count.
            For N3 As Integer = 0 To 5
                For N4 As Integer = 0 To 5
                    If Not ((V1 < 6) Or (V1 > 15) Or (V2 < 0) Or (V2 > 25) Or (TbPezz(N4, N3) = 9999)) Then

                        ' Example: a cell in column 6, row 25, with an empty right neighbor scores
                        ' the wall to its left, the floor below and both lower corners, for 40.
                        If TabPiecesP(V1 - 1, V2) < 9999 Then

                            TabPiecesP(V1 - 1, V2) = 9999
                            PunteggioNP += 10

                        End If
                        If TabPiecesP(V1 + 1, V2) < 9999 Then

                            TabPiecesP(V1 + 1, V2) = 9999
                            PunteggioNP += 10

                        End If
                        If TabPiecesP(V1, V2 + 1) < 9999 Then

                            TabPiecesP(V1, V2 + 1) = 9999

                            PunteggioNP += 10

                        End If
                        If (TabPiecesP(V1 - 1, V2 + 1) < 9999) Then

                            TabPiecesP(V1 - 1, V2 + 1) = 9999
                            PunteggioNP += 10

                        End If
                        If (TabPiecesP(V1 + 1, V2 + 1) < 9999) Then

                            TabPiecesP(V1 + 1, V2 + 1) = 9999

                            PunteggioNP += 10

                        End If

                    End If

                    V1 = V1 + 1

                Next

                V1 = X1
                V2 = V2 + 1

            Next
            '----------------------------------------------

            PuntiPlayer(g) += PunteggioNP
            ' The contact score is shown as a message under the board for 50 frames.
            PtPiePlayer(g) = PunteggioNP
            CounterPtP(g) = 30 + 20

            '-------------------------------------------------
            'ricopia il pezzo definito in TbPezz nei pezzi definiti nel TabPieces.
            V1 = X1
            V2 = Y1

            ' Only template cells inside the array bounds are written; each keeps the tile and
            ' color value built by SetTbPezz.
            For N7 As Integer = 0 To 5
                For N8 As Integer = 0 To 5
                    If Not ((V1 < 0) Or (V1 > 21) Or (V2 < 0) Or (V2 > 30)) Then

                        S2 = TbPezz(N8, N7)
                        If S2 < 9999 Then
                            TabPieces(V1, V2, g) = S2

                        End If

                    End If

                    V1 = V1 + 1

                Next

                V1 = X1
                V2 = V2 + 1

            Next
            '--------------------------------------------
            For V1 = 6 To 15
                ' Any locked cell in row 5 ends the player's game; the early exit also skips the
                ' line check and any new piece.
                If TabPieces(V1, 5, g) < 9999 Then
                    IsGameOver(g) = True
                    Exit Sub
                End If

            Next

            ' CheckLines also ranks placements again when no full row is left.
            CheckLines(g)

        Catch
        End Try

        ' Late rounds may add blocks after every landing.
        If NRound > 10 Then SetLastLevels(g)

        ' Here the next piece spawns and is ranked, before any full row has been removed;
        ' CheckLines ranks it again after each collapse.
        NewPiece(g)

    End Sub
    ''' <summary>
    ''' True when any cell of the piece has a solid cell directly beneath it; walls and floor count,
    ''' and cells outside the array are ignored.
    ''' </summary>
    Public Function IsPieceEnd(ByVal g As Int32) As Boolean
        Dim S1 As Int16
        Dim N2 As Int32
        Dim N3 As Int32
        Dim N4 As Int32
        Dim N5 As Int32
        Dim ct1 As Int32
        Dim ct2 As Int32

        SetTbPezz(g)
        Try
            GetXYPiece(N2, N3, g)
            '-------------------------------------------------
            For ct1 = 0 To 5 'ct1 manda avanti le colonne del pezzo

                For ct2 = 5 To 0 Step -1 'ct2 gestisce le righe del pezzo

                    S1 = TbPezz(ct1, ct2)
                    If S1 < 9999 Then
                        N4 = N2 + ct1
                        N5 = N3 + ct2 + 1

                        If Not ((N4 < 0) Or (N4 > 21) Or (N5 < 0) Or (N5 > 30)) Then

                            If TabPieces(N4, N5, g) < 9999 Then Return True

                        End If

                    End If

                Next

            Next

        Catch

        End Try

        Return False

    End Function

    ''' <summary>
    ''' True when any cell of the piece overlaps a solid cell at its current position and rotation;
    ''' moves, rotations and falls use it to undo themselves.
    ''' </summary>
    Public Function IsPieceCollis(ByVal g As Int32) As Boolean
        Dim S1 As Int16
        Dim N2 As Int32
        Dim N3 As Int32
        Dim N4 As Int32
        Dim N5 As Int32
        Dim ct1 As Int32
        Dim ct2 As Int32
        SetTbPezz(g)

        Try
            GetXYPiece(N2, N3, g)
            '-------------------------------------------------
            For ct1 = 0 To 5 'ct1 manda avanti le colonne del pezzo

                For ct2 = 5 To 0 Step -1 'ct2 gestisce le righe del pezzo

                    S1 = TbPezz(ct1, ct2)
                    If S1 < 9999 Then
                        N4 = N2 + ct1
                        N5 = N3 + ct2
                        If Not ((N4 < 0) Or (N4 > 21) Or (N5 < 0) Or (N5 > 30)) Then
                            If TabPieces(N4, N5, g) < 9999 Then Return True

                        End If

                    End If

                Next

            Next

        Catch

        End Try

        Return False

    End Function

    '$-----------------------------------------------------------------------------------------------------

    Public Sub SetTbPezz(ByVal g As Int32)
        ' Loads the current piece's template into TbPezz(column, row): each cell becomes its tile
        ' plus NPiece × 16, for example tile "B" of piece 2 gives 11 + 32 = 43, and X gives 9999.
        Dim N4 As Int16
        Dim C1 As Int32 = 1
        Dim ct1 As Int32
        Dim ct2 As Int32
        Dim Riga1 As String
        Dim val2 As Int32
        Dim val1 As String
        '---------------------------------
        Riga1 = PieceX(NPiece(g), RPiece(g))

        val2 = NPiece(g) * 16
        For ct2 = 0 To 5
            For ct1 = 0 To 5
                val1 = Mid(Riga1, C1, 1) 'definisce il colore
                N4 = Val("&h" & val1) + val2
                If val1 = "X" Then N4 = 9999
                TbPezz(ct1, ct2) = N4
                C1 += 1
            Next
        Next

    End Sub

    '$Region "CONTROLLO DI FINE LINEA"
    Public Sub CheckLines(ByVal g As Int32)
        ' Finds the topmost full row in rows 6..25 and starts its clear animation, updating line
        ' counts and round goals. When no full row is left, it scores the chain, checks the
        ' timed-mode end, records the stack height and ranks the current piece again.
        Dim LnCnsPlayer1 As Int16
        Dim C1 As Int32
        Dim strP() As String = New String() {"", "Singola ", "Doppia ", "Tripla ", "Tetrix ", "Cinque ", "", "", "", ""}
        Dim CY1 As Int32 = 338
        Dim CY As Int32
        Dim CX As Int32
        Dim CV1 As Int32

        ' Any empty cell sends the scan to the next row.
        For CY = 6 To 25
            For CX = 6 To 15
                CV1 = TabPieces(CX, CY, g)
                If CV1 = 9999 Then GoTo CLN

            Next

            ' Each player's sound alias was opened separately by LoadSounds, so several boards can
            ' sound at once.
            PlaySounds("PL" & g)
            LinesPlayer(g) += 1

            ' Only one row is handled per call; MovePiecePlayers calls again after the collapse,
            ' which is how a chain builds up in LnCnsPlayer.
            YLineComplete(g) = CY
            CLineComplete(g) = 0

            LnCnsPlayer(g) = LnCnsPlayer(g) + 1
            LMancPlayer(g) = LMancPlayer(g) - 1
            ' In mode 0, reaching the quota gives a place once and marks the board finished; later
            ' rows in the same chain do not give another place.
            If TypeGame = 0 And LMancPlayer(g) <= 0 Then
                LMancPlayer(g) = 0
                If Not (IsLevelComplete(g)) Then
                    SetPosition(g)
                End If
                IsLevelComplete(g) = True
            End If

            ' In mode 2, the board finishes when its total lines reach the target.
            If TypeGame = 2 Then
                If LinesPlayer(g) >= LinesToWin Then
                    If Not (IsLevelComplete(g)) Then
                        SetPosition(g)

                    End If
                    IsLevelComplete(g) = True
                End If

            End If

            Exit Sub

CLN:
            CY1 += 18
        Next

        ' The chain ends here: for example, two rows cleared in a row add PtLines(2) = 500 and
        ' show "DOPPIA 500" for 80 frames.
        LnCnsPlayer1 = LnCnsPlayer(g)
        If LnCnsPlayer1 > 0 Then

            PuntiPlayer(g) += PtLines(LnCnsPlayer1)
            PtPiePlayer(g) = strP(LnCnsPlayer1).ToUpper & PtLines(LnCnsPlayer1)

            CounterPtP(g) = 30 + 50

            If (TypeGame = 0) And (LMancPlayer(g) <= 0) Then
                IsLevelComplete(g) = True

            End If

        End If

        LnCnsPlayer(g) = 0

        ' When the countdown has reached 0:00, a board finishes on its next landing.
        If (TypeGame = 1) And (MinGame = 0) And (SecGame = 0) Then
            IsLevelComplete(g) = True

        End If

        ' The first occupied row found from the top gives the height; an empty board gives 0.
        Dim Altezza1 As Int16 = 0
        For N2 As Integer = 6 To 25
            For N3 As Integer = 6 To 15
                C1 = TabPieces(N3, N2, g)
                If C1 < 9999 Then
                    Altezza1 = 25 - N2
                    N3 = 16
                    N2 = 26

                End If

            Next
        Next

        AltCol(g) = Altezza1
        ' The board may have changed since NewPiece ranked the piece, so it is ranked again here.
        SetMoveCPU(g)

    End Sub
    '---$Region "GESTIONE DELLE POSIZIONI A FINE PARTITA"
    Public Sub SetPosition(ByVal g As Int32)
        ' Places go to the order in which boards finish; SetNames resets CurrPos to 1 at every
        ' round.
        FinalPos(g) = CurrPos
        CurrPos += 1

    End Sub

    '---$Region "SET CLASSIFICHE GIOCATORI"
    Public Sub SetClassPt()
        ' Ranks the four players by points for the timed mode, counting a player who is out as 0,
        ' and writes places 1 to 4 into FinalPos.
        Dim PtTT() As Integer = New Integer(3) {}
        Dim PP() As Integer = New Integer(3) {}
        Dim PtPl As Int32

        For N1 As Integer = 0 To 3
            PP(N1) = N1
            PtTT(N1) = PuntiPlayer(N1)
            If IsGameOver(N1) Then PtTT(N1) = 0
        Next

        ' The same all-pairs exchange as SetMoveCPU leaves points in descending order, and PP
        ' carries player numbers along so places can be assigned to them.
        For N1 As Integer = 0 To 3
            For N2 As Integer = 0 To 3
                If PtTT(N1) > PtTT(N2) Then
                    PtPl = PP(N1)
                    PP(N1) = PP(N2)
                    PP(N2) = PtPl
                    PtPl = PtTT(N1)
                    PtTT(N1) = PtTT(N2)
                    PtTT(N2) = PtPl
                End If
            Next
        Next

        For N1 As Integer = 0 To 3
            FinalPos(PP(N1)) = N1 + 1

        Next

    End Sub

    ''' <summary>
    ''' For a row being cleared, remaps the tile nibble of each occupied cell in the row above and
    ''' the row below through fixed lists, keeping bits 4..11 so the color does not change; tiles
    ''' not listed stay the same.
    ''' </summary>
    Public Sub AdjustBlocks(ByVal y As Int32, ByVal g As Int32)
        Dim NCL1 As Int16
        'adatta blocchi adiacenti
        Dim nv As Int16
        Dim nrt As Int16

        For cv As Int32 = 6 To 15

            NCL1 = TabPieces(cv, y - 1, g)
            If NCL1 < 9999 Then

                ' Example above the row: value 42 (color 2, tile 10) keeps 32 and tile 10 becomes
                ' 4, giving 36.
                nv = NCL1 And &HFF0
                nrt = NCL1 And &HF

                If nrt = 3 Then nrt = 0
                If nrt = 5 Then nrt = 1
                If nrt = 6 Then nrt = 2
                If nrt = 10 Then nrt = 4
                If nrt = 12 Then nrt = 7
                If nrt = 13 Then nrt = 9
                If nrt = 14 Then nrt = 8
                If nrt = 15 Then nrt = 11
                TabPieces(cv, y - 1, g) = nrt Or nv

            End If
            NCL1 = TabPieces(cv, y + 1, g)

            If NCL1 < 9999 Then
                nv = NCL1 And &HFF0
                nrt = NCL1 And &HF

                If nrt = 4 Then nrt = 0
                If nrt = 7 Then nrt = 1
                If nrt = 8 Then nrt = 2
                If nrt = 10 Then nrt = 3
                If nrt = 11 Then nrt = 9
                If nrt = 12 Then nrt = 5
                If nrt = 14 Then nrt = 6
                If nrt = 15 Then nrt = 13
                TabPieces(cv, y + 1, g) = nrt Or nv
            End If

        Next

    End Sub
    ''' <summary>
    ''' Reads the DirectInput keyboard once per frame into KeyboardStateOld (held now) and
    ''' KeyboardStateNow (pressed this frame only), so every toggle and menu key acts once per
    ''' press.
    ''' </summary>
    Public Sub SetTasti2()

        Dim k1 As Boolean()
        k1 = New Boolean(255) {}

        Dim key As KeyboardState = Tastiera.GetCurrentState()

        For k11 As Integer = 0 To 254
            If key.IsPressed(CType(k11, Key)) Then
                k1(k11) = True
            Else

                k1(k11) = False

            End If

        Next
        For k2 As Integer = 0 To 254
            Dim K As Boolean = k1(k2)
            ' (now Or old) Xor old is true only when the key is down now and was up last frame.
            KeyboardStateNow(k2) = K Or KeyboardStateOld(k2)
            KeyboardStateNow(k2) = KeyboardStateNow(k2) Xor KeyboardStateOld(k2)
            KeyboardStateOld(k2) = K
        Next

    End Sub
    Public Sub SetMouse2()

        Dim k As Boolean
        Dim mS1 As MouseState = Nothing

        ' If the mouse state cannot be read, End stops the program at once.
        Try

            mS1 = IlMouse.GetCurrentState()

        Catch ex As Exception
            End
        End Try

        For k1 As Integer = 0 To 2
            k = mS1.IsPressed(k1)

            ' Same edge detection as the keyboard, so a click counts only on the frame the button
            ' goes down.
            MouseButtonNow(k1) = k Or MouseButtonOld(k1)
            MouseButtonNow(k1) = MouseButtonNow(k1) Xor MouseButtonOld(k1)
            MouseButtonOld(k1) = k

        Next

    End Sub
    ''' <summary>
    ''' Edits a name from this frame's key presses: Backspace deletes, Return stops editing, arrows
    ''' and Tab are ignored, several punctuation keys add fixed characters, and letters and digits
    ''' are added from their key names.
    ''' </summary>
    Public Sub KeyToString(ByRef m As String)
        Dim YT1 As Boolean = True
        Dim s1 As String
        Dim s2 As String
        Dim sl As Int16
        ' Caps Lock state, inverted while either Shift key is held.
        Dim caps1 As Boolean = My.Computer.Keyboard.CapsLock

        '$Region "maiuscole o minuscole secondo il caps lock e i tasti shift"
        If KeyboardStateOld(Key.LeftShift) Or KeyboardStateOld(Key.RightShift) Then
            caps1 = caps1 Xor YT1
        End If

        '$Region "se ESC-INV-FRECCE-VIRGOLETTE-PUNTO... premute fanno operazione altrimenti vanno dentro al nome"

        sl = Len(m)

        ' Several keys pressed in the same frame are added in key-code order.
        For ju As Int32 = 0 To 255
            If KeyboardStateNow(ju) Then
                Select Case ju
                    Case Key.Backspace
                        If sl > 0 Then
                            m = Left(m, sl - 1)
                        End If
                    Case Key.[Return]
                        NGModify = -1

                    Case Key.Tab

                    Case Key.UpArrow

                    Case Key.DownArrow

                    Case Key.LeftArrow

                    Case Key.RightArrow

                    Case Key.Minus
                        m = m & "'"

                    Case Key.Period
                        m = m & "."

                    Case Key.Slash
                        m = m & "-"

                    Case Key.Apostrophe
                        m = m & "à"

                    Case Key.LeftBracket
                        m = m & "è"

                    Case Key.Equals
                        m = m & "ì"

                    Case Key.Semicolon
                        m = m & "ò"

                    Case Key.Backslash
                        m = m & "ù"

                    Case Key.Space
                        m = m & " "

                    Case Else
                        s1 = CType(ju, Key).ToString
                        Dim sp1 As Int16 = Asc(s1)
                        If caps1 Then
                            s2 = s1.ToUpper
                        Else
                            s2 = s1.ToLower
                        End If

                        '$Region "se il tasto è composto da 1 sola e maiuscola lettera o 1 sol numero"
                        If (s1.Length = 1) And (sp1 >= 65) And (sp1 <= 90) Then
                            ' A one-letter key name A..Z is added in the case set by Caps Lock and
                            ' Shift: Key.A with neither gives "a".
                            m = m & s2

                        End If
                        ' Digit keys are named like "D7" and add "7"; number pad keys named
                        ' "NumberPad3" add "3".
                        If (s1.Length = 2) And (Left(s1, 1) = "D") Then
                            m = m & s1.Substring(1)

                        End If
                        If (s1.Length = 10) And (Left(s1, 9) = "NumberPad") Then
                            m = m & s1.Substring(9)
                        End If

                End Select

            End If
        Next

    End Sub
    ''' <summary>
    ''' Draws the string glyph by glyph; DrawC takes x by reference and moves it forward by each
    ''' glyph's width, so proportional spacing needs no width calculation here.
    ''' </summary>
    Public Sub DrawString(ByVal m As String, ByVal x As Int16, ByVal y As Int16, ByVal size As Byte, ByVal col As System.Drawing.Color)
        Dim y3 As Int32

        XEndText = 0
        For y3 = 1 To Len(m)
            DrawC(x, y, Asc(Mid(m, y3, 1)) - 32, size, col)

        Next

    End Sub

    ''' <summary>
    ''' Sums the same per-glyph widths that DrawC uses, so 512 minus half this value centres a
    ''' string across the 1024-pixel layout.
    ''' </summary>
    Public Function LenString(ByVal m As String, ByVal size As Byte) As Int16
        Dim y1 As Int16
        Dim LunghezzaVera As Int16 = 0
        For y3 As Int32 = 1 To Len(m)

            y1 = (Asc(Mid(m, y3, 1)) - 32)
            If y1 < 0 Then y1 = 0
            If y1 > 255 Then y1 = 255
            LunghezzaVera = LunghezzaVera + LrgC(y1, size)

        Next

        Return LunghezzaVera
    End Function

    ''' <summary>
    ''' Draws one glyph from the atlas for the given size. The atlas holds 32 glyphs per row of
    ''' ChrW×ChrH cells, and the source width is the glyph's own LrgC width.
    ''' </summary>
    Private Sub DrawC(ByRef XX As Int16, ByRef YY As Int16, ByVal C As Int16, ByVal size As Byte, ByVal col As System.Drawing.Color)
        Dim Col2 As Int16
        Dim RO1 As Boolean = False
        Dim XEend As Int32
        Dim Xt As Int32
        Dim Yt As Int32

        If C < 0 Then C = 0
        If C > 255 Then C = 255
        Col2 = C

        ' Codes from 95 up pick their atlas row from the code minus 96; for a character code of
        ' 128, C is 96, so row 0 and column 0.
        If C >= 95 Then
            Col2 = C - 96

        End If
        Try
            ' For "A", code 65 gives C = 33, so row 1 and column 1.
            Yt = Int((Col2) / 32) * ChrH(size)
            Xt = ChrW(size) * ((C) And 31)
            XEend = LrgC(C, size)
            If RO1 Then
                PutText(SpriteText(size), XX + 2, YY + 2, Xt, Yt, Xt + XEend, Yt + ChrH(size), Color.Black)
            End If

            PutText(SpriteText(size), XX, YY, Xt, Yt, Xt + XEend, Yt + ChrH(size), col)
        Catch

        End Try

        ' The cursor moves even if drawing failed, so the string's layout is kept.
        XX = XX + XEend
        XEndText += XEend

    End Sub

    ''' <summary>
    ''' Draws the source rectangle (xa, ya)-(xb, yb) of a texture at (x, y), clipped to the Limite
    ''' bounds by trimming the source, for example x ten pixels left of LimiteLeft moves xa right by
    ''' 10 and x onto the bound; nothing is drawn when the clipped size is zero or less.
    ''' </summary>
    Public Sub PutText(ByVal tx As Texture, ByVal x As Int16, ByVal y As Int16, ByVal xa As Int16, ByVal ya As Int16, ByVal xb As Int16, ByVal yb As Int16, ByVal cl As Color)

        If x < LimiteLeft Then
            xa = xa - (x - LimiteLeft)
            x = LimiteLeft
        End If

        If y < LimiteUp Then
            ya = ya - (y - LimiteUp)
            y = LimiteUp
        End If
        Dim xl As Int16 = xb - xa
        Dim yl As Int16 = yb - ya
        If (x + xl) > LimiteRight Then xb = xb + (LimiteRight - (x + xl))

        If (y + yl) > LimiteDown Then yb = yb + (LimiteDown - (y + yl))

        xl = xb - xa
        If xl < 0 Then xl = 0
        yl = yb - ya
        If yl < 0 Then yl = 0
        If (xl > 0) And (yl > 0) Then
            ' Scaling 1 and rotation 0 leave only the translation to (x, y), so the rotation
            ' centre has no effect.
            sprite.Transform = Matrix.Transformation2D(New Vector2(0, 0), 0.0F, New Vector2(1, 1), New Vector2(64, 64), 0.0F, New Vector2(x, y))
            sprite.Draw(tx, New Rectangle(xa, ya, xl, yl), New Vector3(0, 0, 0), New Vector3(0, 0, 0), cl)
        End If

    End Sub
    ''' <summary>
    ''' Same draw as PutText without clipping, with errors ignored; used for board cells, which stay
    ''' inside the board area.
    ''' </summary>
    Public Sub PutBlock(ByVal tx As Texture, ByVal x As Int16, ByVal y As Int16, ByVal xa As Int16, ByVal ya As Int16, ByVal xb As Int16, ByVal yb As Int16, ByVal cl As Color)
        Dim xl As Int16 = xb - xa
        Dim yl As Int16 = yb - ya

        Try
            sprite.Transform = Matrix.Transformation2D(New Vector2(0, 0), 0.0F, New Vector2(1, 1), New Vector2(64, 64), 0.0F, New Vector2(x, y))
            sprite.Draw(tx, New Rectangle(xa, ya, xl, yl), New Vector3(0, 0, 0), New Vector3(0, 0, 0), cl)
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Reads the font tables from chrs.dat in a fixed order that must match how the file was
    ''' written; on a failure the tables read so far stay loaded.
    ''' </summary>
    Public Sub LoadDtChrs()
        Using Font1 As New FileStream(Perc2 & "chrs.dat", FileMode.Open)
            Dim byteformatter As New BinaryFormatter
            Try
                Font1.Seek(0, SeekOrigin.Begin)
                Xbmp = DirectCast(byteformatter.Deserialize(Font1), Int16())
                Ybmp = DirectCast(byteformatter.Deserialize(Font1), Int16())
                ChrW = DirectCast(byteformatter.Deserialize(Font1), Byte())
                ChrH = DirectCast(byteformatter.Deserialize(Font1), Byte())
                LrgC = DirectCast(byteformatter.Deserialize(Font1), Byte(,))

            Catch ex As Exception
            Finally
                Font1.Close()
            End Try
        End Using

    End Sub
    ''' <summary>
    ''' Creates all textures and the background surface; the text textures are sized from Xbmp and
    ''' Ybmp, so LoadDtChrs must run first.
    ''' </summary>
    Public Sub LoadGraphics()

        SpriteTitolo = CType(creaTexture(Perc1 & "Tetrix4.png", 940, 586, Color.FromArgb(255, 255, 255, 255).ToArgb), Texture)

        For I1 As Integer = 0 To 5
            ' One glyph texture per size, 0.png to 5.png, matching the size argument of
            ' DrawString.
            SpriteText(I1) = CType(creaTexture(Perc1 & I1 & ".png", Xbmp(I1), Ybmp(I1), Color.FromArgb(255, 0, 0, 0).ToArgb), Texture)

        Next

        ' The mask texture is 1×1, which DrawMaschera tints to any color.
        SpriteMask = CType(creaTexture(Perc1 & "white.jpg", 1, 1, Color.FromArgb(255, 0, 0, 0).ToArgb), Texture)

        SpritePezzi = CType(creaTexture(Perc1 & "Pezzi.png", 288, 18, Color.FromArgb(255, 0, 0, 0).ToArgb), Texture)

        SpriteRect = CType(creaTexture(Perc1 & "Rect.png", 256, 768, Color.FromArgb(255, 0, 0, 0).ToArgb), Texture)
        SpriteBar = CType(creaTexture(Perc1 & "bar.png", 1024, 45, Color.FromArgb(255, 0, 0, 0).ToArgb), Texture)
        SpriteGioc = CType(creaTexture(Perc1 & "gioc.png", 1024, 80, Color.FromArgb(255, 0, 0, 0).ToArgb), Texture)
        SpriteC = CType(creaTexture(Perc1 & "c.png", 250, 60, Color.FromArgb(255, 255, 255, 255).ToArgb), Texture)
        SpriteCursor = CType(creaTexture(Perc1 & "cursore.png", 32, 42, Color.FromArgb(255, 0, 0, 0).ToArgb), Texture)
        '---------------------------------------
        SurfaceSfondo = Surface.CreateOffscreenPlain(device, ScreenWidth, ScreenHeight, Format.X8R8G8B8, Pool.Default)
        ' The background picture is loaded into the off-screen surface that DrawSfondo copies
        ' every frame.
        Surface.FromFile(SurfaceSfondo, Perc1 & "water.png", Filter.None, Color.FromArgb(0, 0, 0, 0).ToArgb)
        ' DrawSfondo copies SurfaceSfondo onto this back buffer every frame.
        backB = device.GetBackBuffer(0, 0)

    End Sub

    ''' <summary>
    ''' Opens the same sound file once for each player under the MCI aliases PL0 to PL3, so each
    ''' board's line sound can play on its own.
    ''' </summary>
    Public Sub LoadSounds()

        For N1 As Integer = 0 To 3
            Dim NP1 As String = "Open " & Chr(34) & Perc3 & "/1.wav" & Chr(34) & " alias " & "PL" & N1.ToString
            Dim S2 As String = 0
            mciSendString(NP1, S2, 0, 0)

        Next

    End Sub

    Private Sub PlaySounds(ByVal S As String)
        If Not (IsSound) Then Exit Sub

        Dim S1 As String
        Dim S2 As String
        ' "FROM 0" restarts the clip even if it is still playing.
        S1 = "play " & S & " FROM 0"
        S2 = 0
        mciSendString(S1, S2, 0, 0)
    End Sub
    ''' <summary>
    ''' Sends an MCI stop to each PL alias so no clip keeps playing after sound is turned off.
    ''' </summary>
    Private Sub StopSounds()

        For I1 As Integer = 0 To 5
            mciSendString("stop PL" & I1, "", 0, 0)
        Next

    End Sub

    ''' <summary>
    ''' Darkens the whole screen and draws pieces 0 to 22 in their first rotation, eight per row,
    ''' 120 pixels apart.
    ''' </summary>
    Public Sub DRAWALLPIECES()
        DrawMaschera(0, 0, 1024, 768, Color.FromArgb(200, 0, 0, 0))
        For N1 As Integer = 0 To 22
            DrawPiece(CShort((N1 And 7) * 120), CShort(230 + Int(N1 / 8) * 120), CShort(N1), 0)

        Next

    End Sub
    ''' <summary>
    ''' Writes the code of any key held this frame at the top of the screen; when several are held,
    ''' the highest code is drawn last.
    ''' </summary>
    Public Sub PROVATASTI()
        For I1 As Integer = 0 To 254

            If KeyboardStateOld(I1) Then
                DrawString(CStr(I1), 310, 10, 1, Color.White)

            End If
        Next

    End Sub
    Public Sub RANDPEZZ()
        Dim IsRand As Boolean = False

        If IsRand Then
            For N1 As Integer = 0 To 3
                For N2 As Integer = 0 To 19
                    For N3 As Integer = 0 To 9
                        TabPieces(N3 + 6, N2, N1) = CInt(Rnd() * 16.0F)

                    Next
                Next
            Next
        End If

        IsRand = False
        If IsRand Then
            For N1 As Integer = 0 To 3 Step 3
                For N2 As Integer = 18 To 25
                    For N3 As Integer = 1 To 9
                        TabPieces(N3 + 5, N2, N1) = Int(Rnd() * 7) * 16
                    Next
                Next
            Next

        End If

    End Sub

End Module
