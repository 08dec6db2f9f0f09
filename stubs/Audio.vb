' Stand-in for one member of Visual Basic's run-time library, My.Computer.Audio.Play(String),
' which fails here: under Mono the library loads the file on a background thread, so a missing
' or unplayable file throws there, outside the caller's Try/Catch, and ends the process. This one
' loads the file in the caller's thread, so that a failure reaches the caller, as on Windows, where
' a local file is loaded before Play returns; the sound then plays in the background.

Namespace My

    Partial Friend Class MyComputer

        ''' <summary>The computer's sound, through the stand-in below.</summary>
        Public Shadows ReadOnly Property Audio As Audio
            Get
                Return New Audio
            End Get
        End Property

    End Class

    ''' <summary>Plays sound files.</summary>
    Friend Class Audio

        ''' <summary>Loads the .wav file at strFile (a failure is thrown to the caller) and plays it in the background.</summary>
        Public Sub Play(ByVal strFile As String)
            Dim oPlayer As New System.Media.SoundPlayer(strFile)
            oPlayer.Load()
            oPlayer.Play()
        End Sub

    End Class

End Namespace
