' Runs GoodMorning's Main in-process against a CM11a stand-in linked as COM1 in the current folder.
Public Class GoodMorningTests

    <Fact>
    Public Async Function WakesOnN5OnThenPrintsAndSpeaksTenHeadlines() As Task
        ' The feed's file URI goes into the FeedUrl setting, so Main reads the same document the
        ' expected titles come from.
        Dim feed As String = Path.Combine(AppContext.BaseDirectory, "rss.xml")
        Settings.Default("FeedUrl") = New Uri(feed).AbsoluteUri
        ' Only the first ten item titles are expected, in document order.
        Dim titles = XDocument.Load(feed).Descendants("item").Select(Function(i) i.Element("title").Value).Take(10)
        Dim printed As New StringWriter, spoken As New StringWriter
        Console.SetOut(printed)
        Console.SetError(spoken)
        Using standIn As New CM11aStandIn("COM1")
            Dim run As Task = Task.Run(AddressOf Module1.Main)
            standIn.Queue("A3 On")
            ' Waits up to 30 seconds for the A3 command to be printed, holding Console.Out's lock
            ' so no write runs during the read.
            Assert.True(SpinWait.SpinUntil(Function()
                                               SyncLock Console.Out
                                                   Return printed.ToString().Contains("Got command: A3: On")
                                               End SyncLock
                                           End Function, 30000))
            ' N5 On is queued only after A3 is seen, which fixes their order in the output.
            standIn.Queue("N5 On")
            ' WaitAsync throws a TimeoutException if Main has not returned within 30 seconds.
            Await run.WaitAsync(TimeSpan.FromSeconds(30))
        End Using
        Assert.Equal({"Got command: A3: On", "Got command: N5: On"}.Concat(titles), printed.ToString().Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries))
        ' SpVoice writes each spoken text to standard error with a "[speech] " prefix, greeting
        ' first.
        Assert.Equal({"Good morning! Here are your Engadget headlines."}.Concat(titles).Select(Function(t) "[speech] " + t), spoken.ToString().Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries))
    End Function

End Class
