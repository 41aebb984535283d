' Stand-in for winmm.dll's mciSendString, which only Windows has: the open, play and stop commands
' that Game.vb sends, played through System.Media.SoundPlayer.
Imports System.IO
Imports System.Media

Public Module Winmm
    Private Const MCIERR_UNRECOGNIZED_COMMAND As Integer = 261
    Private Const MCIERR_INVALID_DEVICE_NAME As Integer = 263
    Private Const MCIERR_FILE_NOT_FOUND As Integer = 275

    Private ReadOnly Sounds As New Dictionary(Of String, SoundPlayer)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Runs 'open "file" alias name', 'play name from 0' or 'stop name'. Answers 0, or an MCI error
    ''' for a missing file, an unknown alias or another command.
    ''' </summary>
    Public Function mciSendString(ByVal lpszCommand As String, ByVal lpszReturnString As String, ByVal cchReturn As Integer, ByVal hwndCallback As IntPtr) As Integer
        Dim words() As String = lpszCommand.Split(" "c)
        Dim verb As String = words(0).ToLowerInvariant()
        If verb = "open" Then
            Dim parts() As String = lpszCommand.Split(Chr(34))
            If Not File.Exists(parts(1)) Then Return MCIERR_FILE_NOT_FOUND
            Sounds(words(words.Length - 1)) = New SoundPlayer(parts(1))
            Return 0
        End If
        Dim player As SoundPlayer = Nothing
        If Not Sounds.TryGetValue(words(1), player) Then Return MCIERR_INVALID_DEVICE_NAME
        Select Case verb
            Case "play"
                player.Stop()
                player.Play()
            Case "stop"
                player.Stop()
            Case Else
                Return MCIERR_UNRECOGNIZED_COMMAND
        End Select
        Return 0
    End Function
End Module
