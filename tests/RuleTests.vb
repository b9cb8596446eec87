Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>The rules that the player's jobs rest on, called in this process.</summary>
<Collection("In process")>
Public Class RuleTests
    <Fact>
    Public Sub CheckForButtonStateReadsEachFormAndAnythingElseAsNotPressed()
        InProcess.Folder()
        Dim Player As New MusicPlayer()
        ' KEY_ takes a numeric key code, and 80 is Keys.P, so "KEY_P" by name reads as not
        ' pressed.
        Script.HeldKey = Keys.P
        Assert.True(Player.CheckForButtonState("KEY_80"))
        Assert.False(Player.CheckForButtonState("KEY_81"))
        Assert.False(Player.CheckForButtonState("KEY_P"))
        Script.HeldKey = Keys.None
        Game.Mouse.Buttons = MouseButtons.Right
        ' Only the held button reads as pressed; the two others read false.
        Assert.Equal({False, True, False}, {"MOUSE_LEFT", "MOUSE_RIGHT", "MOUSE_MIDDLE"}.Select(Function(b) Player.CheckForButtonState(b)))
        Game.Mouse.Buttons = MouseButtons.None
        ' A wheel value of -127 reads as SCROLL+ and 127 as SCROLL-, so the sign runs opposite to
        ' the names.
        Game.Mouse.Wheel = -127
        Assert.Equal({True, False}, {"MOUSE_SCROLL+", "MOUSE_SCROLL-"}.Select(Function(b) Player.CheckForButtonState(b)))
        Game.Mouse.Wheel = 127
        Assert.Equal({False, True}, {"MOUSE_SCROLL+", "MOUSE_SCROLL-"}.Select(Function(b) Player.CheckForButtonState(b)))
        ' Input is reset to nothing pressed so later checks and tests start from idle.
        Game.Mouse.Wheel = 0
        InProcess.Pad(4)
        ' Only JOY_3 reads true; the other number, the non-numeric JOY_X and the BUTTON_ form all
        ' read false.
        Assert.Equal({True, False, False, False}, {"JOY_3", "JOY_2", "JOY_X", "BUTTON_3"}.Select(Function(b) Player.CheckForButtonState(b)))
        InProcess.Pad(0)
    End Sub

    <Fact>
    Public Sub ReadBuildsSongNamesInTagOrderAndSkipsNonNumericTimes()
        ' The song names come out as A_B_C, D_E and G, so the second name drops the earlier
        ' rootbank and the third does not use rootbank f.
        InProcess.Folder("scripts/radio/t.xml", "<p><rootbank>a</rootbank><rpf>b</rpf><sound>c</sound><title>[*r*]One</title><time>x</time><lenght>9</lenght>" &
            "<rpf>d</rpf><sound>e</sound><title>[*r Two</title><time>120</time><lenght>120</lenght>" &
            "<rootbank>f</rootbank><title>Three</title><sound>g</sound><time>7.5</time></p>")
        XMLContent.PlayListName = "t.xml"
        XMLContent.Read()
        Assert.Equal({"A_B_C", "D_E", "G"}, XMLContent.StreamedFiles)
        ' A closed "[*r*]" becomes "~r~", while the unclosed "[*r" is kept unchanged.
        Assert.Equal({"~r~One", "[*r Two", "Three"}, XMLContent.StreamedTitles)
        ' "x" is skipped and 7.5 rounds to 8, so the times list is not aligned song by song with
        ' the names.
        Assert.Equal({120, 8}, XMLContent.StreamedTimes)
        Assert.Equal({9, 120}, XMLContent.StreamedLenghts)
    End Sub

    <Fact>
    Public Sub PlayMusicCountsASongAsPlayingOnlyWhenItStarted()
        ' The playlist has one song with time 0, and index 0 selects it.
        InProcess.Folder("scripts/radio/u.xml", "<p><rootbank>a</rootbank><rpf>b</rpf><sound>c</sound><time>0</time></p>")
        XMLContent.PrepareNextPlaylist(0)
        MusicPlayer.Start(False)
        ' In this process PlayMusic returns 0 and isPlaying stays False, because the song counts
        ' as playing only once it has started.
        Assert.Equal(0, MusicPlayer.PlayMusic())
        Assert.False(MusicPlayer.isPlaying)
    End Sub

    <Fact>
    Public Sub ReadSkinSetsTheHudValuesByTheirRules()
        InProcess.Folder()
        ' Each call picks a fresh random playlist name, so ReadSkin reads a new file named by
        ' replacing ".xml" with "_skin.xml".
        Dim Skin = Sub(Values As String)
                       XMLContent.PlayListName = Guid.NewGuid().ToString("N") & ".xml"
                       File.WriteAllText(Path.Combine(Environment.CurrentDirectory, "scripts", "radio", XMLContent.PlayListName.Replace(".xml", "_skin.xml")), "<s>" & Values & "</s>")
                       XMLContent.ReadSkin()
                   End Sub
        Directory.CreateDirectory(Path.Combine(Environment.CurrentDirectory, "scripts", "radio"))
        ' "1" reads as true and "false" as false, and the title markup becomes ~y~. A colour name
        ' maps to that colour, an unknown name gives ARGB 0, a number is taken as a KnownColor
        ' value, and 3.4 gives a count of 3.
        Skin("<GUI_ENABLE_CAM>1</GUI_ENABLE_CAM><GUI_HINT_DIRECTION>false</GUI_HINT_DIRECTION><GUI_SELECT_OFFSET>40</GUI_SELECT_OFFSET><GUI_TITLE_TEXT>[*y*]Radio</GUI_TITLE_TEXT>" &
             "<GUI_PLAYLIST_TEXT_COLOR>Red</GUI_PLAYLIST_TEXT_COLOR><GUI_TITLE_COLOR>NoSuchColour</GUI_TITLE_COLOR><GUI_SMALL_BUTTON_HOVER_COLOR>141</GUI_SMALL_BUTTON_HOVER_COLOR><GUI_PLAYLIST_COUNT>3.4</GUI_PLAYLIST_COUNT>")
        Assert.True(MusicPlayer.HUD_ENABLE_CAM)
        Assert.False(MusicPlayer.HUD_HINT_DIRECTION)
        Assert.Equal(40, MusicPlayer.HUD_SELECT_OFFSET)
        Assert.Equal("~y~Radio", MusicPlayer.HUD_TITLE_TEXT)
        Assert.Equal(Color.Red, MusicPlayer.HUD_PLAYLIST_TEXT_COLOR)
        Assert.Equal(0, MusicPlayer.HUD_TITLE_COLOR.ToArgb())
        Assert.Equal(Color.FromKnownColor(141), MusicPlayer.HUD_SMALL_BUTTON_HOVER_COLOR)
        ' "yes" still reads as true, and the missing SELECT_OFFSET returns to 0.
        Skin("<GUI_ENABLE_CAM>yes</GUI_ENABLE_CAM><GUI_HINT_DIRECTION>1</GUI_HINT_DIRECTION>")
        Assert.True(MusicPlayer.HUD_ENABLE_CAM)
        Assert.True(MusicPlayer.HUD_HINT_DIRECTION)
        Assert.Equal(0, MusicPlayer.HUD_SELECT_OFFSET)
        Skin("<GUI_ENABLE_CAM>2</GUI_ENABLE_CAM>")
        ' "2" reads as false, while the count of 3 from the first skin still holds.
        Assert.False(MusicPlayer.HUD_ENABLE_CAM)
        Assert.Equal(3, MusicPlayer.HUD_PLAYLIST_COUNT)
    End Sub

    <Fact>
    Public Sub PrepareNextPlaylistSkipsSkinsAndStepsInListingOrder()
        ' The folder holds two playlists, their skins (one in upper case) and a text file, and
        ' only a.xml and b.xml are listed.
        Dim d As String = InProcess.Folder("scripts/radio/a.xml", "", "scripts/radio/a_skin.xml", "", "scripts/radio/b.xml", "", "scripts/radio/B_SKIN.XML", "", "scripts/radio/notes.txt", "")
        Dim Lists As String() = Playlists(d)
        ' The names are compared after sorting, because the listing order is not assumed.
        Assert.Equal({"a.xml", "b.xml"}, Lists.OrderBy(Function(n) n))
        XMLContent.PrepareNextPlaylist(1)
        Assert.Equal(Lists(1), XMLContent.PlayListName)
        ' After selecting index 1 of the two lists, PlaylistsCount holds 1.
        Assert.Equal(1, XMLContent.PlaylistsCount)
        Dim Steps As New List(Of String)
        For i As Integer = 1 To 4
            XMLContent.PrepareNextPlaylist()
            Steps.Add(XMLContent.PlayListName)
        Next
        ' The first call without an argument stays on Lists(1); each call after that alternates
        ' and wraps after the last list.
        Assert.Equal({Lists(1), Lists(0), Lists(1), Lists(0)}, Steps)
        InProcess.Folder("scripts/radio/notes.txt", "")
        XMLContent.PrepareNextPlaylist()
        ' After the folder is set up again with only the text file, the next step lands on
        ' Lists(0).
        Assert.Equal(Lists(0), XMLContent.PlayListName)
    End Sub
End Class
