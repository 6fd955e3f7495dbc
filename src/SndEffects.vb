''' <summary>
''' Used to play sound effects\backround music
''' </summary>
Public Class SndEffects
    ''' <summary>
    ''' Holds the 128 characters that receive the track length from the status command in Open.
    ''' </summary>
    Private strAudioLen As String = New String(" ", 128)
    Private Effect As String
    ''' <summary>
    ''' Used to play sound effects\backround music
    ''' </summary>
    ''' <param name="Effect">The sound file that must be played in .wav form</param>
    Public Sub New(ByVal Effect As String)

        'Inialisation
        Me.Effect = Effect

    End Sub
    Public Sub Open()

        'Sets the media control interface (MCI) to play the sound
        Dim Dest As String = CurDir() & "\" & Effect
        Dim Comm As String
        Dim RetSt As String = ""

        ' Every instance uses the alias myaudio, so opening one sound closes the one opened before
        ' it and only one plays at a time.
        Comm = "close myaudio"
        mciSendString(Comm, RetSt, 0, 0)

        Comm = "open " & ControlChars.Quote & Dest & ControlChars.Quote & " alias myaudio"
        RetSt = ""
        mciSendString(Comm, RetSt, 0, 0)

        ' Milliseconds apply both to the length read below and to the position given to
        ' StartEffectFrom.
        Comm = "set myaudio time format ms"
        RetSt = ""
        mciSendString(Comm, RetSt, 0, 0)

        Comm = "status myaudio length"
        mciSendString(Comm, strAudioLen, 128, 0)

    End Sub
    Public Sub CloseEffect()

        'Stops the media control interface (MCI) from playing the sound
        Dim Comm As String
        Dim RetSt As String = ""
        Comm = "close myaudio"
        mciSendString(Comm, RetSt, 0, 0)

    End Sub

    Public Sub PlayEffect()

        'Plays the media control interface (MCI)
        Dim Comm As String

        Dim RetSt As String = ""
        Comm = "play myaudio"
        mciSendString(Comm, RetSt, 0, 0)

    End Sub
    Public Sub StopEffect()

        'Stops the media control interface (MCI)
        Dim Comm As String
        Dim RetSt As String = ""
        Comm = "stop myaudio"
        mciSendString(Comm, RetSt, 0, 0)

    End Sub

    Public Sub StartEffectFrom(ByVal Milliseconds As Integer)

        'Starts the media control interface (MCI) at a specific time
        Dim Comm As String
        Dim RetSt As String = ""
        ' This depends on Open having set the ms format, so 5000 starts five seconds in.
        Comm = "play myaudio from " & Milliseconds.ToString
        mciSendString(Comm, RetSt, 0, 0)

    End Sub

    ''' <summary>
    ''' Open, play, PlayEffect, StopEffect, CloseEffect, StartEffectFrom
    ''' </summary>
    ''' <param name="lpstrCommand">Interface</param>
    ''' <param name="lpstrReturnString">Return Value</param>
    ''' <param name="uReturnLength">Return Value</param>
    ''' <returns>Return Value</returns>
    Private Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer

End Class
