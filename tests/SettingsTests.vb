''' <summary>The Settings menu, and the settings and high scores kept between runs.</summary>
Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' Disposes the forms this test opened, so that none of them covers the next test's forms.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DisposeForms()
    End Sub

    <Fact>
    Public Sub SettingsSwitchAndScoresAreNotSavedWhenOff()
        Dim Folder As String = NewFolder()
        Dim form As frmGame = Ready()
        ' All three settings start checked, so one click each turns them off.
        For Each Item As ToolStripMenuItem In {form.MenuSettingsPlayMusic, form.MenuSettingsPlaySounds, form.MenuSettingsSaveHighScores}
            Item.PerformClick()
            Assert.False(Item.Checked)
        Next
        ' The first close request, as Exit makes it.
        SetField(form, "AppRunning", True)
        form.Close()
        Assert.True(IO.File.Exists(IO.Path.Combine(Folder, "config.txt")))
        Assert.False(IO.File.Exists(IO.Path.Combine(Folder, "high scores.txt")))
    End Sub

    <Fact>
    Public Sub SettingsAreKeptForTheNextStart()
        NewFolder()
        Dim form As frmGame = Ready()
        form.MenuDifficultyHard.PerformClick()
        form.MenuSettingsPlaySounds.PerformClick()
        ' The config goes into the working folder, so the second form's load reads it. The
        ' settings left untouched keep their checked defaults.
        Run(form, "SaveConfig")

        Dim NextStart As frmGame = Ready()
        Assert.True(NextStart.MenuDifficultyHard.Checked)
        Assert.False(NextStart.MenuDifficultyNorm.Checked)
        Assert.False(NextStart.MenuDifficultyEasy.Checked)
        Assert.False(NextStart.MenuSettingsPlaySounds.Checked)
        Assert.True(NextStart.MenuSettingsPlayMusic.Checked)
        Assert.True(NextStart.MenuSettingsSaveHighScores.Checked)
    End Sub

    <Fact>
    Public Sub HighScoresAreKeptAndABadFileFallsBackToTheDefaults()
        Dim Folder As String = NewFolder()
        Dim form As frmGame = Ready()
        Dim Names As String() = GetField(form, "Top5PlayerName")
        Dim Scores As Integer() = GetField(form, "Top5PlayerScore")
        ' These write into the form's live arrays, so SaveHighScores stores these values.
        For i = 0 To 4
            Names(i) = "Player " & i
            Scores(i) = 9000 - i * 1000
        Next
        Run(form, "SaveHighScores")

        Dim NextStart As frmGame = Ready()
        Assert.Equal(Names.Take(5), DirectCast(GetField(NextStart, "Top5PlayerName"), String()).Take(5))
        Assert.Equal(Scores.Take(5), DirectCast(GetField(NextStart, "Top5PlayerScore"), Integer()).Take(5))

        ' The score line "lots" is not a number. LoadScoreTable then discards the whole file and
        ' restores the default table, with 75000 first.
        IO.File.WriteAllText(IO.Path.Combine(Folder, "high scores.txt"), "Ada" & vbCrLf & "lots" & vbCrLf)
        Run(NextStart, "LoadScoreTable")
        Assert.Equal({75000, 67500, 60000, 52500, 45000}, DirectCast(GetField(NextStart, "Top5PlayerScore"), Integer()).Take(5))
        Assert.Equal("Tetris Superstar", DirectCast(GetField(NextStart, "Top5PlayerName"), String())(0))
    End Sub
End Class
