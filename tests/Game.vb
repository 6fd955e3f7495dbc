Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs frmGame as the program does: Show runs frmGame_Load, which loads the sprites, scores,
''' config and piece data and then stays in Main until the form is closed. frmGame_FormClosed ends
''' the whole process, so every form made here cancels the close that would reach it.
''' </summary>
Public Module Game
    Private Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Public Function GetField(ByVal form As frmGame, ByVal name As String) As Object
        Return GetType(frmGame).GetField(name, Members).GetValue(form)
    End Function

    Public Sub SetField(ByVal form As frmGame, ByVal name As String, ByVal value As Object)
        GetType(frmGame).GetField(name, Members).SetValue(form, value)
    End Sub

    Public Function Run(ByVal form As frmGame, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GetType(frmGame).GetMethod(name, Members).Invoke(form, args)
    End Function

    ''' <summary>A new, empty working folder, where the game keeps its config and scores.</summary>
    Public Function NewFolder() As String
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(Folder)
        ChDir(Folder)
        Return Folder
    End Function

    Private ReadOnly Opened As New List(Of frmGame)

    Private Function Open() As frmGame
        Dim form As New frmGame()
        AddHandler form.FormClosing, Sub(sender, e) e.Cancel = True
        Opened.Add(form)
        Return form
    End Function

    ''' <summary>Takes the forms of a test off the display, so that they cannot cover the next test's.</summary>
    Public Sub DisposeForms()
        For Each form As frmGame In Opened
            form.Dispose()
        Next
        Opened.Clear()
    End Sub

    ''' <summary>
    ''' A form through frmGame_Load with AppRunning already cleared, so Main returns at once and
    ''' Delay does not wait: the game's own methods can then be called one at a time.
    ''' </summary>
    Public Function Ready() As frmGame
        Dim form As frmGame = Open()
        SetField(form, "AppRunning", False)
        form.Show()
        Return form
    End Function

    ''' <summary>
    ''' Starts the program's loop and runs each step from a timer inside it until the step returns
    ''' True, then chooses Game > Exit. Fails if the steps are not done within 60 seconds.
    ''' </summary>
    Public Function Play(ByVal ParamArray steps() As Func(Of frmGame, Boolean)) As frmGame
        Dim form As frmGame = Open()
        Dim i As Integer
        Dim Busy As Boolean
        Dim Failure As Exception = Nothing
        Dim Deadline As Date = Now.AddSeconds(60)
        Dim Ticker As New Timer With {.Interval = 20}
        AddHandler Ticker.Tick, Sub()
                                    If Busy Then Return
                                    Busy = True
                                    Try
                                        If i < steps.Length AndAlso steps(i)(form) Then i += 1
                                    Catch ex As Exception
                                        Failure = ex
                                    End Try
                                    If i = steps.Length OrElse Now > Deadline OrElse Failure IsNot Nothing Then
                                        Ticker.Stop()
                                        form.MenuExit.PerformClick()
                                    End If
                                    Busy = False
                                End Sub
        Ticker.Start()
        form.Show()
        If Failure IsNot Nothing Then Throw New Exception("step " & i & " failed", Failure)
        Assert.Equal(steps.Length, i)
        Return form
    End Function

    ''' <summary>Once a form of this type is shown (a dialog or message box), hands it to Act.</summary>
    Public Sub WhenShown(ByVal FormType As Type, ByVal Act As Action(Of Form))
        Dim Watch As New Timer With {.Interval = 50}
        AddHandler Watch.Tick, Sub()
                                   For Each f As Form In Application.OpenForms
                                       If FormType.IsInstanceOfType(f) AndAlso f.Visible AndAlso Not TypeOf f Is frmGame Then
                                           Watch.Stop()
                                           Act(f)
                                           Exit For
                                       End If
                                   Next
                               End Sub
        Watch.Start()
    End Sub

    ''' <summary>Chooses the menu item and returns the caption and text of the message box it shows.</summary>
    Public Function MessageShownBy(ByVal Item As ToolStripMenuItem) As String()
        Dim Shown() As String = Nothing
        ' Mono's message box is a form that keeps its text in msgbox_text.
        WhenShown(GetType(Form), Sub(box)
                                     Shown = {box.Text, box.GetType().GetField("msgbox_text", Members).GetValue(box)}
                                     box.Close()
                                 End Sub)
        Item.PerformClick()
        Return Shown
    End Function

    ''' <summary>Runs xdotool on the display that the tests use and returns what it prints.</summary>
    Public Function Xdotool(ByVal Args As String) As String
        Dim Tool As Process = Process.Start(New ProcessStartInfo("xdotool", Args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim Output As String = Tool.StandardOutput.ReadToEnd()
        Tool.WaitForExit()
        Return Output.Trim()
    End Function
End Module
