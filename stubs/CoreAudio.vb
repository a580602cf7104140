' Stand-in for AudioSwitcher's Core Audio API, which is Windows' and which no registry serves: the
' default playback device, whose volume is the number in the environment variable PLAYBACK_VOLUME
' (0 when unset).
Namespace AudioSwitcher.AudioApi.CoreAudio
    Public Class CoreAudioController
        Public ReadOnly Property DefaultPlaybackDevice As New CoreAudioDevice
    End Class

    Public Class CoreAudioDevice
        Public ReadOnly Property Volume As Double
            Get
                Return Val(Environment.GetEnvironmentVariable("PLAYBACK_VOLUME"))
            End Get
        End Property
    End Class
End Namespace
