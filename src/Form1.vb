Public Class Form1
    Inherits Form

    Public Sub New()
        ClientSize = New Size(ScreenWidth, ScreenHeight)
        Text = "Tetrix4"
    End Sub

    ''' <summary>
    ''' Sets the game going once the window is on screen: StartTetrix4 never returns, and a form
    ''' whose Load handler never returns is never shown under Mono.
    ''' </summary>
    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Perc1 = IO.Path.Combine(folder, "Graphics") & IO.Path.DirectorySeparatorChar
        Perc2 = IO.Path.Combine(folder, "Data") & IO.Path.DirectorySeparatorChar
        Perc3 = IO.Path.Combine(folder, "Sounds")
        LimiteLeft = 0
        LimiteUp = 0
        LimiteRight = ScreenWidth
        LimiteDown = ScreenHeight
        LoadDtChrs()
        SetScreen(ScreenWidth, ScreenHeight, 32, Handle, True)
        SetKeyboard(Me)
        SetMouse(Me)
        SetJoysticks(Me)
        StartTetrix4()
    End Sub

End Class
