Class Multimedia
    ''' <summary>
    ''' Reads the volume of the default playback device through CoreAudioController; any error
    ''' leaves the result 0.
    ''' </summary>
    Shared Function Volume() As Integer
        On Error Resume Next
        Dim resp As Integer = 0
        Dim defaultDevice = (New AudioSwitcher.AudioApi.CoreAudio.CoreAudioController).DefaultPlaybackDevice
        resp = defaultDevice.Volume
        Err.Clear()
        Return resp
    End Function
End Class
