' Logs each X10 command read from the serial port until house N, unit 5 sends On, then speaks a
' greeting and reads aloud up to ten titles from the configured RSS feed.
Imports Jalvenix.org
Imports Raccoom.Xml
Imports System.IO.Ports
Imports SpeechLib

Module Module1

    Sub Main()
        Dim sp As SerialPort = CM11a.GetSerialPort(1)

        Dim quit As Boolean = False

        While quit = False
            Dim c As X10Command = CM11a.WaitForCommand(sp)

            Console.WriteLine("Got command: " + c.HouseCode + c.UnitCode.ToString + ": " + c.Command)
            If (c.HouseCode = "N" AndAlso c.UnitCode = 5 AndAlso c.Command = "On") Then
                quit = True
            End If
        End While

        Dim speechFlag As SpeechVoiceSpeakFlags
        speechFlag = SpeechVoiceSpeakFlags.SVSFlagsAsync

        Dim voice As New SpVoice

        voice.Speak("Good morning! Here are your Engadget headlines.", speechFlag)

        ' Speak is asynchronous, so each wait of up to the given milliseconds paces the speech.
        voice.WaitUntilDone(2500)
        Dim url As New System.Uri(My.Settings.FeedUrl)
        Dim c1 As New RssChannel(url)
        Dim count As Integer = 0
        For Each s As RssItem In c1.Items
            Console.WriteLine(s.Title)
            voice.Speak(s.Title, speechFlag)
            voice.WaitUntilDone(10000)
            count += 1
            ' The loop stops after ten titles, or sooner if the feed is shorter.
            If count = 10 Then
                Exit For
            End If
        Next
    End Sub

End Module
