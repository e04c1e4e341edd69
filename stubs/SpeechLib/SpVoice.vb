' Stand-in for SpeechLib, the COM interop of the Windows speech synthesizer, a device of the host
' that can't be had here: each text it is given to speak is printed as one line on standard error.

Public Enum SpeechVoiceSpeakFlags
    SVSFlagsAsync = 1
End Enum

Public Class SpVoice

    Public Sub Speak(ByVal text As String, ByVal flags As SpeechVoiceSpeakFlags)
        Console.Error.WriteLine("[speech] " + text)
    End Sub

    ' Nothing is spoken for real, so there is nothing to wait for.
    Public Sub WaitUntilDone(ByVal msTimeout As Integer)
    End Sub

End Class
