''' <summary>
''' Each test starts YBKO afresh through Ybko, so IE begins at message 1, and it ends YBKO when the
''' test finishes. Keys are pressed with xdotool, and IE's location is read from its window title.
''' The expected URLs assume a topic of 100 messages.
''' </summary>
Public Class YahooBbsKeyOpTests

    ''' <summary>The topic that start.sh opens the IE stand-in at (message 1).</summary>
    Private Const Topic As String = "http://messages.yahoo.co.jp/bbs?.mm=GN&board=1834578&tid=ybko&sid=1834578"

    <Fact>
    Public Sub HotkeyReachesTheProgramAndWithNoIeInFrontShowsTheMessageThatAKeyCloses()
        Using ybko As New Ybko()
            ' Pressing from YBKO's own window leaves no IE window in front. CloseMessage asserts
            ' that the message appears and that Escape closes it.
            ybko.Press(ybko.Find("^YBKO$"), "ctrl+Right")
            ybko.CloseMessage()
        End Using
    End Sub

    <Fact>
    Public Sub QuitButtonEndsTheProgram()
        Using ybko As New Ybko()
            ' The test expects the quit button at 68,25 inside YBKO's window, and xdotool moves
            ' there and left-clicks in one run.
            ybko.Xdotool("mousemove", "--window", ybko.Find("^YBKO$"), "68", "25", "click", "1")
            Assert.True(ybko.Program.WaitForExit(15000))
        End Using
    End Sub

    <Fact>
    Public Sub LinkHotkeysMoveIeWhereTheirLinkLeads()
        ' Each row is a key and the URL suffix it should give. The rows run in order on one
        ' session, so each starts where the last one left off. From mid=1, two ctrl+Right reach 3.
        ' ctrl+BackSpace submits the form, whose action ends in &mid=1. On the list (start 100),
        ' ctrl+Right gives 100-40=60 and ctrl+Left gives min(100, 60+40)=100.
        Dim steps(,) As String = {
            {"ctrl+Right", "&mid=2"}, {"ctrl+Right", "&mid=3"}, {"ctrl+Left", "&mid=2"}, {"ctrl+Down", "&mid=1"},
            {"F1", "&action=m&mid=1"}, {"F2", "&action=e&mid=1"}, {"F3", "&action=t&mid=1"},
            {"ctrl+Return", "&action=r&mid=1"}, {"ctrl+BackSpace", "&mid=1"},
            {"ctrl+shift+Return", "&action=p&mid=1"}, {"ctrl+BackSpace", "&mid=1"},
            {"ctrl+space", "&action=l"}, {"ctrl+Right", "&action=l&start=60"}, {"ctrl+Left", "&action=l&start=100"}}
        Using ybko As New Ybko()
            For i As Integer = 0 To steps.GetUpperBound(0)
                ybko.Press(ybko.Ie(), steps(i, 0))
                Dim expected As String = Topic & steps(i, 1)
                ' The failure text names the key and the URL that IE shows instead.
                Assert.True(Ybko.WaitFor(Function() ybko.Url() = expected), steps(i, 0) & " gave " & ybko.Url())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub HotkeyThatCannotActShowsTheMessageAndIeStays()
        Using ybko As New Ybko()
            ' Message 1 has no 前のメッセージ.
            ybko.Press(ybko.Ie(), "ctrl+Left")
            ybko.CloseMessage()
            Assert.Equal(Topic & "&mid=1", ybko.Url())

            ' Retitling the IE window moves its location off the board, so ctrl+Right should find
            ' nothing to follow.
            ybko.Xdotool("set_window", "--name", "http://www.yahoo.co.jp/", ybko.Ie())
            ybko.Press(ybko.Ie(), "ctrl+Right")
            ybko.CloseMessage()
            Assert.Equal("http://www.yahoo.co.jp/", ybko.Url())
        End Using
    End Sub

    <Fact>
    Public Sub NewestHotkeyOpensTheNewestMessage()
        Using ybko As New Ybko()
            ybko.Press(ybko.Ie(), "ctrl+Up")
            Assert.True(Ybko.WaitFor(Function() ybko.Url() = Topic & "&mid=100"), ybko.Url())

            ' With the board server down, the failed fetch is reported and IE stays.
            Process.Start("pkill", "-P " & ybko.Program.Id & " -f Board.exe").WaitForExit()
            ybko.Press(ybko.Ie(), "ctrl+Up")
            ' The failed fetch is reported in a window titled YahooBbsKeyOp, not in the YBKO
            ' message.
            Assert.NotNull(ybko.Find("^YahooBbsKeyOp$"))
            Assert.Equal(Topic & "&mid=100", ybko.Url())
        End Using
    End Sub

    <Fact>
    Public Sub NumberHotkeyOpensThatMessageOnlyIfItExists()
        Using ybko As New Ybko()
            ybko.Press(ybko.Ie(), "ctrl+Insert")
            Dim dialog As String = ybko.Find("^記事Noを入力$")
            Assert.NotNull(dialog)
            ybko.Press(ybko.Ie(), "ctrl+Insert")
            ' The pause gives a second dialog time to appear before counting.
            Threading.Thread.Sleep(1000)
            Assert.Equal(1, ybko.Count("^記事Noを入力$"))

            ' Non-numeric text leaves the dialog open; キャンセル closes it and IE stays.
            ybko.Press(dialog, "x", "Return")
            Threading.Thread.Sleep(1000)
            Assert.Equal(1, ybko.Count("^記事Noを入力$"))
            ybko.Press(dialog, "Escape")
            Assert.True(Ybko.WaitFor(Function() ybko.Count("^記事Noを入力$") = 0))
            Assert.Equal(Topic & "&mid=1", ybko.Url())

            ybko.Press(ybko.Ie(), "ctrl+Insert")
            ' 101 is past the last message, so only the message appears and IE stays at mid=1.
            ybko.Press(ybko.Find("^記事Noを入力$"), "1", "0", "1", "Return")
            ybko.CloseMessage()
            Assert.Equal(Topic & "&mid=1", ybko.Url())

            ybko.Press(ybko.Ie(), "ctrl+Insert")
            ybko.Press(ybko.Find("^記事Noを入力$"), "4", "2", "Return")
            Assert.True(Ybko.WaitFor(Function() ybko.Url() = Topic & "&action=m&mid=42"), ybko.Url())
        End Using
    End Sub

End Class
