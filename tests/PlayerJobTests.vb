Imports System.IO
Imports Xunit

''' <summary>Jobs 4 to 18, each run from the start through the example host, as a player runs it.</summary>
Public Class PlayerJobTests
    ''' <summary>The radio on, its first song confirmed, and one tick.</summary>
    Private Const RadioOn As String = ConfirmOne & "; key PrintScreen; tick"
    ''' <summary>
    ''' Output section 0 is start-up and RadioOn fills sections 1 to 3, so the first command after
    ''' it is section 4. These endings are the colour and alpha of a RectName bar: orange for the
    ''' selected row, green for the playing one, grey for the hovered one.
    ''' </summary>
    Private Const Selected As String = "255, 165, 0, 120)"
    Private Const Playing As String = "0, 128, 0, 120)"
    Private Const Hovered As String = "128, 128, 128, 120)"

    ''' <summary>The text of the row drawn right after the bar of this colour, Nothing without one.</summary>
    Private Shared Function RowWithBar(ByVal Lines As String(), ByVal Colour As String) As String
        ' The row's bar is the first RectName line ending in this colour; its text is the first
        ' DrawName line from there on.
        Dim Bar As Integer = Array.FindIndex(Lines, Function(l) l.StartsWith(RectName) AndAlso l.EndsWith(Colour))
        If Bar < 0 Then Return Nothing
        Return Output.TextOf(Lines.Skip(Bar).First(Function(l) l.StartsWith(DrawName)))
    End Function

    Private Shared Function Song(ByVal Name As String, ByVal Start As Integer) As String
        ' Matches how Native.Function prints a call: the name quoted, the start in milliseconds
        ' bare.
        Return PlaySongName & "(""" & Name & """, " & Start & ")"
    End Function

    Private Shared Function FirstSong(ByVal Lines As String()) As String
        ' First throws when no song was asked for, so the test fails right there.
        Return Lines.First(Function(l) l.StartsWith(PlaySongName))
    End Function

    <Fact>
    Public Sub PlaylistScreenShowsItsRowsAndBarsAndTogglesBack()
        Dim Skin As String = File.ReadAllText(Path.Combine(GameFolder(), "scripts/radio/rock_skin.xml"))
        ' The skin turns the camera on, and jazz.xml is removed so rock is the only playlist.
        Dim Game As String = NewGame("scripts/radio/rock_skin.xml", Skin.Replace("<skin>", "<skin><GUI_ENABLE_CAM>1</GUI_ENABLE_CAM>"))
        File.Delete(Path.Combine(Game, "scripts/radio/jazz.xml"))
        ' Section 4 opens the playlist, 5 moves the selection down one row, 6 hovers a lower row
        ' and 7 closes the playlist.
        Dim o As Output = Run(RadioOn & "; key O; wheel -127; mouse 0.2 0.31; key O", Game)
        Assert.Contains(CameraName & "(0, 25, -90, 2, 0, 0, 7777887)", o(4))
        Dim Shown As String() = o(6)
        Assert.Contains(RectName & "(0.5, 0.5, 1, 1, 0, 0, 0, 160)", Shown)
        Assert.Contains(Shown, Function(l) l.StartsWith(SpriteName & "(5, 0.5, 0.5, 1, 1, "))
        ' Five white sprites at alpha 31 are expected in that frame.
        Assert.Equal(5, Shown.Count(Function(l) l.StartsWith(SpriteName) AndAlso l.EndsWith(", 255, 255, 255, 31)")))
        Assert.Equal("~y~Parrot Radio - Rock", o.Texts(6)(0))
        Assert.Equal("~m~The Parrots - Opening Flight", RowWithBar(Shown, Playing))
        Assert.Equal("~w~The Parrots - Harbour Lights", RowWithBar(Shown, Selected))
        Assert.Equal("~w~Stone Gulls - Night Drive", RowWithBar(Shown, Hovered))
        Assert.Contains("DISPLAY_HUD(True)", o(7))
        Assert.Contains(CameraName & "(0, 0, 0, 2, 0, 0, 0)", o(7))
        ' Once the HUD is back, the dark overlay must not be drawn again.
        Assert.DoesNotContain(RectName & "(0.5, 0.5, 1, 1, 0, 0, 0, 160)", o(7).SkipWhile(Function(l) l <> "DISPLAY_HUD(True)"))
    End Sub

    <Fact>
    Public Sub WheelMovesTheSelectionWrapsAndTheRowsFollow()
        ' Wheel 127 from the first row wraps up to the last row; each -127 after it goes down one
        ' row, to the first and then the second.
        Dim o As Output = Run(RadioOn & "; key O; wheel 127; wheel -127; wheel -127")
        ' Past the first two texts come the rows, with the selected last song drawn at the top, so
        ' the rows follow the selection.
        Assert.Equal({"~r~Galta - Last Call - Live", "~m~The Parrots - Opening Flight", "~w~The Parrots - Harbour Lights"}, o.Texts(5).Skip(2).Take(3))
        Assert.Equal("~r~Galta - Last Call - Live", RowWithBar(o(5), Selected))
        Assert.Equal("~m~The Parrots - Opening Flight", RowWithBar(o(6), Selected))
        Assert.Equal("~w~The Parrots - Harbour Lights", RowWithBar(o(7), Selected))
        Assert.Equal("~m~The Parrots - Opening Flight", RowWithBar(o(7), Playing))
    End Sub

    <Fact>
    Public Sub ClickOnARowAsksForThatSongAndSelectsIt()
        ' The mouse at height 0.26 lies on the second row; the click stops the music before asking
        ' for that song from 0.
        Dim o As Output = Run(RadioOn & "; key O; mouse 0.2 0.26; " & ConfirmOne & "; click")
        Assert.Contains(StopMusicName & "()", o(7))
        Assert.Equal(Song("PARROT_ROCK_HARBOUR", 0), FirstSong(o(7)))
        ' Only the lines after the song request are searched; there the row is drawn selected,
        ' with the playing colour code.
        Assert.Equal("~m~The Parrots - Harbour Lights", RowWithBar(o(7).Skip(1).SkipWhile(Function(l) Not l.StartsWith(PlaySongName)).ToArray(), Selected))
    End Sub

    <Fact>
    Public Sub PlayButtonAsksForTheSelectedSongFromItsStart()
        ' Button 9 (bit 256) asks for the selected third row, from 2500 rather than 0.
        Dim o As Output = Run(RadioOn & "; key O; wheel -127; wheel -127; " & ConfirmOne & "; joy 256")
        Assert.Equal(Song("PARROT_ROCK_NIGHT_DRIVE", 2500), FirstSong(o(8)))
    End Sub

    <Fact>
    Public Sub NextSongButtonStopsAndAsksForTheNextSong()
        ' Bit 32 is button 6; two StopMusic calls come before the next song is asked for from 0.
        Dim o As Output = Run(RadioOn & "; " & ConfirmOne & "; joy 32")
        Assert.Equal({StopMusicName & "()", StopMusicName & "()"}, o(5).Skip(3).Take(2))
        Assert.Equal(Song("PARROT_ROCK_HARBOUR", 0), FirstSong(o(5)))
    End Sub

    <Fact>
    Public Sub SeekGoesFiveSecondsForwardAndBackStoppingAtTheStart()
        ' Forward: 30000 + 5000 = 35000. Back: 3000 - 5000 would go below zero, so the request
        ' starts at 1500, where that song starts.
        Dim o As Output = Run("answer " & PlayTimeName & " 30000; " & RadioOn & "; " & ConfirmOne & "; joy 2; answer " & PlayTimeName & " 3000; tick; " & ConfirmOne & "; joy 4")
        Assert.Equal(Song("PARROT_ROCK_OPENING", 35000), FirstSong(o(6)))
        Assert.Equal(Song("PARROT_ROCK_OPENING", 1500), FirstSong(o(10)))
    End Sub

    <Fact>
    Public Sub NextAndPreviousPlaylistWrapAndLoadTheirSkins()
        Dim Game As String = NewGame()
        Dim Lists As String() = Playlists(Game)
        ' Sections 3, 5 and 7 go next, next and previous; with two playlists the second next wraps
        ' to the first and previous wraps back to the second.
        Dim o As Output = Run("key PrintScreen; tick; key NumPad6; tick; key NumPad6; tick; key NumPad4", Game)
        ' The order comes from the folder listing, so the expected header is worked out from it.
        Dim Second As String = If(Lists(1) = "jazz.xml", "Jazz", "Rock")
        Dim First As String = If(Lists(0) = "jazz.xml", "Jazz", "Rock")
        Assert.Contains("GET_STRING_WIDTH(""~y~Parrot Radio - " & Second & """)", o(3))
        Assert.Contains(If(Second = "Jazz", "PARROT_JAZZ_BLUE_HOUR", "PARROT_ROCK_OPENING"), FirstSong(o(3)))
        Assert.Contains("GET_STRING_WIDTH(""~y~Parrot Radio - " & First & """)", o(5))
        Assert.Contains("GET_STRING_WIDTH(""~y~Parrot Radio - " & Second & """)", o(7))
    End Sub

    <Fact>
    Public Sub HideKeyHidesThePlaylistAndTheHud()
        Dim o As Output = Run(RadioOn & "; key O; tick; key M; tick")
        ' Hiding in section 6 gives control back and turns the HUD and radar off, and the section
        ' ends with the character unfrozen.
        Assert.Equal({"Player.CanControlCharacter = True", "DISPLAY_HUD(False)", "DISPLAY_RADAR(False)"}, o(6).SkipWhile(Function(l) Not l.StartsWith("Player.")).Take(3))
        Assert.Equal({"Player.CanControlCharacter = True", "Ped.FreezePosition = False"}, o(6).Skip(o(6).Length - 2))
        Assert.DoesNotContain(RectName & "(0.5, 0.5, 1, 1, 0, 0, 0, 160)", o(7))
    End Sub

    <Fact>
    Public Sub SmallButtonPausesAndResumesWhereItStopped()
        ' The small button lies at (0.86, 0.125): the first click stops the song, the tick asks
        ' for nothing, and the second click resumes from 42000, the answered play time.
        Dim o As Output = Run("answer " & PlayTimeName & " 42000; " & RadioOn & "; mouse 0.86 0.125; click; tick; " & ConfirmOne & "; click")
        Assert.Contains(StopMusicName & "()", o(6))
        Assert.DoesNotContain(o(7), Function(l) l.StartsWith(PlaySongName))
        Assert.Equal(Song("PARROT_ROCK_OPENING", 42000), FirstSong(o(9)))
    End Sub

    <Fact>
    Public Sub PauseKeyShowsThePositionAndResumesFromIt()
        Dim o As Output = Run("answer " & PlayTimeName & " 65004; " & RadioOn & "; key Pause; tick; " & ConfirmOne & "; key Pause; tick")
        Assert.Contains(StopMusicName & "()", o(5))
        ' 65004 ms is shown as 1:5:4, that is 1 minute, 5 seconds and 4 ms.
        Assert.Equal({"Write down this number.", "Your song starts from here:.~n~65004 ::::::::::: 1:5:4"}, o.Texts(6).Take(2))
        Assert.Equal(Song("PARROT_ROCK_OPENING", 65004), FirstSong(o(8)))
        ' Resuming ends by giving control back, turning the mouse off and resetting the camera;
        ' one tick later the position text is gone.
        Assert.Equal({"Player.CanControlCharacter = True", "Mouse.Enabled = False", CameraName & "(0, 0, 0, 2, 0, 0, 0)"}, o(8).Skip(o(8).Length - 3))
        Assert.DoesNotContain(o.Texts(9), Function(t) t.StartsWith("Your song"))
    End Sub

    <Fact>
    Public Sub HelpShowsTheBindingsForTenSecondsWithItsSound()
        ' 680 ticks of at least 16 ms each last more than 10.8 s, past the ten seconds of help.
        Dim o As Output = Run("key F1; tick; tick 680")
        Assert.Equal("PLAY_SOUND_FRONTEND(1, ""FRONTEND_OTHER_INFO"")", o(1).Last())
        Assert.Equal({"Press KEY O for playlist~n~Press JOY_9 to play"}, o.Texts(2))
        Dim Later As String() = o(3)
        ' The help sound, id 1, is stopped exactly once, and nothing is drawn after it stops.
        Dim Stopped As Integer = Array.IndexOf(Later, "STOP_SOUND(1)")
        Assert.True(Stopped > 0)
        Assert.Equal(1, Later.Count(Function(l) l = "STOP_SOUND(1)"))
        Assert.DoesNotContain(Later.Skip(Stopped), Function(l) l.StartsWith(DrawName))
    End Sub

    <Fact>
    Public Sub F9RegistersWithAudioAndF10SilencesTheGameRadio()
        Dim o As Output = Run("key F9; key F10")
        ' The key command ticks before the key-up, so calls made on key-up are printed last in
        ' their section.
        Assert.Equal("REGISTER_SCRIPT_WITH_AUDIO(1)", o(1).Last())
        Assert.Equal({"DISABLE_FRONTEND_RADIO(1)", "MUTE_GAMEWORLD_AND_POSITIONED_RADIO_FOR_TV(1)", "MUTE_POSITIONED_RADIO(1)", "FREEZE_RADIO_STATION(""SAN_JUAN_SOUNDS"")", "RETUNE_RADIO_TO_STATION_NAME(""SAN_JUAN_SOUNDS"")", "RETUNE_RADIO_UP(1)"}, o(2).Skip(3))
    End Sub

    ''' <summary>A playlist of songs F_X_S0, F_X_S1… with these flags, starting at 100, 200… ms.</summary>
    Friend Shared Function FlaggedPlaylist(ParamArray Flags() As String) As String
        ' Song F_X_Si is built from rootbank f, rpf x and sound si; its start is (i + 1) * 100, so
        ' S1 starts at 200.
        Dim Xml As String = "<playlist>"
        For i As Integer = 0 To Flags.Length - 1
            Xml &= "<rootbank>f</rootbank><rpf>x</rpf><sound>s" & i & "</sound><title>A - S" & i & "</title><time>" & (i + 1) * 100 & "</time><flags>" & Flags(i) & "</flags>"
        Next
        Return Xml & "</playlist>"
    End Function

    <Fact>
    Public Sub SongOutsideItsWeatherIsSkippedWithAMessage()
        ' In weather 1, S0, flagged for weather 3, is skipped with a message, and S1, flagged -1,
        ' plays from 200.
        Dim Game As String = NewGame("scripts/radio/rock.xml", FlaggedPlaylist("3", "-1"))
        File.Delete(Path.Combine(Game, "scripts/radio/jazz.xml"))
        Dim o As Output = Run("weather 1; key PrintScreen; tick", Game)
        Assert.DoesNotContain(o(2), Function(l) l.StartsWith(PlaySongName))
        Assert.Equal(Song("F_X_S1", 200), FirstSong(o(3)))
        Assert.Contains("Not available at this time.", o.Texts(3))
    End Sub

    <Fact>
    Public Sub ConfigRebindsTheKeysAndAnUnknownValueIsNeverPressed()
        ' KEY_80 is Keys.P; JOY_X names no known button, so the next-song binding is never
        ' pressed.
        Dim Config As String = "[NAVIGATION]" & vbLf & "BUTTON_DISPOSE=KEY_80" & vbLf & "BUTTON_PLAYLIST=MOUSE_LEFT" & vbLf & "BUTTON_NEXTSONG=JOY_X" & vbLf
        ' PrintScreen no longer starts the radio, P does in section 3, the left click opens the
        ' playlist in 5, and joy 32 stops nothing in 6.
        Dim o As Output = Run("key PrintScreen; tick; key P; tick; click; joy 32", NewGame("scripts/parrotradio.config", Config))
        Assert.DoesNotContain(o(1).Concat(o(2)), Function(l) l.StartsWith(PlaySongName))
        Assert.Contains(o(3), Function(l) l.StartsWith(PlaySongName))
        Assert.Contains(RectName & "(0.5, 0.5, 1, 1, 0, 0, 0, 160)", o(5))
        Assert.DoesNotContain(StopMusicName & "()", o(6))
    End Sub

    <Fact>
    Public Sub HintShowsTimeArtistAndSongThenFadesThenSlidesAway()
        Dim Game As String = NewGame()
        ' Sections 5 and 7 open and close the playlist; the 330 ticks of section 8 let the hint
        ' run out.
        Dim o As Output = Run("answer " & PlayTimeName & " 65004; " & RadioOn & "; key O; tick; key O; tick 330", Game)
        Dim Rock As Boolean = Playlists(Game)(0) = "rock.xml"
        ' The play time of 65004 ms is shown as 01:05:004.
        Assert.Equal({"~w~01:05:004"}, o.Texts(6).Where(Function(t) t.Contains(":")))
        Assert.Equal(If(Rock, {"~y~Now playing", "~g~The Parrots", "~w~Opening Flight"}, {"~y~Now playing", "~w~Lia Trio", "~w~Blue Hour"}), o.Texts(6).Skip(o.Texts(6).Length - 3))
        Dim Alphas As New List(Of Integer), Ys As New List(Of Single)
        Dim Lines As String() = o(8)
        For i As Integer = 0 To Lines.Length - 1
            If Lines(i).StartsWith(DrawName) AndAlso Lines(i).EndsWith("""~y~Now playing"")") Then
                ' The second comma-separated field of the draw line is its y.
                Ys.Add(Single.Parse(Lines(i).Split(","c)(1), Globalization.CultureInfo.InvariantCulture))
                ' The colour call made just before this draw has the alpha as its fourth field.
                Dim Colour As String = Lines.Take(i).Last(Function(l) l.StartsWith(ColourName))
                Alphas.Add(CInt(Colour.Split(","c)(3)))
            End If
        Next
        Dim Fading As Integer = Alphas.FindIndex(Function(a) a < 255)
        Dim Sliding As Integer = Ys.FindIndex(Function(y) y <> Ys(0))
        ' Fading must start after the first frame and sliding only after fading has started, and
        ' the hint ends fully transparent.
        Assert.True(Fading > 0 AndAlso Sliding > Fading)
        Assert.Equal(0, Alphas.Last())
        ' The hint slides up for the rock playlist and down for the jazz one.
        Assert.True(If(Rock, Ys.Last() < Ys(0), Ys.Last() > Ys(0)))
    End Sub

    <Fact>
    Public Sub FlagsMatchTheWeatherHourAndMinuteExactly()
        ' Flags are weather:hour:minute, weather:hour, weather alone, and a value that is not a
        ' number.
        Dim Game As String = NewGame("scripts/radio/rock.xml", FlaggedPlaylist("3:14:30", "3:14", "3", "x"))
        File.Delete(Path.Combine(Game, "scripts/radio/jazz.xml"))
        ' 14:31 misses the minute of S0, 15:00 misses the hour of S1, and weather 1 misses all
        ' three, which leaves S3.
        For Each Scenario As String() In {({"weather 3; time 14 30", "S0"}), ({"weather 3; time 14 31", "S1"}), ({"weather 3; time 15 0", "S2"}), ({"weather 1; time 14 30", "S3"})}
            Dim o As Output = Run(Scenario(0) & "; key PrintScreen; tick 4", Game)
            ' The first song asked for anywhere in the output is the one checked.
            Assert.Contains("""F_X_" & Scenario(1) & """", FirstSong(o.Text.Split(ChrW(10))))
        Next
    End Sub

    <Fact>
    Public Sub PlayingTheLastSongPreparesTheFirst()
        ' Wheel 127 selects the last song; playing it asks for it from 4000 and also for the first
        ' song from 1500, and Distinct folds repeated requests.
        Dim o As Output = Run(RadioOn & "; key O; wheel 127; " & ConfirmOne & "; joy 256")
        Assert.Equal({Song("PARROT_ROCK_LAST_CALL", 4000), Song("PARROT_ROCK_OPENING", 1500)}, o(7).Where(Function(l) l.StartsWith(PlaySongName)).Distinct())
    End Sub

    <Fact>
    Public Sub HintSplitsTheTitleAtItsLastDash()
        ' This playlist has no rootbank or rpf; one title has two dashes and the other has none.
        Dim Game As String = NewGame("scripts/radio/rock.xml", "<p><sound>a</sound><title>A - B - C</title><sound>b</sound><title>Solo</title></p>")
        File.Delete(Path.Combine(Game, "scripts/radio/jazz.xml"))
        Dim o As Output = Run(RadioOn & "; " & ConfirmOne & "; joy 32", Game)
        ' The split is at the last " - ", giving "A - B" and "C"; a title with no dash gives
        ' itself for both.
        Assert.Equal({"A - B", "~w~C"}, o.Texts(3).Skip(1).Take(2))
        Assert.Equal({"Solo", "~w~Solo"}, o.Texts(5).Skip(1).Take(2))
    End Sub
End Class
