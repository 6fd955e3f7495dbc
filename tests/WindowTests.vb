''' <summary>Jobs 1, 9, 14, 15 and 16: the window, its start and exit, and the Help menu.</summary>
Public Class WindowTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        DisposeForms()
    End Sub

    Private Function WaitFor(ByVal Condition As Func(Of Boolean)) As Boolean
        Dim Deadline As Date = Now.AddSeconds(30)
        Do Until Condition()
            If Now > Deadline Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

    ''' <summary>X, Y, WIDTH and HEIGHT of a window on the X display.</summary>
    Private Function GeometryOf(ByVal Window As String) As Dictionary(Of String, Integer)
        Return Xdotool("getwindowgeometry --shell " & Window).Split(ControlChars.Lf).Select(Function(l) l.Split("="c)).ToDictionary(Function(p) p(0), Function(p) CInt(p(1)))
    End Function

    ''' <summary>A visible window with a name that matches, other than those listed before.</summary>
    Private Function NewWindow(ByVal Before As String(), ByVal Name As String) As String
        Return Xdotool("search --onlyvisible --name " & Name).Split(ControlChars.Lf).FirstOrDefault(Function(w) w <> "" AndAlso Not Before.Contains(w))
    End Function

    ''' <summary>Pixels of the title's red blocks in the window, as the X display shows it.</summary>
    Private Function RedOnScreen(ByVal Window As String) As Integer
        Dim Geometry As Dictionary(Of String, Integer) = GeometryOf(Window)
        Dim Shot As New Bitmap(Geometry("WIDTH"), Geometry("HEIGHT"))
        Graphics.FromImage(Shot).CopyFromScreen(Geometry("X"), Geometry("Y"), 0, 0, Shot.Size)
        Dim Count As Integer
        For y = 0 To Shot.Height - 1
            For x = 0 To Shot.Width - 1
                Dim c As Color = Shot.GetPixel(x, y)
                If c.R > 180 AndAlso c.R < 235 AndAlso c.G < 12 AndAlso c.B < 12 Then Count += 1
            Next
        Next
        Return Count
    End Function

    <Fact>
    Public Sub StartShowsTheTitleAndTheDefaultTop5()
        ' Started as the README starts it, in a folder with no "high scores.txt"; left by Game > Exit.
        Dim Folder As String = NewFolder()
        ' Forms of the other tests may stand on the display too: only a new window counts.
        Dim Before As String() = Xdotool("search --onlyvisible --name .*").Split(ControlChars.Lf)
        Dim Program As Process = Process.Start(New ProcessStartInfo("mono", """" & GetType(frmGame).Assembly.Location & """") With {.UseShellExecute = False, .WorkingDirectory = Folder})
        Try
            Dim Window As String = Nothing
            Assert.True(WaitFor(Function()
                                    Window = NewWindow(Before, "^Tetris")
                                    Return Window IsNot Nothing
                                End Function), "no game window was mapped")
            ' The red T of the title: seven 24 x 24 cells.
            Assert.True(WaitFor(Function() RedOnScreen(Window) > 3500), "the title was not drawn")

            Before = Xdotool("search --onlyvisible --name .*").Split(ControlChars.Lf)
            Dim Geometry As Dictionary(Of String, Integer) = GeometryOf(Window)
            Xdotool("mousemove " & Geometry("X") + 20 & " " & Geometry("Y") + 10 & " click 1")
            Dim Menu As String = Nothing
            Assert.True(WaitFor(Function()
                                    Menu = NewWindow(Before, ".*")
                                    Return Menu IsNot Nothing AndAlso GeometryOf(Menu)("HEIGHT") > 100
                                End Function), "the Game menu did not open")
            ' Exit ... is the last item of the Game menu.
            Geometry = GeometryOf(Menu)
            Xdotool("mousemove " & Geometry("X") + 40 & " " & Geometry("Y") + Geometry("HEIGHT") - 12 & " sleep 0.5 click 1")
            Assert.True(Program.WaitForExit(20000), "Exit did not end the program")
        Finally
            If Not Program.HasExited Then Program.Kill()
        End Try
        Dim Scores As String() = IO.File.ReadAllLines(IO.Path.Combine(Folder, "high scores.txt"))
        Assert.Equal({"Tetris Superstar", "75000", "Tetris Superstar", "67500", "Tetris Superstar", "60000", "Tetris Superstar", "52500", "Tetris Superstar", "45000"}, Scores)
    End Sub

    <Fact>
    Public Sub FullScreenAndBackSwitchBorderAndMenuText()
        NewFolder()
        Dim form As frmGame = Ready()
        ' F5 there, the menu item back. Without a window manager X keeps the window's size, so Mono
        ' reads the window state back as Normal either way.
        Run(form, "OnKeyDown", New KeyEventArgs(Keys.F5))
        Assert.Equal(FormBorderStyle.None, form.FormBorderStyle)
        Assert.Equal("Window Mode", form.MenuScreenMode.Text)
        form.MenuScreenMode.PerformClick()
        Assert.Equal(FormBorderStyle.FixedSingle, form.FormBorderStyle)
        Assert.Equal("Full Screen Mode", form.MenuScreenMode.Text)
    End Sub

    <Fact>
    Public Sub ExitSavesAndEndsMain()
        Dim Folder As String = NewFolder()
        ' No steps: Game > Exit straight from the title screen. Play returns once Main has ended.
        Dim form As frmGame = Play()
        Assert.False(GetField(form, "AppRunning"))
        Assert.True(IO.File.Exists(IO.Path.Combine(Folder, "config.txt")))
        Assert.True(IO.File.Exists(IO.Path.Combine(Folder, "high scores.txt")))
    End Sub

    <Fact>
    Public Sub AboutShowsItsBox()
        NewFolder()
        Dim Shown As String() = MessageShownBy(Ready().MenuAbout)
        Assert.Equal("About", Shown(0))
        Assert.Contains("Sam Carter", Shown(1))
    End Sub

    <Fact>
    Public Sub GameInstructionsShowTheKeys()
        NewFolder()
        Dim Shown As String() = MessageShownBy(Ready().MenuGameInstructions)
        Assert.Equal("Game Instructions", Shown(0))
        For Each Key As String In {"Left", "Right", "Down", "Up", "Space", "F1", "F2", "F5", "level 10", "Easy", "Hard"}
            Assert.Contains(Key, Shown(1))
        Next
    End Sub
End Class
