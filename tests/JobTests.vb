Public Class JobTests

    <Fact>
    Public Sub HotkeyReachesTheProgramAndWithNoIeInFrontShowsTheMessageThatAKeyCloses()
        Using ybko As New Ybko()
            ybko.Press(ybko.Find("^YBKO$"), "ctrl+Right")
            Dim message As String = ybko.Find("^YBKO message$")
            Assert.NotNull(message)
            ybko.Xdotool("key", "a")
            Assert.True(Ybko.WaitFor(Function() ybko.Find("^YBKO message$", 0) Is Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub QuitButtonEndsTheProgram()
        Using ybko As New Ybko()
            ybko.Xdotool("mousemove", "--window", ybko.Find("^YBKO$"), "68", "25", "click", "1")
            Assert.True(ybko.Program.WaitForExit(15000))
        End Using
    End Sub

End Class
