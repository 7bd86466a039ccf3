Public Module SoundTools

    ''' <summary>
    ''' Starts playing a .wav file and returns at once.
    ''' </summary>
    Public Sub PlaySound(ByVal file As String)
        Dim player As New System.Media.SoundPlayer(file)
        player.Play()
    End Sub

End Module
