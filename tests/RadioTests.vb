Imports Xunit

''' <summary>Jobs 1 to 3: the start, the radio on and the radio off.</summary>
Public Class RadioTests
    Private Shared ReadOnly FirstSongs As New Dictionary(Of String, String) From {
        {"rock.xml", "(""PARROT_ROCK_OPENING"", 1500)"},
        {"jazz.xml", "(""PARROT_JAZZ_BLUE_HOUR"", 0)"}}

    <Fact>
    Public Sub StartCreatesTheScriptsWhichShowNothingUntilTheRadioIsOn()
        ' Block 0 holds the start-up output and block 1 the tick lines; with the radio off, each
        ' tick only checks and releases sound 0, and repeats are folded into one "(the same 2 more
        ' ticks)" line.
        Dim o As Output = Run("tick 3")
        Assert.Contains("script GaltaLia.MusicPlayer", o(0))
        Assert.Contains("script GaltaLia.Pigeon+Keyboard", o(0))
        ' Each of the ten fonts, 0 to 9, must be loaded during start-up.
        For Font As Integer = 0 To 9
            Assert.Contains("LOAD_TEXT_FONT(" & Font & ")", o(0))
        Next
        Assert.Equal({"> tick 3", "HAS_SOUND_FINISHED(0)", "RELEASE_SOUND_ID(0)", "(the same 2 more ticks)"}, o(1))
    End Sub

    <Fact>
    Public Sub RadioOnAsksForTheFirstSongOfTheFirstPlaylistAndShowsItsHint()
        Dim Game As String = NewGame()
        Dim o As Output = Run(ConfirmOne & "; key PrintScreen; tick", Game)
        ' The expected argument text is the FirstSongs entry for the game's first playlist, index
        ' 0.
        Assert.Contains(PlaySongName & FirstSongs(Playlists(Game)(0)), o(2))
        Assert.Contains("DISPLAY_HUD(False)", o(3))
        Assert.Contains("DISPLAY_RADAR(False)", o(3))
        ' Texts(3) gives only the texts shown in block 3, so the hint must appear as its own shown
        ' text.
        Dim Shown As String() = o.Texts(3)
        Assert.Contains("~y~Now playing", Shown)
        Assert.Contains("LOAD_TXD(""parrot_anim"")", o(3))
    End Sub

    <Fact>
    Public Sub RadioOffStopsAndDisposesAndTheNextOnTakesTheNextPlaylist()
        Dim Game As String = NewGame()
        ' The key is toggled four times (on, off, on, off), each followed by a tick, with one
        ' extra tick at the end.
        Dim o As Output = Run("key PrintScreen; tick; key PrintScreen; tick; key PrintScreen; tick; key PrintScreen; tick; tick", Game)
        Dim Off As String() = o(3)
        ' Requiring an index above 0 means the stop call must exist and must not be the block's
        ' first line.
        Dim Stopped As Integer = Array.IndexOf(Off, StopMusicName & "()")
        Assert.True(Stopped > 0)
        ' These are the three lines just before the block's last line, and they must appear in
        ' this order.
        Assert.Equal({"Player.CanControlCharacter = True", "Mouse.Enabled = False", CameraName & "(0, 0, 0, 2, 0, 0, 0)"}, Off.Skip(Off.Length - 4).Take(3))
        ' The texture dictionary is removed only at or after the stop.
        Assert.Contains(Off.Skip(Stopped), Function(l) l.StartsWith("REMOVE_TXD("))
        ' After the radio is switched off, a tick falls back to the same idle pattern as before
        ' the first switch-on.
        Dim Blank As String() = {"> tick", "HAS_SOUND_FINISHED(0)", "RELEASE_SOUND_ID(0)"}
        Assert.Equal(Blank, o(4))
        ' Switching on a second time requests the first song of playlist index 1.
        Assert.Contains(PlaySongName & FirstSongs(Playlists(Game)(1)), o(5))
        Assert.Contains(StopMusicName & "()", o(7))
        Assert.Equal(Blank, o(9))
    End Sub
End Class
