<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' YBKO started as the README does (start.sh, after build.sh) on an Xvfb display of its own,
''' driven with xdotool as a user's keys and mouse would.
''' </summary>
Public NotInheritable Class Ybko
    Implements IDisposable

    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    Private ReadOnly display As String
    Private ReadOnly xvfb As Process
    Public ReadOnly Program As Process

    Public Sub New()
        ' Xvfb picks a free display and writes its number once it takes connections.
        xvfb = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1024x768x24") With {.RedirectStandardOutput = True})
        Dim n As Integer = CInt(xvfb.StandardOutput.ReadLine())
        display = ":" & n
        Dim start As New ProcessStartInfo(Path.Combine(Root, "start.sh"))
        start.Environment("DISPLAY") = display
        start.Environment("BOARD_PORT") = (8400 + n).ToString()
        Program = Process.Start(start)
        Assert.NotNull(Find("^YBKO$"))
    End Sub

    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 15) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        Do
            If condition() Then Return True
            Threading.Thread.Sleep(200)
        Loop While Date.Now < deadline
        Return condition()
    End Function

    ''' <summary>Runs xdotool with these arguments and returns what it prints.</summary>
    Public Function Xdotool(ByVal ParamArray args() As String) As String
        Dim info As New ProcessStartInfo("xdotool") With {.RedirectStandardOutput = True}
        For Each arg As String In args
            info.ArgumentList.Add(arg)
        Next
        info.Environment("DISPLAY") = display
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd().Trim()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>
    ''' The shown windows and their titles, read with getwindowname, since search --name misreads
    ''' Mono's Japanese titles.
    ''' </summary>
    Private Function Shown() As IEnumerable(Of (Window As String, Title As String))
        Return Xdotool("search", "--onlyvisible", "--name", "").Split(ControlChars.Lf).Where(Function(w) w <> "").
            Select(Function(w) (w, Xdotool("getwindowname", w)))
    End Function

    ''' <summary>The first shown window whose title matches, once it appears; Nothing if none does.</summary>
    Public Function Find(ByVal title As String, Optional ByVal seconds As Integer = 15) As String
        Dim window As String = Nothing
        WaitFor(Function()
                    window = Shown().FirstOrDefault(Function(s) Text.RegularExpressions.Regex.IsMatch(s.Title, title)).Window
                    Return window IsNot Nothing
                End Function, seconds)
        Return window
    End Function

    ''' <summary>How many shown windows have a title that matches.</summary>
    Public Function Count(ByVal title As String) As Integer
        Return Shown().Count(Function(s) Text.RegularExpressions.Regex.IsMatch(s.Title, title))
    End Function

    ''' <summary>Puts the window in front, then presses the keys (xdotool's names).</summary>
    Public Sub Press(ByVal window As String, ByVal ParamArray keys() As String)
        Xdotool("windowfocus", "--sync", window)
        Xdotool({"key"}.Concat(keys).ToArray())
    End Sub

    ''' <summary>The IE stand-in window that start.sh opened.</summary>
    Public Function Ie() As String
        Return Xdotool("search", "--class", "IEFrame")
    End Function

    ''' <summary>The IE stand-in's location: its title.</summary>
    Public Function Url() As String
        Return Xdotool("getwindowname", Ie())
    End Function

    ''' <summary>
    ''' Asserts that the message window is up, then closes it with a key. With no window manager
    ''' here, it takes the keyboard by itself only from YBKO's own window, so it is put in front.
    ''' </summary>
    Public Sub CloseMessage()
        Dim message As String = Find("^YBKO message$")
        Assert.NotNull(message)
        Press(message, "Escape")
        Assert.True(WaitFor(Function() Find("^YBKO message$", 0) Is Nothing))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Program.HasExited Then Program.Kill(True)
        ' Ended with SIGTERM, so that it removes its lock file.
        Process.Start("kill", xvfb.Id.ToString()).WaitForExit()
        xvfb.WaitForExit()
    End Sub

End Class
