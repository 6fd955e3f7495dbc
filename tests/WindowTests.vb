''' <summary>The window, its start and exit, the Help menu, and F1 after a dialog.</summary>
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

    ''' <summary>Pixels of the window, as the X display shows it, of a colour that fits.</summary>
    Private Function PixelsOnScreen(ByVal Window As String, ByVal Fits As Func(Of Color, Boolean)) As Integer
        Dim Geometry As Dictionary(Of String, Integer) = GeometryOf(Window)
        Dim Shot As New Bitmap(Geometry("WIDTH"), Geometry("HEIGHT"))
        Graphics.FromImage(Shot).CopyFromScreen(Geometry("X"), Geometry("Y"), 0, 0, Shot.Size)
        Dim Count As Integer
        For y = 0 To Shot.Height - 1
            For x = 0 To Shot.Width - 1
                If Fits(Shot.GetPixel(x, y)) Then Count += 1
            Next
        Next
        Return Count
    End Function

    ''' <summary>Starts the program as the README does, in the folder, and waits for its game window.</summary>
    Private Function StartProgram(ByVal Folder As String, ByRef Window As String) As Process
        ' Forms of the other tests may stand on the display too: only a new window counts.
        Dim Before As String() = Xdotool("search --onlyvisible --name .*").Split(ControlChars.Lf)
        Dim Found As String = Nothing
        Dim Program As Process = Process.Start(New ProcessStartInfo("mono", """" & GetType(frmGame).Assembly.Location & """") With {.UseShellExecute = False, .WorkingDirectory = Folder})
        WaitFor(Function()
                    Found = NewWindow(Before, "^Tetris")
                    Return Found IsNot Nothing
                End Function)
        Window = Found
        Return Program
    End Function

    ''' <summary>Opens the menu whose title lies Offset pixels into the window, then clicks its last item.</summary>
    Private Sub ClickLastItem(ByVal Window As String, ByVal Offset As Integer)
        Dim Before As String() = Xdotool("search --onlyvisible --name .*").Split(ControlChars.Lf)
        Dim Geometry As Dictionary(Of String, Integer) = GeometryOf(Window)
        Xdotool("mousemove " & Geometry("X") + Offset & " " & Geometry("Y") + 10 & " click 1")
        Dim Menu As String = Nothing
        Assert.True(WaitFor(Function()
                                Menu = NewWindow(Before, ".*")
                                Return Menu IsNot Nothing AndAlso GeometryOf(Menu)("HEIGHT") > 40
                            End Function), "the menu did not open")
        Geometry = GeometryOf(Menu)
        Xdotool("mousemove " & Geometry("X") + 40 & " " & Geometry("Y") + Geometry("HEIGHT") - 12 & " sleep 0.5 click 1")
    End Sub

    <Fact>
    Public Sub StartShowsTheTitleAndTheDefaultTop5()
        ' Started as the README starts it, in a folder with no "high scores.txt"; left by Game > Exit.
        Dim Folder As String = NewFolder()
        Dim Window As String = Nothing
        Dim Program As Process = StartProgram(Folder, Window)
        Try
            Assert.True(Window IsNot Nothing, "no game window was mapped")
            ' The red T of the title: seven 24 x 24 cells.
            Assert.True(WaitFor(Function() PixelsOnScreen(Window, Function(c) c.R > 180 AndAlso c.R < 235 AndAlso c.G < 12 AndAlso c.B < 12) > 3500), "the title was not drawn")
            ' Exit ... is the last item of the Game menu.
            ClickLastItem(Window, 20)
            Assert.True(Program.WaitForExit(20000), "Exit did not end the program")
        Finally
            If Not Program.HasExited Then Program.Kill()
        End Try
        Dim Scores As String() = IO.File.ReadAllLines(IO.Path.Combine(Folder, "high scores.txt"))
        Assert.Equal({"Tetris Superstar", "75000", "Tetris Superstar", "67500", "Tetris Superstar", "60000", "Tetris Superstar", "52500", "Tetris Superstar", "45000"}, Scores)
    End Sub

    <Fact>
    Public Sub F1StartsAGameAfterADialogHasClosed()
        ' Under Mono the form loses the keyboard focus to the dialog, and frmGame_KeyDown sees no
        ' F1, F2 or F5 unless the form takes the focus back.
        Dim Window As String = Nothing
        Dim Program As Process = StartProgram(NewFolder(), Window)
        Try
            Assert.True(Window IsNot Nothing, "no game window was mapped")
            ' About ... is the last item of the Help menu; its box is closed with its OK button.
            ClickLastItem(Window, 98)
            Dim Box As String = Nothing
            Assert.True(WaitFor(Function()
                                    Box = Xdotool("search --onlyvisible --name ^About$")
                                    Return Box <> ""
                                End Function), "the About box did not open")
            Dim Geometry As Dictionary(Of String, Integer) = GeometryOf(Box)
            Xdotool("mousemove " & Geometry("X") + Geometry("WIDTH") \ 2 & " " & Geometry("Y") + Geometry("HEIGHT") - 22 & " click 1")
            Assert.True(WaitFor(Function() Xdotool("search --onlyvisible --name ^About$") = ""), "the About box did not close")
            Geometry = GeometryOf(Window)
            Xdotool("mousemove " & Geometry("X") + 200 & " " & Geometry("Y") + 300 & " sleep 0.5 key F1")
            ' A game has begun once the grey info area (LEVEL, SCORE, NEXT PIECE) is drawn.
            Assert.True(WaitFor(Function() PixelsOnScreen(Window, Function(c) c.R = 64 AndAlso c.G = 64 AndAlso c.B = 64) > 50000), "F1 did not start a game")
        Finally
            If Not Program.HasExited Then Program.Kill()
        End Try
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
