' Runs a music player inside the game: streams songs, shows a scrollable playlist and a small "now
' playing" panel, and reads controls each tick. Start builds the draw objects and, through
' ReloadPlaylist, copies XMLContent's lists into the parallel shared arrays G_STREAMS, G_TITLES,
' G_TIMES, G_FLAGS and G_LENGHTS, after which PopulatePlaylist makes one DrawString per visible
' row and records each row's array index in PLAYLIST_HANDLES. MainLoop runs on every tick, polls
' the configured buttons through CheckForButtonState, draws the playlist, hint panel and help
' text, and drives playback. Playback goes through PrepareNextSong, which sets NextSongIndex, then
' SelectSong, which sets cSongIndex, then PlayMusic, which always plays NextSongIndex. Nearly all
' state is Shared, and Dispose only tears it down after MainLoop has set IS_SAFE_FOR_DISPOSE on a
' later tick.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Drawing
Class MusicPlayer
    Inherits Script
    ''' <summary>
    ''' Times the hint panel since it was last shown. MainLoop fades the panel after 2000 ms and
    ''' slides it off screen after 4000 ms, and PlayMusic restarts it whenever a song starts.
    ''' </summary>
    Private Shared mStopwatch As System.Diagnostics.Stopwatch
    ''' <summary>
    ''' Array index of the highlighted (selected) song, moved by the scroll buttons through
    ''' SelectSong. It can differ from CurrentSongIndex, which is the song that is playing.
    ''' </summary>
    Private Shared cSongIndex As Integer
    Private LibraryList As New ObjectModel.Collection(Of String)
    ''' <summary>
    ''' Joypad 0, queried by CheckForButtonState for actions written as "JOY_n".
    ''' </summary>
    Private MusicControl As New GtaJoypad(0)
    ''' <summary>
    ''' Set True only by a successful PlayMusic, and set False by StopMusic, ClearPlaylist,
    ''' ReloadPlaylist and Delete. PlayMusic reads it to decide whether a blocked song should queue
    ''' the next one.
    ''' </summary>
    Public Shared isPlaying As Boolean
    ''' <summary>
    ''' G_STREAMS, G_TIMES, G_FLAGS, G_LENGHTS and G_TITLES are parallel arrays, so entry i of each
    ''' describes the same song. Start times, flags and lengths are stored as strings and converted
    ''' where they are read.
    ''' </summary>
    Private Shared G_STREAMS() As String
    Private Shared G_TIMES() As String
    Private Shared G_FLAGS() As String
    Private Shared G_LENGHTS() As String
    Private Shared G_TITLES() As String
    ''' <summary>
    ''' Next free slot that AddSongToPlaylist writes into; ReloadPlaylist resets it to 0 before
    ''' refilling the arrays.
    ''' </summary>
    Private Shared Items_In_Playlist As Integer
    ''' <summary>
    ''' Latch for clicks on playlist rows: 12 while the left button is held over a row, 3 once it is
    ''' released over a row, so holding the button does not restart the song on every tick.
    ''' </summary>
    Private Shared PLAYER_STATE As Integer
    ''' <summary>
    ''' Each BUTTON_ value is an action code, "JOY_n", "KEY_n" or
    ''' "MOUSE_LEFT/RIGHT/MIDDLE/SCROLL+/SCROLL-", filled by ReadConfig and tested by
    ''' CheckForButtonState.
    ''' </summary>
    Public Shared BUTTON_SCROLL_UP As String
    Public Shared BUTTON_SCROLL_DOWN As String
    Public Shared BUTTON_PLAYLIST As String
    Public Shared BUTTON_PLAY As String
    Public Shared BUTTON_FASTFORWARD As String
    Public Shared BUTTON_REWIND As String
    Public Shared BUTTON_NEXTSONG As String
    Public Shared BUTTON_DISPOSE As String
    Public Shared BUTTON_NEXTRADIO As String
    Public Shared BUTTON_PREVRADIO As String
    Public Shared BUTTON_HIDEPLAYLIST As String
    ''' <summary>
    ''' PopulatePlaylist loops from RangeFrom to RangeFrom + HUD_PLAYLIST_COUNT inclusive, so up to
    ''' HUD_PLAYLIST_COUNT + 1 rows are built.
    ''' </summary>
    Public Shared HUD_PLAYLIST_COUNT As Integer
    ''' <summary>
    ''' Entry k is the array index of the song shown by DrawString(k). MainLoop, UpdatePlaylistView
    ''' and PlayMusic all rely on the two collections staying in the same order.
    ''' </summary>
    Private Shared PLAYLIST_HANDLES As ObjectModel.Collection(Of Integer)
    ''' <summary>
    ''' First array index of the visible rows; UpdatePlaylistView sets it to its RangeFrom on every
    ''' call.
    ''' </summary>
    Private Shared CURRENT_PLAYLIST_OFFSET As Integer
    Public Shared HUD_PLAYLIST_TEXT_COLOR As Color
    Public Shared HUD_TITLE_FONT As Integer
    Public Shared HUD_TITLE_TEXT As String
    Public Shared HUD_TITLE_POS_Y As Integer
    Public Shared HUD_TITLE_POS_X As Integer
    Public Shared HUD_TITLE_WIDTH As Single
    Public Shared HUD_TITLE_HEIGHT As Single
    Public Shared HUD_TITLE_COLOR As Color
    Public Shared HUD_TITLE_TRANSPARENCY As Integer
    ''' <summary>
    ''' Indices played since the last ReloadPlaylist. MainLoop rewrites the ~r, ~g and ~w colour
    ''' codes in those rows' text to ~m.
    ''' </summary>
    Private Shared PlayedSongs As New ObjectModel.Collection(Of Integer)
    Private Shared TitleDrawString As Global_Values.DrawString
    ''' <summary>
    ''' One DrawString per visible playlist row, in the same order as PLAYLIST_HANDLES.
    ''' </summary>
    Private Shared DrawString As ObjectModel.Collection(Of Global_Values.DrawString)
    Public Shared ShowPlayList As Boolean
    ''' <summary>
    ''' Holds the three lines made by Start: 0 is the info string, 1 the artist and 2 the song name.
    ''' MainLoop indexes them directly, so Start must have run before the hint panel is drawn.
    ''' </summary>
    Private Shared HintString As ObjectModel.Collection(Of Global_Values.DrawString)
    ''' <summary>
    ''' Becomes "hide" after MainLoop hides the HUD and radar, so those natives are not called again
    ''' on every tick.
    ''' </summary>
    Private Shared Hud_State As String
    Private Shared FX_Hint_Fade As New ObjectModel.Collection(Of Integer)
    Private Shared fade As Integer
    ''' <summary>
    ''' Start at the screen centre and add up the GET_MOUSE_INPUT deltas that MainLoop reads while
    ''' the hint panel is shown.
    ''' </summary>
    Private MouseX As Integer = CInt(Game.Resolution.Width / 2)
    Private MouseY As Integer = CInt(Game.Resolution.Height / 2)
    Private DrawCursor As Boolean = False
    Private SONG_LENGHT As Integer = 1736000
    Private mButtonState As Boolean = False
    ''' <summary>
    ''' Index of the song PlayMusic last started. The playlist draws the playing highlight for this
    ''' row, and Unpause restarts this song.
    ''' </summary>
    Public Shared Property CurrentSongIndex As Integer
    ''' <summary>
    ''' The only index PlayMusic plays. It is set through PrepareNextSong, which maps out-of-range
    ''' and negative values into the array.
    ''' </summary>
    Public Shared Property NextSongIndex As Integer
    ''' <summary>
    ''' The HUD_SMALL_ values are the pixel geometry and colours of the small hint panel and its
    ''' button. They are converted by ScreenPosition_ToScreenPercent before drawing.
    ''' </summary>
    Public Shared Property HUD_SMALL_COLOR As Color
    Public Shared Property HUD_SMALL_TRANSPARENCY As Integer
    Public Shared Property HUD_SMALL_X As Integer
    Public Shared Property HUD_SMALL_Y As Integer
    Public Shared Property HUD_SMALL_WIDTH As Integer
    Public Shared Property HUD_SMALL_HEIGHT As Integer
    Public Shared Property HUD_SMALL_BUTTON_X As Integer
    Public Shared Property HUD_SMALL_BUTTON_Y As Integer
    Public Shared Property HUD_SMALL_BUTTON_SIZE As Single
    Public Shared Property HUD_SMALL_BUTTON_HOVER_COLOR As Color
    Public Shared Property HUD_SMALL_BUTTON As String
    Public Shared Property HUD_SMALL_BUTTON_TXD As String
    Public Shared Property HUD_SMALL_BUTTON_WIDTH As Single
    Public Shared Property HUD_SMALL_BUTTON_HEIGHT As Single
    Public Shared Property HUD_SMALL_BUTTON_TRANSPARENCY As Integer
    Public Shared Property HUD_SMALL_INFO_STRING As String
    Public Shared Property HUD_PLAYLIST_PLAYING_BOX_X As Single
    Public Shared Property HUD_PLAYLIST_PLAYING_BOX_Y As Single
    Public Shared Property HUD_PLAYLIST_PLAYING_TEXT_WIDTH As Single
    Public Shared Property HUD_PLAYLIST_PLAYING_TEXT_HEIGHT As Single
    Public Shared Property HUD_PLAYLIST_SELECTED_BOX_X As Single
    Public Shared Property HUD_PLAYLIST_SELECTED_BOX_Y As Single
    Public Shared Property HUD_PLAYLIST_SELECTED_TEXT_WIDTH As Single
    Public Shared Property HUD_PLAYLIST_SELECTED_TEXT_HEIGHT As Single
    Public Shared Property HUD_PLAYLIST_HOVER_BOX_X As Single
    Public Shared Property HUD_PLAYLIST_HOVER_BOX_Y As Single
    Public Shared Property HUD_PLAYLIST_HOVER_TEXT_WIDTH As Single
    Public Shared Property HUD_PLAYLIST_HOVER_TEXT_HEIGHT As Single
    ''' <summary>
    ''' HUD_PLAYLIST_TEXT_ values style the playlist rows. TEXT_DISTANCE is both the vertical step
    ''' between rows and the base height of the highlight bars.
    ''' </summary>
    Public Shared Property HUD_PLAYLIST_TEXT_CENTRE As Boolean
    Public Shared Property HUD_PLAYLIST_TEXT_X As Integer
    Public Shared Property HUD_PLAYLIST_TEXT_Y As Integer
    Public Shared Property HUD_PLAYLIST_TEXT_WRAPX As Single
    Public Shared Property HUD_PLAYLIST_TEXT_WRAPY As Single
    Public Shared Property HUD_PLAYLIST_TEXT_WIDTH As Single
    Public Shared Property HUD_PLAYLIST_TEXT_HEIGHT As Single
    Public Shared Property HUD_PLAYLIST_TEXT_DISTANCE As Integer
    Public Shared Property HUD_PLAYLIST_TEXT_FONT As Integer
    Public Shared Property HUD_PLAYLIST_SELECT_TRANSPARENCY As Integer
    Public Shared Property HUD_SMALL_INFO_TITLE_Y As Integer
    Public Shared Property HUD_SMALL_INFO_ARTIST_Y As Integer
    Public Shared Property HUD_SMALL_INFO_SONG_Y As Integer
    Public Shared Property HUD_SMALL_INFO_TITLE_X As Integer
    Public Shared Property HUD_SMALL_INFO_ARTIST_X As Integer
    Public Shared Property HUD_SMALL_INFO_SONG_X As Integer
    ''' <summary>
    ''' When True, TogglePlaylist calls the extra natives after the playlist opens.
    ''' </summary>
    Public Shared Property HUD_ENABLE_CAM As Boolean
    Public Shared Property HUD_TIMER_Y As Integer
    ''' <summary>
    ''' X position of the highlight bars; 0 means the row's X plus 100 pixels.
    ''' </summary>
    Public Shared Property HUD_SELECT_OFFSET As Integer
    ''' <summary>
    ''' Shared vertical offset for every hint element. It is reset to 0 when the panel is shown and
    ''' changes by 3 pixels per tick while the panel slides away.
    ''' </summary>
    Public Shared Property HUD_HINT_Y_OFFSET As Integer
    ''' <summary>
    ''' True slides the hint panel downward off screen; False slides it upward.
    ''' </summary>
    Public Shared Property HUD_HINT_DIRECTION As Boolean
    Public Shared Sub ReadFile()


    End Sub
    ''' <summary>
    ''' Called by PlayMusic after a stream starts. It registers the script with the audio system and
    ''' passes the player's character to the native whose name OpenRPF returns.
    ''' </summary>
    Private Shared Sub OpenDialog(ByVal StreamName As String)
        Native.Function.Call("REGISTER_SCRIPT_WITH_AUDIO", 1)
        Native.Function.Call(OpenRPF("ccf14f67705e66c084e453af8d2f4db36ae81f8fa17f0ab3b1e653a11fd4c1256bf7d12228a1521fdc2eaf7d3b1eec4c"), Game.LocalPlayer.Character)

    End Sub
    ''' <summary>
    ''' In this class it is set only by PlaySong, from a native read right after the stream starts,
    ''' and by ClearPlaylist. Seeking, pausing and the timer text all take it as their base.
    ''' </summary>
    Public Shared Property PlayTime As Integer
    ''' <summary>
    ''' Returns -1 for an empty name without calling any native. Otherwise it starts the stream at
    ''' StartFrom and returns the native's integer, which PlayMusic treats as success only when it
    ''' is above 0.
    ''' </summary>
    Private Shared Function PlaySong(ByVal StreamName As String, Optional ByVal StartFrom As Integer = 0) As Integer
        If StreamName = "" Then Return -1
        Dim iInt As Integer = 0

        Native.Function.Call("REGISTER_SCRIPT_WITH_AUDIO", 1)
        iInt = Native.Function.Call(Of Integer)(OpenRPF("d801d6b8c85aaed9d75f6a3595bf025b48ffa67bbdd7ca34e5467b6740625d7e3974024403f5eafb1a8bbea89343b30ab7172dfc9dde9d486717b4e228528593c1006041b438eae1d0b67756328d69ec"), StreamName, StartFrom)
        PlayTime = Native.Function.Call(Of Integer)(OpenRPF("29e21fc257ee961f7983fc56f27eebf5983e61b70cb07efc84e90f2c41478e2a7352bd6fa175236cc47f71c8d3c3ba67"))
        Return iInt
    End Function
    ''' <summary>
    ''' Writes slot Items_In_Playlist of every parallel array and then advances the slot, so the
    ''' third call fills index 2. The arrays must already be sized by ReloadPlaylist, and a call
    ''' past their end throws IndexOutOfRangeException.
    ''' </summary>
    Private Shared Sub AddSongToPlaylist(SongName As String, DisplayTitle As String, Optional ByVal StartTime As Integer = 0, Optional ByVal Flags As String = "-1", Optional ByVal Lenght As Integer = 0)
        Dim iCount As Integer = Items_In_Playlist
        G_STREAMS(iCount) = SongName
        G_TITLES(iCount) = DisplayTitle
        G_TIMES(iCount) = StartTime
        G_FLAGS(iCount) = Flags
        G_LENGHTS(iCount) = Lenght
        Items_In_Playlist += 1
    End Sub
    ''' <summary>
    ''' Resets only flags and draw lists; stopping the stream itself is left to StopMusic.
    ''' </summary>
    Public Shared Sub Delete()
        isPlaying = False
        ShowPlayList = False
        ClearPlaylist()
        HintString.Clear()
    End Sub
    Public Sub mU(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Loads text fonts 0 to 9 and the controls, and sets a 1 ms tick interval. IS_DEAD is set so
    ''' MainLoop returns early until Start finishes. Because IS_SAFE_FOR_DISPOSE starts False, this
    ''' Dispose call stops at that check after looking at texture handles that are still 0, and it
    ''' leaves DISPOSING_Start True. Start(True) then builds the draw objects without loading a
    ''' playlist, so Initialized stays False.
    ''' </summary>
    Public Sub New()
        Native.Function.Call("LOAD_TEXT_FONT", 0)
        Native.Function.Call("LOAD_TEXT_FONT", 1)
        Native.Function.Call("LOAD_TEXT_FONT", 2)
        Native.Function.Call("LOAD_TEXT_FONT", 3)
        Native.Function.Call("LOAD_TEXT_FONT", 4)
        Native.Function.Call("LOAD_TEXT_FONT", 5)
        Native.Function.Call("LOAD_TEXT_FONT", 6)
        Native.Function.Call("LOAD_TEXT_FONT", 7)
        Native.Function.Call("LOAD_TEXT_FONT", 8)
        Native.Function.Call("LOAD_TEXT_FONT", 9)
        ReadConfig()
        IS_DEAD = True
        MyBase.Interval = 1
        mStopwatch = New Stopwatch
        Dispose()
        Start(True)

        ' DisplayHelp and MainLoop measure help-text timing on hStopWatch, so it must be running.
        hStopWatch.Start()
    End Sub
    ''' <summary>
    ''' 0 means not paused. A pause taken while PlayTime is 0 also stores 0, so it cannot be told
    ''' apart from not paused.
    ''' </summary>
    Private Shared PAUSED_TIME As Integer = 0
    ''' <summary>
    ''' Stores the current position, then stops the stream; Unpause replays from it.
    ''' </summary>
    Public Shared Sub Pause()
        PAUSED_TIME = PlayTime
        StopMusic()
    End Sub
    ''' <summary>
    ''' Queues the playing song and restarts it at the stored position. Because StartFrom is not 0,
    ''' PlayMusic skips the song's G_TIMES start offset; a pause at 42000 resumes at 42000.
    ''' </summary>
    Public Shared Sub Unpause()

        PrepareNextSong(CurrentSongIndex)
        PlayMusic(PAUSED_TIME, False)
        PAUSED_TIME = 0
    End Sub
    ''' <summary>
    ''' Reads the NAVIGATION section of scripts\parrotradio.config under the current directory; each
    ''' missing key falls back to the default given here.
    ''' </summary>
    Public Shared Sub ReadConfig()
        Dim Ini As New XMLContent.IniFile(Environment.CurrentDirectory & "\scripts\parrotradio.config")
        BUTTON_SCROLL_UP = Ini.GetString("NAVIGATION", "BUTTON_SCROLL_UP", "MOUSE_SCROLL-")
        BUTTON_SCROLL_DOWN = Ini.GetString("NAVIGATION", "BUTTON_SCROLL_DOWN", "MOUSE_SCROLL+")
        BUTTON_PLAYLIST = Ini.GetString("NAVIGATION", "BUTTON_PLAYLIST", "KEY_" & Keys.O)
        BUTTON_PLAY = Ini.GetString("NAVIGATION", "BUTTON_PLAY", "JOY_9")
        BUTTON_FASTFORWARD = Ini.GetString("NAVIGATION", "BUTTON_FASTFORWARD", "JOY_2")
        BUTTON_REWIND = Ini.GetString("NAVIGATION", "BUTTON_REWIND", "JOY_3")
        BUTTON_NEXTSONG = Ini.GetString("NAVIGATION", "BUTTON_NEXTSONG", "JOY_6")
        BUTTON_DISPOSE = Ini.GetString("NAVIGATION", "BUTTON_DISPOSE", "KEY_44")
        BUTTON_NEXTRADIO = Ini.GetString("NAVIGATION", "BUTTON_NEXTRADIO", "KEY_102")
        BUTTON_PREVRADIO = Ini.GetString("NAVIGATION", "BUTTON_PREVRADIO", "KEY_100")
        BUTTON_HIDEPLAYLIST = Ini.GetString("NAVIGATION", "BUTTON_HIDEPLAYLIST", "KEY_77")
    End Sub
    Public Shared Property IsPlaylistVisible As Boolean
    ''' <summary>
    ''' Both branches unfreeze the player. Closing disables the mouse and shows the HUD and radar
    ''' again; opening does not enable the mouse, which MainLoop does while the playlist is shown.
    ''' Both branches clear AUTO_HIDDEN, show the hint and zero its offset, so the next tick
    ''' restarts the hint fade timer.
    ''' </summary>
    Public Shared Sub TogglePlaylist()
        Game.LocalPlayer.Character.FreezePosition = False
        If ShowPlayList = True Then
            ShowPlayList = False
            Game.Mouse.Enabled = False
            IsPlaylistVisible = False
            Native.Function.Call("DISPLAY_HUD", True)
            Native.Function.Call("DISPLAY_RADAR", True)
            Native.Function.Call(OpenRPF("57fe1de0014f36b0590884e6ae9dc5c8b20431a0de4f4a71550f872da25adc6d"), 0.0F, 0.0F, 0.0F, 2, 0, 0, 0)
        Else
            ShowPlayList = True
            IsPlaylistVisible = True
            If HUD_ENABLE_CAM = True Then
                Native.Function.Call(OpenRPF("57fe1de0014f36b0590884e6ae9dc5c8b20431a0de4f4a71550f872da25adc6d"), 0.0F, 25.0F, -90.0F, 2, 0, 0, 7777887)
                Native.Function.Call(OpenRPF("abbf4b65d1aafbdae819a32b4fa79aacdd33bf1388a7acf4a62550db910bc745"), 500, 300, 800)
                Native.Function.Call(OpenRPF("abbf4b65d1aafbdae819a32b4fa79aac13ec4a5a9ce40007e2796316e9f908cf"), 45.0F)
                Native.Function.Call(OpenRPF("abbf4b65d1aafbdae819a32b4fa79aac55269c77b9a775908d304e8ffa026cc91ac1995f84da4595dfd7a81f16d0b0ec"), -40.0F)
            End If
        End If
        AUTO_HIDDEN = False
        ShowHint = True
        HUD_HINT_Y_OFFSET = 0
    End Sub
    ''' <summary>
    ''' Dispose sets DISPOSING_Start; only MainLoop turns it into IS_SAFE_FOR_DISPOSE. DISPOSING is
    ''' True only during the teardown block, and MainLoop skips its whole body while it is set.
    ''' </summary>
    Private Shared DISPOSING_Start, DISPOSING, IS_SAFE_FOR_DISPOSE As Boolean
    ''' <summary>
    ''' Runs in two phases. Every call first releases the texture handles that are set, but the
    ''' animation textures only while the playlist is hidden. If IS_SAFE_FOR_DISPOSE is False it
    ''' returns False at that point; otherwise it empties XMLContent's lists, the song arrays and
    ''' the draw objects, resets the dispose flags, sets IS_DEAD and returns True.
    ''' </summary>
    Public Shared Function Dispose() As Boolean

        DISPOSING_Start = True
        If L_A_TXD > 0 And ShowPlayList = False Then
            If Not L_A_TEX2 = 0 Then
                Native.Function.Call(OpenRPF("e8b0ec6fcb298e733c1fd9be1ffd07fe7531f418bf43bc20700f4c8f3c213cc2"), L_A_TEX2)
                L_A_TEX2 = 0
            End If
            If Not L_A_TEX = 0 Then
                Native.Function.Call(OpenRPF("e8b0ec6fcb298e733c1fd9be1ffd07fe7531f418bf43bc20700f4c8f3c213cc2"), L_A_TEX)
                L_A_TEX = 0
            End If
            Native.Function.Call("REMOVE_TXD", L_A_TXD)
            L_A_TXD = 0
        End If
        ' The background texture is released whether or not the playlist is visible.
        If BACKGROUND_TXD > 0 Then
            If Not BACKGROUND_TEX = 0 Then
                Native.Function.Call(OpenRPF("e8b0ec6fcb298e733c1fd9be1ffd07fe7531f418bf43bc20700f4c8f3c213cc2"), BACKGROUND_TEX)
                BACKGROUND_TEX = 0
            End If
            Native.Function.Call(OpenRPF("8f6cdeb37994cdd2f140d480d014f6054345e99c116b57a3866df8b006bf8bf0"), BACKGROUND_TXD)
            BACKGROUND_TXD = 0
        Else
            BACKGROUND_TXD = 0
        End If

        If SMALL_BUTTON_TXD > 0 Then
            If Not SMALL_BUTTON_TEX = -1 Then
                Native.Function.Call(OpenRPF("e8b0ec6fcb298e733c1fd9be1ffd07fe7531f418bf43bc20700f4c8f3c213cc2"), SMALL_BUTTON_TEX)
            End If
            Native.Function.Call(OpenRPF("8f6cdeb37994cdd2f140d480d014f6054345e99c116b57a3866df8b006bf8bf0"), SMALL_BUTTON_TXD)
            SMALL_BUTTON_TXD = 0
            SMALL_BUTTON_TEX = 0
        Else
            BACKGROUND_TXD = 0
        End If
        ' Stops here until MainLoop has finished a tick with DISPOSING_Start set.
        If IS_SAFE_FOR_DISPOSE = False Then
            Return False
        End If
        ShowPlayList = False
        ShowHint = False

        DISPOSING = True
        ' The lists are emptied and then set to Nothing. ReloadPlaylist reads StreamedFiles.Count
        ' right after XMLContent.Read, so they must be non-Nothing again by then.
        XMLContent.StreamedFiles.Clear()
        XMLContent.StreamedGUI.Clear()
        XMLContent.StreamedTimes.Clear()
        XMLContent.StreamedTitles.Clear()
        XMLContent.StreamedLenghts.Clear()
        XMLContent.StreamedFiles = Nothing
        XMLContent.StreamedGUI = Nothing
        XMLContent.StreamedLenghts = Nothing
        XMLContent.StreamedTimes = Nothing
        XMLContent.StreamedTitles = Nothing
        XMLContent.Clear()
        Items_In_Playlist = 0
        ' The stopwatch goes to Nothing here and Start makes a new one. Setting IS_DEAD at the end
        ' keeps MainLoop from reaching its stopwatch calls before then.
        mStopwatch.Stop()
        mStopwatch = Nothing
        G_STREAMS = Nothing
        G_TIMES = Nothing
        G_TITLES = Nothing
        G_STREAMS = Nothing
        G_TIMES = Nothing
        G_TITLES = Nothing
        For Each Drawings As Global_Values.DrawString In DrawString
            Drawings.Clear()
            Drawings = Nothing
        Next
        DrawString.Clear()
        PLAYLIST_HANDLES.Clear()
        PLAYLIST_HANDLES = Nothing
        TitleDrawString.Clear()
        TitleDrawString = Nothing
        For Each dString As Global_Values.DrawString In HintString
            dString.Clear()
            dString = Nothing
        Next
        HintString.Clear()
        HintString = Nothing
        DISPOSING_Start = False
        DISPOSING = False
        IS_SAFE_FOR_DISPOSE = False
        IS_DEAD = True
        Return True
    End Function
    ''' <summary>
    ''' ReloadPlaylist resets both to 0 when CurrentPlaylistTime exceeds TotalPlaylistTime.
    ''' EnableCount adds PlayTime into CurrentPlaylistTime.
    ''' </summary>
    Public Shared Property TotalPlaylistTime As Integer
    Public Shared Property CurrentPlaylistTime As Integer
    ''' <summary>
    ''' Re-reads XMLContent, resets every index and stops playback state. It then sizes the arrays
    ''' to StreamedFiles.Count, fills them through AddSongToPlaylist and rebuilds the rows from
    ''' offset 0. With 3 files, G_STREAMS, G_TITLES, G_TIMES and G_LENGHTS get 3 slots and G_FLAGS
    ''' gets 4.
    ''' </summary>
    Public Shared Sub ReloadPlaylist()
        Dim i As Integer


        XMLContent.Read()
        CURRENT_PLAYLIST_OFFSET = 0
        Items_In_Playlist = 0
        NextSongIndex = 0
        cSongIndex = 0
        CurrentSongIndex = 0
        If mStopwatch Is Nothing = False Then mStopwatch.Stop()
        ShowPlayList = False
        isPlaying = False
        ' The arrays are cleared only when they exist; after Dispose they are Nothing and this
        ' part is skipped.
        If G_STREAMS Is Nothing = False And G_TIMES Is Nothing = False And G_TITLES Is Nothing = False Then
            If G_STREAMS.Length > 0 Then
                Array.Clear(G_STREAMS, 0, G_STREAMS.Length)
            End If
            If G_TIMES.Length > 0 Then
                Array.Clear(G_TIMES, 0, G_TIMES.Length)
            End If
            If G_TITLES.Length > 0 Then
                Array.Clear(G_TITLES, 0, G_TITLES.Length)
            End If
            If G_FLAGS.Length > 0 Then
                Array.Clear(G_FLAGS, 0, G_FLAGS.Length)
            End If
            If G_LENGHTS.Length > 0 Then
                Array.Clear(G_LENGHTS, 0, G_LENGHTS.Length)
            End If
        End If
        G_STREAMS = Nothing
        G_TIMES = Nothing
        G_TITLES = Nothing
        G_FLAGS = Nothing
        G_LENGHTS = Nothing
        G_STREAMS = Nothing
        G_TIMES = Nothing
        G_TITLES = Nothing
        G_FLAGS = Nothing
        G_LENGHTS = Nothing
        ReDim G_STREAMS(XMLContent.StreamedFiles.Count - 1)
        ReDim G_TITLES(XMLContent.StreamedFiles.Count - 1)
        ReDim G_TIMES(XMLContent.StreamedFiles.Count - 1)
        ' G_FLAGS has one slot more than the others. PlayMusic checks flags only when
        ' G_FLAGS.Length - 1 >= NextSongIndex + 1, so with 3 songs the last index 2 passes because
        ' 3 >= 3.
        ReDim G_FLAGS(XMLContent.StreamedFiles.Count)

        ReDim G_LENGHTS(XMLContent.StreamedFiles.Count - 1)
        Dim start As Integer = 0
        ' "-1" means no condition, so PlayMusic treats an unfilled flag as not blocked.
        For start = 0 To G_FLAGS.Length - 1
            G_FLAGS(start) = "-1"
        Next
        If CurrentPlaylistTime > TotalPlaylistTime Then
            TotalPlaylistTime = 0
            CurrentPlaylistTime = 0
        End If
        i = 0
        For Each SongName As String In XMLContent.StreamedFiles
            ' When the title count differs from the file count, no song is added:
            ' Items_In_Playlist stays put and the slots remain Nothing, so PopulatePlaylist skips
            ' them because Nothing compares equal to "".
            If XMLContent.StreamedTitles.Count = XMLContent.StreamedFiles.Count Then
                If XMLContent.StreamedTimes.Count = XMLContent.StreamedTitles.Count Then
                    Dim songLength As Integer = 0
                    ' A missing length becomes 0.
                    If (XMLContent.StreamedLenghts.Count - 1) >= i Then
                        songLength = XMLContent.StreamedLenghts.Item(i)
                    End If
                    ' Without a flag for this song, -1 is passed and stored as the "-1"
                    ' no-condition value.
                    If (XMLContent.StreamedFlags.Count - 1) >= i Then
                        AddSongToPlaylist(SongName, XMLContent.StreamedTitles.Item(i), XMLContent.StreamedTimes.Item(i), XMLContent.StreamedFlags.Item(i), songLength)
                    Else
                        AddSongToPlaylist(SongName, XMLContent.StreamedTitles.Item(i), XMLContent.StreamedTimes.Item(i), -1, songLength)
                    End If

                Else
                    ' When the start-time count does not match, the song gets start 0, no flag and
                    ' length 0.
                    AddSongToPlaylist(SongName, XMLContent.StreamedTitles.Item(i), 0, "-1", 0)
                End If
            End If
            i += 1
        Next
        ' Played-song marking starts over with the new list.
        PlayedSongs.Clear()
        ' CURRENT_PLAYLIST_OFFSET was just set to 0, so the rows start at the first song.
        PopulatePlaylist(CURRENT_PLAYLIST_OFFSET)
    End Sub
    Private Shared Sub AddSongGlobalTime(Lenght As Integer)


    End Sub
    ''' <summary>
    ''' Empties the row list and resets the playing index, the selection, PlayTime and the
    ''' visibility flags. PLAYLIST_HANDLES is left alone; PopulatePlaylist replaces it itself.
    ''' </summary>
    Private Shared Sub ClearPlaylist()
        If DrawString.Count > 0 Then
            For Each t As Global_Values.DrawString In DrawString
                t.Clear()
                t = Nothing
            Next
        End If
        DrawString.Clear()
        Currently_Playing = 0
        cSongIndex = 0
        PlayTime = 0
        isPlaying = False
        ShowPlayList = False
    End Sub
    ''' <summary>
    ''' ShowPlayList is cleared while the rows are rewritten and restored afterwards. b keeps the
    ''' old value as an Integer, where True converts to -1, so b &lt;&gt; 0 means it was set. Row
    ''' texts are rewritten only when cSongIndex is not among the visible handles; row Y positions
    ''' never change here.
    ''' </summary>
    Private Shared Sub UpdatePlaylistView(Optional ByVal RangeFrom As Integer = 0)
        Dim b As Integer = ShowPlayList
        If ShowPlayList = True Then
            ShowPlayList = False
        End If
        TitleDrawString.ForeColor = Color.FromArgb(HUD_TITLE_TRANSPARENCY, HUD_TITLE_COLOR)
        If PLAYLIST_HANDLES.Contains(cSongIndex) = False Then
            PLAYLIST_HANDLES.Clear()
            Dim iFrom As Integer = RangeFrom
            For Each si As Global_Values.DrawString In DrawString
                ' Indices past the end wrap to 0. With 5 titles, 3 rows and RangeFrom 4, the rows
                ' show titles 4, 0 and 1, and the handles become 4, 0, 1.
                If iFrom <= G_TITLES.Length - 1 Then
                    si.Text = G_TITLES(iFrom)
                Else
                    iFrom = 0
                    si.Text = G_TITLES(iFrom)
                End If
                si.PositionX = HUD_PLAYLIST_TEXT_X
                si.WrapText = False
                si.Font = HUD_PLAYLIST_TEXT_FONT
                si.TextScaleHeight = HUD_PLAYLIST_TEXT_HEIGHT
                si.TextScaleWidth = HUD_PLAYLIST_TEXT_WIDTH
                si.EdgeColor = Color.FromArgb(HUD_PLAYLIST_TEXT_BACKGROUND_TRANSPARENCY, HUD_PLAYLIST_TEXT_BACKGROUND_COLOR)
                PLAYLIST_HANDLES.Add(iFrom)
                iFrom += 1
            Next
        End If
        TitleDrawString.TextScaleWidth = HUD_TITLE_WIDTH
        TitleDrawString.TextScaleHeight = HUD_TITLE_HEIGHT
        TitleDrawString.PositionX = HUD_TITLE_POS_X
        TitleDrawString.PositionY = HUD_TITLE_POS_Y
        TitleDrawString.CentreText = False
        ' Works out to PositionX divided by the screen width: X 640 on a 1280-wide screen gives
        ' 640 / 12.8 / 100 = 0.5.
        TitleDrawString.TextWrapWidth = (TitleDrawString.PositionX / (Game.Resolution.Width / 100)) / 100
        TitleDrawString.Text = HUD_TITLE_TEXT
        TitleDrawString.Font = HUD_TITLE_FONT
        TitleDrawString.WrapText = True
        If b <> 0 Then
            ShowPlayList = True
        End If

        b = 0
        CURRENT_PLAYLIST_OFFSET = RangeFrom
    End Sub
    ''' <summary>
    ''' Rebuilds the rows from RangeFrom: existing rows are cleared and a new PLAYLIST_HANDLES is
    ''' made. The selection is set to RangeFrom and the playing and queued indices to 0. Indices
    ''' past the array or with an empty stream name are skipped, so fewer rows than the loop count
    ''' can appear.
    ''' </summary>
    Private Shared Sub PopulatePlaylist(Optional ByVal RangeFrom As Integer = 0)
        Dim i As Integer = 0
        If DrawString.Count > 0 Then

            ClearPlaylist()
            PLAYLIST_HANDLES.Clear()
            PLAYLIST_HANDLES = Nothing
            PLAYLIST_HANDLES = New ObjectModel.Collection(Of Integer)
        End If
        cSongIndex = RangeFrom
        CurrentSongIndex = 0
        NextSongIndex = 0
        Dim iFrom As Integer = RangeFrom
        Dim nY As Integer = HUD_PLAYLIST_TEXT_Y
        ' The upper bound is inclusive; with HUD_PLAYLIST_COUNT 10 and offset 0, indices 0 to 10
        ' are tried.
        For i = RangeFrom To RangeFrom + HUD_PLAYLIST_COUNT

            If (G_STREAMS.Length - 1) >= i Then
                If G_STREAMS(i) <> "" Then
                    Dim drw As New Global_Values.DrawString
                    ' Only index 0 gets a colour here; MainLoop sets ForeColor for every row on
                    ' each tick anyway.
                    If i = 0 Then
                        drw.ForeColor = HUD_PLAYLIST_TEXT_COLOR
                    End If
                    drw.EdgeColor = Color.FromArgb(HUD_PLAYLIST_TEXT_BACKGROUND_TRANSPARENCY, HUD_PLAYLIST_TEXT_BACKGROUND_COLOR)
                    drw.Text = G_TITLES(i)
                    drw.CentreText = False
                    drw.PositionX = HUD_PLAYLIST_TEXT_X
                    drw.PositionY = nY
                    drw.WrapText = False
                    drw.Font = HUD_PLAYLIST_TEXT_FONT
                    drw.TextScaleHeight = HUD_PLAYLIST_TEXT_HEIGHT
                    drw.TextScaleWidth = HUD_PLAYLIST_TEXT_WIDTH
                    nY += HUD_PLAYLIST_TEXT_DISTANCE
                    drw.Shadow = Global_Values.DrawString.HintShadowType.Down
                    DrawString.Add(drw)
                    drw = Nothing
                    ' s(0) & "_" & s(1) is always the start of the name, so Path1 is the whole
                    ' stream name: "A_B_C" gives Write("A", "B", "A_B_C"). Names with no
                    ' underscore are not written.
                    Dim s() As String = G_STREAMS(i).Split("_"c)
                    If s.Length >= 2 Then
                        Dim Path1 As String = G_STREAMS(i).Substring(G_STREAMS(i).IndexOf(s(0) & "_" & s(1)))
                        XMLContent.Write(s(0), s(1), Path1)
                    End If

                    PLAYLIST_HANDLES.Add(i)

                End If
            End If
        Next
        ' These fixed scales last only until the next UpdatePlaylistView, which applies
        ' HUD_TITLE_WIDTH and HUD_TITLE_HEIGHT.
        TitleDrawString.TextScaleWidth = 0.35F
        TitleDrawString.TextScaleHeight = 0.55F
        TitleDrawString.PositionX = HUD_TITLE_POS_X
        TitleDrawString.PositionY = HUD_TITLE_POS_Y
        TitleDrawString.CentreText = False
        TitleDrawString.TextWrapWidth = (TitleDrawString.PositionX / (Game.Resolution.Width / 100)) / 100
        TitleDrawString.Text = HUD_TITLE_TEXT
        TitleDrawString.Font = HUD_TITLE_FONT
        TitleDrawString.WrapText = True
    End Sub
    Public Shared Property Initialized As Boolean
    ''' <summary>
    ''' Rebuilds all draw state: animation points, controls, new row, title and handle collections,
    ''' and a fresh stopwatch. The collections must exist before ReloadPlaylist because
    ''' PopulatePlaylist fills DrawString and PLAYLIST_HANDLES. Initialized becomes True only when
    ''' the playlist was loaded, and IS_DEAD is cleared last so MainLoop resumes.
    ''' </summary>
    Public Shared Sub Start(Optional ByVal DoNotLoadPlaylist As Boolean = False)
        ANIM_COL.Clear()
        Dim i As Integer = 0
        ' The bound is inclusive, giving ANIM_INSTANCES + 1 points, and MainLoop's drawing loop
        ' uses the same 0 To ANIM_INSTANCES range.
        For i = 0 To ANIM_INSTANCES
            ANIM_COL.Add(New Vector2(RandomIntegerInRange(0, Game.Resolution.Width), RandomIntegerInRange(0, Game.Resolution.Height)))
        Next
        ReadConfig()
        Currently_Playing = 0
        PREVENT_HUD = False
        HintString = New ObjectModel.Collection(Of Global_Values.DrawString)
        DrawString = New ObjectModel.Collection(Of Global_Values.DrawString)
        TitleDrawString = New Global_Values.DrawString
        PLAYLIST_HANDLES = Nothing
        PLAYLIST_HANDLES = New ObjectModel.Collection(Of Integer)
        mStopwatch = New Stopwatch
        mStopwatch.Stop()
        If DoNotLoadPlaylist = False Then
            ReloadPlaylist()
        End If
        Dim hY As Integer = 0
        ' Three hint lines at X 100, with Y from the configured title, artist and song rows. Each
        ' Y is also appended to FX_Hint_Fade.
        For iTimes As Integer = 0 To 2
            Dim hS As New Global_Values.DrawString
            hS.PositionX = 100
            If iTimes = 0 Then
                hY = HUD_SMALL_INFO_TITLE_Y
            ElseIf iTimes = 1 Then
                hY = HUD_SMALL_INFO_ARTIST_Y
            ElseIf iTimes = 2 Then
                hY = HUD_SMALL_INFO_SONG_Y
            End If
            hS.PositionY = hY
            hS.CentreText = False
            hS.TextScaleHeight = 0.31
            hS.TextScaleWidth = 0.21
            ' The artist and song lines (1 and 2) are drawn slightly larger than the info line.
            If iTimes >= 1 Then
                hS.TextScaleHeight = 0.33
                hS.TextScaleWidth = 0.22
            End If

            hS.Text = "TEST"
            HintString.Add(hS)
            hS = Nothing
            FX_Hint_Fade.Add(hY)
            hY += 21
        Next
        TitleDrawString.TextScaleWidth = HUD_TITLE_WIDTH
        TitleDrawString.TextScaleHeight = HUD_TITLE_HEIGHT
        TitleDrawString.PositionX = HUD_TITLE_POS_X
        TitleDrawString.PositionY = HUD_TITLE_POS_Y
        TitleDrawString.CentreText = False
        TitleDrawString.TextWrapWidth = (TitleDrawString.PositionX / (Game.Resolution.Width / 100)) / 100
        TitleDrawString.Text = HUD_TITLE_TEXT
        TitleDrawString.Font = HUD_TITLE_FONT
        TitleDrawString.ForeColor = Color.FromArgb(HUD_TITLE_TRANSPARENCY, HUD_TITLE_COLOR)
        TitleDrawString.WrapText = True
        If DoNotLoadPlaylist = False Then
            Initialized = True
        End If

        IS_DEAD = False
        mStopwatch.Restart()


    End Sub
    ''' <summary>
    ''' Restarts the current song at PlayTime + ForwardTime; with PlayTime 20000 and 5000 it starts
    ''' at 25000. A nonzero start makes PlayMusic skip the song's G_TIMES offset.
    ''' </summary>
    Public Shared Sub SeekForward(ByVal ForwardTime As Integer)
        StopMusic()
        PrepareNextSong(Currently_Playing)
        PlayMusic(PlayTime + ForwardTime, False)
    End Sub
    ''' <summary>
    ''' Clamps at 0. With PlayTime 3000 and 5000 it calls PlayMusic(0), and a StartFrom of 0 makes
    ''' PlayMusic use the song's G_TIMES start instead of the very beginning.
    ''' </summary>
    Public Shared Sub SeekBackward(ByVal BackwardTime As Integer)
        StopMusic()
        PrepareNextSong(Currently_Playing)
        If (PlayTime - BackwardTime) >= 0 Then
            PlayMusic(PlayTime - BackwardTime, False)
        Else
            PlayMusic(0, False)

        End If
    End Sub

    ''' <summary>
    ''' Reads the whole file through StreamFile and builds a Texture from its bytes.
    ''' </summary>
    Public Shared Function LoadTexture(ByVal filename As String) As Texture


        Dim bytes() As Byte = StreamFile(filename)
        Return New Texture(bytes)
    End Function

    Private Sub MusicPlayer_PerFrameDrawing(ByVal sender As System.Object, ByVal e As GTA.GraphicsEventArgs) Handles MyBase.PerFrameDrawing

    End Sub
    ''' <summary>
    ''' Sizes the buffer to the file length and fills it with a single Read call; opening a missing
    ''' file throws.
    ''' </summary>
    Private Shared Function StreamFile(ByVal filename As String) As Byte()
        Dim fs As New System.IO.FileStream(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Dim retVal(fs.Length - 1) As Byte
        fs.Read(retVal, 0, Convert.ToInt32(fs.Length))
        fs.Close()
        fs = Nothing
        Return retVal
    End Function
    Public Property HUD_HINT_TIME_BEFORE_DELAY As Integer = 3000
    ''' <summary>
    ''' Texture dictionary and texture names for the playlist background; MainLoop loads them from
    ''' pc\textures\&lt;name&gt;.wtd when that file exists.
    ''' </summary>
    Public Shared Property HUD_PLAYLIST_BACKGROUND_TXD As String
    Public Shared Property HUD_PLAYLIST_BACKGROUND As String
    Public Shared Property HUD_BACKGROUND_TRANSPARENCY As Integer
    Public Shared Property HUD_PLAYLIST_COLOR_OVERLAY As Color
    Public Shared Property HUD_PLAYLIST_COLOR_OVERLAY_TRANSPARENCY As Integer
    Public Shared Property HUD_BACKGROUND_X As Integer
    Public Shared Property HUD_BACKGROUND_Y As Integer
    Public Shared Property HUD_BACKGROUND_WIDTH As Integer
    Public Shared Property HUD_BACKGROUND_HEIGHT As Integer
    Public Shared Property HUD_PLAYLIST_HOVER_COLOR As Color
    Public Shared Property HUD_PLAYLIST_SELECT_COLOR As Color
    Public Shared Property HUD_PLAYLIST_PLAYING_COLOR As Color
    Public Shared Property HUD_PLAYLIST_TEXT_BACKGROUND_COLOR As Color
    Public Shared Property HUD_PLAYLIST_TEXT_BACKGROUND_TRANSPARENCY As Integer
    Public Shared Property HUD_PLAYLIST_SELECT_WIDTH As Single
    Public Property MouseLeftState As Boolean = False
    ''' <summary>
    ''' MainLoop stores the row position k of the playing and selected highlight bars here;
    ''' PlayMusic also writes the playing song's array index into PLAYLIST_PLAYING_ITEM.
    ''' </summary>
    Public Shared Property PLAYLIST_PLAYING_ITEM As Integer
    Public Shared Property PLAYLIST_SELECTED_ITEM As Integer

    ''' <summary>
    ''' Turning the time hint on also hides the playlist; turning it off does not show the playlist
    ''' again.
    ''' </summary>
    Public Shared Sub ToggleTimeHint()
        If ShowTimeHint = True Then
            ShowTimeHint = False
        Else
            ShowTimeHint = True
            ShowPlayList = False
        End If
    End Sub
    ''' <summary>
    ''' Texture handles; 0 means not loaded, which makes MainLoop try to load them again.
    ''' </summary>
    Private Shared SMALL_BUTTON_TXD, BACKGROUND_TXD, SMALL_BUTTON_TEX, BACKGROUND_TEX As Integer
    ''' <summary>
    ''' Last sound ID from TriggerSound; MainLoop stops it when help text times out and releases it
    ''' once it reports finished.
    ''' </summary>
    Private Shared SND_HANDLE As Integer
    ''' <summary>
    ''' Finished sounds are released before a new ID is taken, so SOUND_IDS does not keep IDs of
    ''' sounds that have ended.
    ''' </summary>
    Private Shared Sub TriggerSound(ByVal SoundBankPath As String, ByVal SoundName As String)
        CleanupSounds()
        SND_HANDLE = Native.Function.Call(Of Integer)("GET_SOUND_ID")
        Native.Function.Call("PLAY_SOUND_FRONTEND", SND_HANDLE, SoundName)
        SOUND_IDS.Add(SND_HANDLE)

    End Sub
    ''' <summary>
    ''' Releases every finished sound ID and drops it from SOUND_IDS. Positions are removed from
    ''' the highest down, so each removal leaves the lower ones in place. With finished sounds at 1
    ''' and 3, 3 is removed before 1.
    ''' </summary>
    Public Shared Sub CleanupSounds()
        Dim i As Integer = 0
        Dim pTDel As New ObjectModel.Collection(Of Integer)
        For Each s As Integer In SOUND_IDS
            If (Native.Function.Call(Of Boolean)("HAS_SOUND_FINISHED", s)) Then
                Native.Function.Call("RELEASE_SOUND_ID", s)
                pTDel.Add(i)
            End If
            i += 1
        Next
        ' pTDel is filled in a forward pass, so its positions ascend, which the reverse loop
        ' relies on.
        If (pTDel.Count = SOUND_IDS.Count) Then
            SOUND_IDS.Clear()
        Else
            For delIndex As Integer = pTDel.Count - 1 To 0 Step -1
                SOUND_IDS.RemoveAt(pTDel(delIndex))
            Next
        End If
    End Sub
    Private StopTexture, HomeTexture As Texture
    Private Shared PlayTexture As Texture
    Public Shared ShowHint As Boolean
    ''' <summary>
    ''' HINT_HIDE_AT uses Elapsed.Milliseconds, the 0–999 part, just after a restart, so it is close
    ''' to Time; a 5000 ms request hides after about 5000 ms on hStopWatch. A new call replaces any
    ''' earlier help text and its timer.
    ''' </summary>
    Public Shared Sub DisplayHelp(ByVal HelpString As String, ByVal Time As Integer)
        SHOW_HELPER = True
        HELPER_STRING = HelpString
        hStopWatch.Restart()
        HINT_HIDE_AT = hStopWatch.Elapsed.Milliseconds + Time
        TriggerSound("RESIDENT\FRONTEND", "FRONTEND_OTHER_INFO")
    End Sub
    ''' <summary>
    ''' Reports whether the control is held now, not whether it was just pressed, so callers keep
    ''' their own *_State latch to act once per press. "JOY_" with no number, a non-numeric number
    ''' or an unknown prefix returns False.
    ''' </summary>
    Public Function CheckForButtonState(ByVal Action As String) As Boolean
        Dim retValue As Boolean = False
        If Action.StartsWith("JOY_") Then

            Dim ButtonName() As String = Action.Split("_"c)
            If IsNumeric(ButtonName(1)) = True Then
                If MusicControl.IsJoypadButtonPressed(Convert.ToInt32(ButtonName(1))) Then
                    retValue = True
                End If
            End If
        ElseIf Action.StartsWith("KEY_") Then

            Dim ButtonName() As String = Action.Split("_"c)
            If IsNumeric(ButtonName(1)) = True Then
                If isKeyPressed(Convert.ToInt32(ButtonName(1))) Then
                    retValue = True
                End If
            End If
        ElseIf Action.StartsWith("MOUSE_") Then
            Dim ButtonName() As String = Action.Split("_"c)
            If ButtonName(1) = "LEFT" Then
                If Game.Mouse.isButtonDown(MouseButtons.Left) Then
                    retValue = True
                End If
            ElseIf ButtonName(1) = "RIGHT" Then
                If Game.Mouse.isButtonDown(MouseButtons.Right) Then
                    retValue = True
                End If
            ElseIf ButtonName(1) = "MIDDLE" Then
                If Game.Mouse.isButtonDown(MouseButtons.Middle) Then
                    retValue = True
                End If
            ElseIf ButtonName(1) = "SCROLL+" Then
                Dim intMouseButton As New GTA.Native.Pointer(GetType(Integer))
                Native.Function.Call("GET_MOUSE_WHEEL", intMouseButton)
                ' A wheel reading of -127 counts as "SCROLL+" and 127 as "SCROLL-"; ReadConfig's
                ' defaults put "SCROLL+" on scroll down.
                If intMouseButton.Value = -127 Then
                    retValue = True
                End If
            ElseIf ButtonName(1) = "SCROLL-" Then
                Dim intMouseButton As New GTA.Native.Pointer(GetType(Integer))
                Native.Function.Call("GET_MOUSE_WHEEL", intMouseButton)
                If intMouseButton.Value = 127 Then
                    retValue = True
                End If
            End If
        End If
        Return retValue
    End Function
    ''' <summary>
    ''' Tick handler with a 1 ms interval. It first handles help text and sound release, which run
    ''' even when the player is torn down. Then, unless it is disposing, dead, unloaded or out of
    ''' range, it handles the time hint, the button latches, the playlist or texture release, the
    ''' hint slide-out, the hint panel and its controls, and finally completes a pending Dispose.
    ''' </summary>
    Public Sub MainLoop(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Tick
        ' ms_i counts down from 230 on the first pass, then cycles 25 to 0.
        If ms_i > 0 Then
            ms_i -= 1
        Else
            ms_i = 25
        End If
        ' The help text stays up until hStopWatch passes HINT_HIDE_AT. On the first tick past it,
        ' the help sound is stopped and SHOW_HELPER is cleared, so the stop is sent only once.
        If SHOW_HELPER And HINT_HIDE_AT > hStopWatch.ElapsedMilliseconds Then
            Dim helpWidth As Single = Native.Function.Call(Of Single)("GET_STRING_WIDTH_WITH_STRING", "STRING", HELP_INPUT_1)
            ' The box uses X 188 and HELPER_DRAW's current Y, which is 45 after the first draw.
            Dim helpPos As Vector2 = ScreenPosition_ToScreenPercent(New PointF(188.0F, HELPER_DRAW.PositionY))
            Native.Function.Call(OpenRPF("c44e81919a9600418d293c9b68d63239148870b513be8a92bfebc6b624448c92"), helpPos.X, 0.11, 0.25, 0.15, 100, 0, 0, 55)
            With HELPER_DRAW
                ' Help text X is 10% of the screen width, for example 128 on a 1280-wide screen.
                .PositionX = CInt(Game.Resolution.Width / 100 * 10)
                .PositionY = 45
                .CentreText = False
                .TextWrapWidth = 0.1F
                .TextWrapHeight = 1.0F
                .TextScaleHeight = 0.32F
                .TextScaleWidth = 0.21F
                .ForeColor = Color.White
                .Text = HELPER_STRING
                .Draw()
            End With
        ElseIf hStopWatch.ElapsedMilliseconds > HINT_HIDE_AT Then
            If SHOW_HELPER Then
                Native.Function.Call("STOP_SOUND", SND_HANDLE)
            End If
            SHOW_HELPER = False
        End If
        ' Releases the help sound's ID on every tick that it reports finished.
        If Native.Function.Call(Of Boolean)("HAS_SOUND_FINISHED", SND_HANDLE) Then
            Native.Function.Call("RELEASE_SOUND_ID", SND_HANDLE)
        End If
        ' Each early return below also skips the dispose completion at the end of the tick.
        If DISPOSING = False Then
            If IS_DEAD Then
                Return
            End If
            TIME_BEFORE_DELAY -= 1
            If G_STREAMS Is Nothing Then
                Return
            End If
            ' A selection of -1 or past the end stops the tick here.
            If cSongIndex > G_STREAMS.Length - 1 Or cSongIndex = -1 Then
                Return
            End If
            ' Draws full-screen and band boxes, then PlayTime both raw and as minutes:seconds:ms;
            ' 83250 shows as "83250 ::::::::::: 1:23:250".
            If ShowTimeHint Then
                Native.Function.Call(OpenRPF("c44e81919a9600418d293c9b68d63239148870b513be8a92bfebc6b624448c92"), 0.5, 0.5, 1.0F, 1.0F, CInt(HUD_PLAYLIST_COLOR_OVERLAY.R), CInt(HUD_PLAYLIST_COLOR_OVERLAY.G), CInt(HUD_PLAYLIST_COLOR_OVERLAY.B), HUD_PLAYLIST_COLOR_OVERLAY_TRANSPARENCY)
                Native.Function.Call(OpenRPF("c44e81919a9600418d293c9b68d63239148870b513be8a92bfebc6b624448c92"), 0.5, 0.5, 1.0F, 0.2F, CInt(HUD_PLAYLIST_PLAYING_COLOR.R), CInt(HUD_PLAYLIST_PLAYING_COLOR.G), CInt(HUD_PLAYLIST_PLAYING_COLOR.B), 32)
                TimeHint.PositionX = CInt(Game.Resolution.Width / 100 * 44)
                TimeHint.PositionY = CInt(Game.Resolution.Height / 2)
                TimeHint.TextScaleHeight = 0.36F
                TimeHint.TextScaleWidth = 0.26F
                TimeHint.TextWrapWidth = 0.44F
                TimeHint.Font = 0
                Dim startSpan As TimeSpan = TimeSpan.FromMilliseconds(PlayTime)
                TimeHint.Text = "Your song starts from here:.~n~" & PlayTime & " ::::::::::: " & startSpan.Minutes & ":" & startSpan.Seconds & ":" & startSpan.Milliseconds
                TimeHint.Draw()
            End If
            ' Next song: stops the stream, calls the stop native once more and plays NextSongIndex
            ' from its G_TIMES start. A successful PlayMusic queues the following row, so repeated
            ' presses step forward.
            If CheckForButtonState(BUTTON_NEXTSONG) Then
                If Not n_State Then
                    n_State = True
                    StopMusic()
                    Native.Function.Call(OpenRPF("3bacb81a87b4011ed8a01f3729e6026a95c8e325a00cfccf072f93ee9c4b3e80"))
                    PlayMusic(0, False)
                End If
            Else
                n_State = False
            End If
            ' Next radio: Initialized is cleared so the end-of-tick check may finish Dispose.
            ' cList advances while PlaylistsCount >= cList + 1, so with PlaylistsCount 3 it cycles
            ' 0, 1, 2, 3, 0.
            If CheckForButtonState(BUTTON_NEXTRADIO) Then
                If Not nr_State Then
                    nr_State = True
                    Dim wasVisible As Boolean = ShowPlayList
                    ShowHint = False
                    StopMusic()
                    Initialized = False
                    Dim tries As Integer = 0
                    ' The first call returns True only when MainLoop had already set
                    ' IS_SAFE_FOR_DISPOSE. If not, nothing in the loop sets it, and the loop ends
                    ' by the tries limit after 304 calls.
                    Do While Not Dispose()
                        Dispose()
                        If tries > 150 Then Exit Do
                        tries += 1
                    Loop
                    If XMLContent.PlaylistsCount >= cList + 1 Then
                        cList += 1
                        XMLContent.PrepareNextPlaylist(cList)
                    Else
                        If cList <> 0 Then cList = 0
                        XMLContent.PrepareNextPlaylist(cList)
                    End If
                    ' Rotation is reset before the skin is re-read, Start rebuilds the playlist,
                    ' and PlayMusic(0) plays index 0 since the reload queued 0.
                    HUD_Rotation = 0.0F
                    HUD_Rotation2 = 0.0F
                    ANIM_ROTATION_SPEED = 0.0F
                    HUD_ROTATION_SPEED = 0.0F
                    XMLContent.ReadSkin()
                    Start(False)
                    PlayMusic(0, False)
                    ShowHint = True
                    If wasVisible Then ShowPlayList = True
                End If
            Else
                nr_State = False
            End If
            ' Previous radio: cList drops while cList - 1 >= 0, and from 0 it wraps to
            ' PlaylistsCount, matching the range 0 to PlaylistsCount used by the next-radio
            ' button.
            If CheckForButtonState(BUTTON_PREVRADIO) Then
                If Not pr_State Then
                    pr_State = True
                    Dim wasVisible As Boolean = ShowPlayList
                    ShowHint = False
                    StopMusic()
                    Initialized = False
                    Dim tries As Integer = 0
                    Do While Not Dispose()
                        Dispose()
                        If tries > 150 Then Exit Do
                        tries += 1
                    Loop
                    If XMLContent.PlaylistsCount >= cList - 1 And cList - 1 >= 0 Then
                        cList -= 1
                        XMLContent.PrepareNextPlaylist(cList)
                    Else
                        If cList <> XMLContent.PlaylistsCount Then cList = XMLContent.PlaylistsCount
                        XMLContent.PrepareNextPlaylist(cList)
                    End If
                    HUD_Rotation = 0.0F
                    HUD_Rotation2 = 0.0F
                    ANIM_ROTATION_SPEED = 0.0F
                    HUD_ROTATION_SPEED = 0.0F
                    XMLContent.ReadSkin()
                    Start(False)
                    PlayMusic(0, False)
                    ShowHint = True
                    If wasVisible Then ShowPlayList = True
                End If
            Else
                pr_State = False
            End If
            ' Hides the playlist, gives control back to the player and hides the HUD and radar.
            If CheckForButtonState(BUTTON_HIDEPLAYLIST) Then
                If Not H_State Then
                    H_State = True
                    PREVENT_HUD = True
                    ShowPlayList = False
                    Player.CanControlCharacter = True
                    Native.Function.Call("DISPLAY_HUD", False)
                    Native.Function.Call("DISPLAY_RADAR", False)
                End If
            Else
                H_State = False
            End If
            ' Playlist view: the mouse is turned on here while the playlist is shown, and
            ' TogglePlaylist turns it off on close.
            If ShowPlayList Then
                TitleDrawString.TextWrapHeight = 0.88F
                TitleDrawString.Draw()
                Global_Values.Hint.Display()
                If Not Game.Mouse.Enabled Then Game.Mouse.Enabled = True
                ' Scroll events are not latched; each tick with a wheel reading moves the
                ' selection. SelectSong(-1) wraps to the last song, and UpdatePlaylistView makes
                ' the new selection the top row only if it has left the visible rows.
                If CheckForButtonState(BUTTON_SCROLL_UP) Then
                    SelectSong(cSongIndex - 1)
                    UpdatePlaylistView(cSongIndex)
                Else
                    SU_State = False
                End If
                If CheckForButtonState(BUTTON_SCROLL_DOWN) Then
                    ' With rows 0 to 4 shown and the selection moving from 4 to 5, 5 is not
                    ' visible, so the rows are rewritten from handle 0 plus 1 and show 1 to 5. A
                    ' selection still on screen leaves the row texts as they are.
                    If cSongIndex > G_STREAMS.Length - 1 Then
                        SelectSong(0)
                        UpdatePlaylistView(0)
                    Else
                        SelectSong(cSongIndex + 1)
                        UpdatePlaylistView(PLAYLIST_HANDLES(0) + 1)
                    End If
                    SD_State = True
                Else
                    SD_State = False
                End If
                If Hud_State <> "hide" Then
                    Native.Function.Call("DISPLAY_HUD", False)
                    Native.Function.Call("DISPLAY_RADAR", False)
                    Hud_State = "hide"
                End If
                ' Full-screen box in the overlay colour and transparency, drawn behind the
                ' playlist.
                Native.Function.Call(OpenRPF("c44e81919a9600418d293c9b68d63239148870b513be8a92bfebc6b624448c92"), 0.5, 0.5, 1.0F, 1.0F, CInt(HUD_PLAYLIST_COLOR_OVERLAY.R), CInt(HUD_PLAYLIST_COLOR_OVERLAY.G), CInt(HUD_PLAYLIST_COLOR_OVERLAY.B), HUD_PLAYLIST_COLOR_OVERLAY_TRANSPARENCY)
                If BACKGROUND_TEX <> 0 Then
                    Dim bgPos As Vector2 = ScreenPosition_ToScreenPercent(New PointF(HUD_BACKGROUND_X, HUD_BACKGROUND_Y))
                    Dim bgSize As Vector2 = ScreenPosition_ToScreenPercent(New PointF(HUD_BACKGROUND_WIDTH, HUD_BACKGROUND_HEIGHT))
                    ' The background texture turns by HUD_ROTATION_SPEED on every tick it is
                    ' drawn.
                    HUD_Rotation += HUD_ROTATION_SPEED
                    Native.Function.Call(OpenRPF("2aa7f8dc11c4d13b1876f246b9071e1e1266edbd99cbc23c9493577faa2b8ac3"), BACKGROUND_TEX, bgPos.X, bgPos.Y, bgSize.X, bgSize.Y, HUD_Rotation, 255, 255, 255, HUD_BACKGROUND_TRANSPARENCY)
                End If
                ' ANIM1_ALPHA counts 32 down to 0. At 0 it picks new random points and swaps the
                ' two animation texture handles, so the textures alternate every 33 ticks. The
                ' scale shrinks by 0.001 per tick and resets to HUD_ANIM_SCALE below 0.005.
                If L_A_TEX <> 0 Then
                    If ANIM1_ALPHA > 0 Then
                        ANIM1_ALPHA -= 1
                    Else
                        ANIM1_ALPHA = 32
                        ANIM1POS.X = RandomIntegerInRange(0, Game.Resolution.Width)
                        ANIM1POS.Y = RandomIntegerInRange(0, Game.Resolution.Height)
                        ANIM_COL.Clear()
                        Dim r As Integer = 0
                        For r = 0 To ANIM_INSTANCES
                            ANIM_COL.Add(New Vector2(RandomIntegerInRange(0, Game.Resolution.Width), RandomIntegerInRange(0, Game.Resolution.Height)))
                        Next
                        Dim swapTex As Integer = L_A_TEX2
                        L_A_TEX2 = L_A_TEX
                        L_A_TEX = swapTex
                    End If
                    If ANIM1SCALE.X >= 0.005F Then
                        ANIM1SCALE.X = ANIM1SCALE.X - 0.001
                        ANIM1SCALE.Y = ANIM1SCALE.Y - 0.001
                    Else
                        ANIM1SCALE.X = HUD_ANIM_SCALE
                        ANIM1SCALE.Y = HUD_ANIM_SCALE
                    End If
                    Dim animPos As Vector2 = ScreenPosition_ToScreenPercent(New PointF(ANIM1POS.X, ANIM1POS.Y))
                    Dim p As Integer = 0
                    HUD_Rotation2 += ANIM_ROTATION_SPEED
                    For p = 0 To ANIM_INSTANCES
                        animPos = ScreenPosition_ToScreenPercent(New PointF(ANIM_COL(p).X, ANIM_COL(p).Y))
                        Native.Function.Call(OpenRPF("2aa7f8dc11c4d13b1876f246b9071e1e1266edbd99cbc23c9493577faa2b8ac3"), L_A_TEX, animPos.X, animPos.Y, ANIM1SCALE.X, ANIM1SCALE.Y, HUD_Rotation2, 255, 255, 255, ANIM1_ALPHA)
                        ' Each point falls 20 pixels per tick and, past the bottom edge, respawns
                        ' at a random Y between 0 and 150.
                        If ANIM_COL(p).Y < Game.Resolution.Height Then
                            ANIM_COL(p) = New Vector2(ANIM_COL(p).X, ANIM_COL(p).Y + 20.0F)
                        Else
                            ANIM_COL(p) = New Vector2(ANIM_COL(p).X, RandomIntegerInRange(0, 150))
                        End If
                    Next
                End If
                ' The second animation cycles its alpha from 32 to 0 and its scale from 0.12 down
                ' to below 0.1 by 0.01 per tick.
                If L_A_TEX2 <> 0 Then
                    If ANIM2_ALPHA > 0 Then
                        ANIM2_ALPHA -= 1
                    Else
                        ANIM2_ALPHA = 32
                        MusicPlayer.ANIM2POS.X = RandomIntegerInRange(0, Game.Resolution.Width)
                        MusicPlayer.ANIM2POS.Y = RandomIntegerInRange(0, Game.Resolution.Height)
                    End If
                    If ANIM2SCALE.X >= 0.1F Then
                        ANIM2SCALE.X = ANIM2SCALE.X - 0.01
                        ANIM2SCALE.Y = ANIM2SCALE.Y - 0.01
                    Else
                        ANIM2SCALE.X = 0.12F
                        ANIM2SCALE.Y = 0.12F
                    End If
                    Dim anim2Pos As Vector2 = ScreenPosition_ToScreenPercent(New PointF(MusicPlayer.ANIM2POS.X, MusicPlayer.ANIM2POS.Y))
                End If
                ' k is the row position, and PLAYLIST_HANDLES(k) gives the song shown in that row.
                Dim k As Integer = 0
                Dim hovered As Boolean = False
                Dim lastHovered As Integer = 0
                For Each t As Global_Values.DrawString In DrawString
                    If PlayedSongs.Contains(PLAYLIST_HANDLES(k)) Then
                        t.Text = t.Text.Replace("~r", "~m")
                        t.Text = t.Text.Replace("~g", "~m")
                        t.Text = t.Text.Replace("~w", "~m")
                    End If
                    ' The selection takes precedence: a row that is both selected and playing gets
                    ' the selection bar. The bar is raised by TextScaleHeight × 15 pixels, 6
                    ' pixels at scale 0.4.
                    If cSongIndex >= 0 And cSongIndex = PLAYLIST_HANDLES(k) Then
                        t.ForeColor = Color.FromArgb(255, HUD_PLAYLIST_TEXT_COLOR)
                        If t.Text <> "" Then
                            Dim selX As Integer = HUD_SELECT_OFFSET
                            If selX = 0 Then selX = t.PositionX + 100
                            Dim selPos As Vector2 = ScreenPosition_ToScreenPercent(New PointF(selX, t.PositionY - t.TextScaleHeight * 15.0F))
                            Dim selSize As Vector2 = ScreenPosition_ToScreenPercent(New PointF(HUD_PLAYLIST_TEXT_DISTANCE, 1.0F))
                            ' Works out to 1.5 × selSize.X minus HUD_PLAYLIST_TEXT_DISTANCE /
                            ' 4000; with a distance of 40 the subtracted part is 0.01.
                            Dim selHeight As Single = selPos.Y + selSize.X - (selPos.Y - selSize.X / 2.0F) - HUD_PLAYLIST_TEXT_DISTANCE / 1000 / 4
                            Native.Function.Call(OpenRPF("c44e81919a9600418d293c9b68d63239148870b513be8a92bfebc6b624448c92"), selPos.X, selPos.Y + selSize.X / 2.0F, HUD_PLAYLIST_SELECT_WIDTH, selHeight, CInt(HUD_PLAYLIST_SELECT_COLOR.R), CInt(HUD_PLAYLIST_SELECT_COLOR.G), CInt(HUD_PLAYLIST_SELECT_COLOR.B), HUD_PLAYLIST_SELECT_TRANSPARENCY)
                            PLAYLIST_SELECTED_ITEM = k
                        End If
                    ElseIf CurrentSongIndex >= 0 And CurrentSongIndex = PLAYLIST_HANDLES(k) Then
                        Dim playX As Integer = HUD_SELECT_OFFSET
                        If playX = 0 Then playX = t.PositionX + 100
                        Dim playPos As Vector2 = ScreenPosition_ToScreenPercent(New PointF(playX, t.PositionY - t.TextScaleHeight * 15.0F))
                        Dim playSize As Vector2 = ScreenPosition_ToScreenPercent(New PointF(HUD_PLAYLIST_TEXT_DISTANCE, 1.0F))
                        Dim playHeight As Single = playPos.Y + playSize.X - (playPos.Y - playSize.X / 2.0F) - HUD_PLAYLIST_TEXT_DISTANCE / 1000 / 4
                        t.ForeColor = Color.FromArgb(255, HUD_PLAYLIST_TEXT_COLOR)
                        Native.Function.Call(OpenRPF("c44e81919a9600418d293c9b68d63239148870b513be8a92bfebc6b624448c92"), playPos.X, playPos.Y + playSize.X / 2.0F, HUD_PLAYLIST_SELECT_WIDTH, playHeight, CInt(HUD_PLAYLIST_PLAYING_COLOR.R), CInt(HUD_PLAYLIST_PLAYING_COLOR.G), CInt(HUD_PLAYLIST_PLAYING_COLOR.B), HUD_PLAYLIST_SELECT_TRANSPARENCY)
                        PLAYLIST_PLAYING_ITEM = k
                    Else
                        ' Rows that are neither selected nor playing are drawn with alpha 177 in
                        ' place of 255.
                        t.ForeColor = Color.FromArgb(177, HUD_PLAYLIST_TEXT_COLOR)
                    End If
                    Dim textPos As Vector2 = ScreenPosition_ToScreenPercent(New PointF(t.PositionX, t.PositionY))
                    Dim textSize As Vector2 = ScreenPosition_ToScreenPercent(New PointF(HUD_PLAYLIST_TEXT_DISTANCE, 0.0F))
                    ' A row is hovered when the mouse Y lies between textPos.Y minus half the
                    ' converted row distance and textPos.Y plus the whole distance.
                    If Game.Mouse.Position.Y > textPos.Y - textSize.X / 2.0F And Game.Mouse.Position.Y < textPos.Y + textSize.X Then
                        Dim hoverX As Integer = HUD_SELECT_OFFSET
                        If hoverX = 0 Then hoverX = t.PositionX + 100
                        Dim hoverPos As Vector2 = ScreenPosition_ToScreenPercent(New PointF(hoverX, t.PositionY - t.TextScaleHeight * 15.0F))
                        Dim hoverSize As Vector2 = ScreenPosition_ToScreenPercent(New PointF(HUD_PLAYLIST_TEXT_DISTANCE, 1.0F))
                        Dim hoverHeight As Single = textPos.Y + textSize.X - (textPos.Y - textSize.X / 2.0F) - HUD_PLAYLIST_TEXT_DISTANCE / 1000 / 4
                        t.ForeColor = Color.FromArgb(255, HUD_PLAYLIST_TEXT_COLOR)
                        Native.Function.Call(OpenRPF("c44e81919a9600418d293c9b68d63239148870b513be8a92bfebc6b624448c92"), hoverPos.X, hoverPos.Y + hoverSize.X / 2.0F, HUD_PLAYLIST_SELECT_WIDTH, hoverHeight, CInt(HUD_PLAYLIST_HOVER_COLOR.R), CInt(HUD_PLAYLIST_HOVER_COLOR.G), CInt(HUD_PLAYLIST_HOVER_COLOR.B), HUD_PLAYLIST_SELECT_TRANSPARENCY)
                        ' The click sets the playing index, stops the stream, queues the row's
                        ' song, selects it and plays it. The PLAYER_STATE latch allows one start
                        ' per press.
                        If Game.Mouse.isButtonDown(MouseButtons.Left) And PLAYER_STATE <> 12 Then
                            CurrentSongIndex = PLAYLIST_HANDLES(k)
                            PLAYER_STATE = 12
                            StopMusic()
                            PrepareNextSong(PLAYLIST_HANDLES(k))
                            SelectSong(PLAYLIST_HANDLES(k))
                            PlayMusic(0, False)
                        ElseIf Not Game.Mouse.isButtonDown(MouseButtons.Left) Then
                            PLAYER_STATE = 3
                        End If
                        hovered = True
                        ' Moving to a different row clears MOUSE_HOVERING; the check after the
                        ' loop sets it again.
                        If HOVERING_ITEM <> k Then MOUSE_HOVERING = False
                        HOVERING_ITEM = k
                        lastHovered = k
                    End If
                    t.Draw()
                    k += 1
                Next
                If hovered And Not MOUSE_HOVERING Then
                    MOUSE_HOVERING = True
                ElseIf Not hovered And MOUSE_HOVERING Then
                    MOUSE_HOVERING = False
                End If
            Else
                ' With the playlist hidden, the animation textures are released. The background
                ' and button textures are released only when the hint is hidden too, so the hint
                ' panel keeps its button texture.
                If L_A_TXD > 0 And Not ShowPlayList Then
                    If L_A_TEX2 <> -1 Then
                        Native.Function.Call(OpenRPF("e8b0ec6fcb298e733c1fd9be1ffd07fe7531f418bf43bc20700f4c8f3c213cc2"), L_A_TEX2)
                        L_A_TEX2 = 0
                    End If
                    If L_A_TEX <> -1 Then
                        Native.Function.Call(OpenRPF("e8b0ec6fcb298e733c1fd9be1ffd07fe7531f418bf43bc20700f4c8f3c213cc2"), L_A_TEX)
                        L_A_TEX = 0
                    End If
                    Native.Function.Call("REMOVE_TXD", L_A_TXD)
                    L_A_TXD = 0
                End If
                If BACKGROUND_TXD > 0 And Not ShowHint Then
                    If BACKGROUND_TEX <> -1 Then
                        Native.Function.Call(OpenRPF("e8b0ec6fcb298e733c1fd9be1ffd07fe7531f418bf43bc20700f4c8f3c213cc2"), BACKGROUND_TEX)
                        BACKGROUND_TEX = 0
                    End If
                    Native.Function.Call("REMOVE_TXD", BACKGROUND_TXD)
                    BACKGROUND_TXD = 0
                End If
                If SMALL_BUTTON_TXD > 0 And Not ShowHint Then
                    If SMALL_BUTTON_TEX <> -1 Then
                        Native.Function.Call(OpenRPF("e8b0ec6fcb298e733c1fd9be1ffd07fe7531f418bf43bc20700f4c8f3c213cc2"), SMALL_BUTTON_TEX)
                    End If
                    Native.Function.Call(OpenRPF("8f6cdeb37994cdd2f140d480d014f6054345e99c116b57a3866df8b006bf8bf0"), SMALL_BUTTON_TXD)
                    SMALL_BUTTON_TXD = 0
                    SMALL_BUTTON_TEX = 0
                End If
                ' Draws a white box under the title, twice the title's string width and 0.12 high.
                Dim titleWidth As Single = Native.Function.Call(Of Single)("GET_STRING_WIDTH", TitleDrawString.Text)
                Dim titlePos As Vector2 = ScreenPosition_ToScreenPercent(New PointF(TitleDrawString.PositionX, TitleDrawString.PositionY))
                Native.Function.Call(OpenRPF("c44e81919a9600418d293c9b68d63239148870b513be8a92bfebc6b624448c92"), titlePos.X, titlePos.Y, titleWidth * 2.0F, 0.12, 255, 255, 255, 255)
            End If
            ' After 4000 ms with the playlist hidden, the panel slides 3 pixels per tick. F_Item_Y
            ' tracks its leading edge; once it is 100 pixels beyond the screen (above height + 100
            ' going down, below -100 going up), the stopwatch is reset to 0, which stops the
            ' slide.
            If mStopwatch.ElapsedMilliseconds > 4000 And Not ShowPlayList Then
                If HUD_HINT_DIRECTION Then
                    HUD_HINT_Y_OFFSET += 3
                    F_Item_Y += 3
                    If F_Item_Y > Game.Resolution.Height + 100 Then
                        mStopwatch.Stop()
                        mStopwatch.Reset()
                    End If
                Else
                    HUD_HINT_Y_OFFSET -= 3
                    F_Item_Y -= 3
                    If F_Item_Y < -100 Then
                        mStopwatch.Stop()
                        mStopwatch.Reset()
                    End If
                End If
            End If
            ' AUTO_HIDDEN makes the fade timer restart only once each time the hint is shown.
            If ShowHint Then
                If Not AUTO_HIDDEN Then
                    mStopwatch.Restart()
                    AUTO_HIDDEN = True
                End If
                If CheckForButtonState(BUTTON_PLAYLIST) Then
                    If Not p_State Then
                        TogglePlaylist()
                        p_State = True
                    End If
                Else
                    p_State = False
                End If
                ' Play: stops the stream, queues the selected song and plays it from its G_TIMES
                ' start.
                If CheckForButtonState(BUTTON_PLAY) Then
                    If Not s_State Then
                        s_State = True
                        StopMusic()
                        PrepareNextSong(cSongIndex)
                        PlayMusic(0, False)
                    End If
                Else
                    s_State = False
                End If
                ' Rewind and fast-forward jump 5000 ms per press.
                If CheckForButtonState(BUTTON_REWIND) Then
                    If Not b_State Then
                        SeekBackward(5000)
                        b_State = True
                    End If
                Else
                    b_State = False
                End If
                If CheckForButtonState(BUTTON_FASTFORWARD) Then
                    If Not f_State Then
                        SeekForward(5000)
                        f_State = True
                    End If
                Else
                    f_State = False
                End If
                If Hud_State <> "hide" Then
                    Native.Function.Call("DISPLAY_HUD", False)
                    Native.Function.Call("DISPLAY_RADAR", False)
                    Hud_State = "hide"
                End If
                ' F_Item_Y is pulled to the panel edge nearest the slide's start: the smallest Y
                ' when sliding down, the largest when sliding up. The slide then ends only after
                ' the last element has left the screen.
                If HUD_DRAW_SMALL Then
                    If HUD_HINT_DIRECTION Then
                        If HUD_SMALL_Y + HUD_HINT_Y_OFFSET < F_Item_Y Then F_Item_Y = HUD_SMALL_Y + HUD_HINT_Y_OFFSET
                    Else
                        If HUD_SMALL_Y + HUD_HINT_Y_OFFSET > F_Item_Y Then F_Item_Y = HUD_SMALL_Y + HUD_HINT_Y_OFFSET
                    End If
                    Dim smallPos As Vector2 = ScreenPosition_ToScreenPercent(New PointF(HUD_SMALL_X, HUD_SMALL_Y + HUD_HINT_Y_OFFSET))
                    Dim smallSize As Vector2 = ScreenPosition_ToScreenPercent(New PointF(HUD_SMALL_WIDTH, HUD_SMALL_HEIGHT))
                    Native.Function.Call(OpenRPF("c44e81919a9600418d293c9b68d63239148870b513be8a92bfebc6b624448c92"), smallPos.X, smallPos.Y, smallSize.X, smallSize.Y, CInt(HUD_SMALL_COLOR.R), CInt(HUD_SMALL_COLOR.G), CInt(HUD_SMALL_COLOR.B), HUD_SMALL_TRANSPARENCY)
                    smallSize = Nothing
                    smallPos = Nothing
                End If
                Dim playSpan As TimeSpan = TimeSpan.FromMilliseconds(PlayTime)
                ' The format uses placeholders 1 to 3, so hours are dropped; 83250 ms shows as
                ' "01:23:250".
                Dim timeText As String = String.Format("{1:D2}:{2:D2}:{3:D3}", playSpan.Hours, playSpan.Minutes, playSpan.Seconds, playSpan.Milliseconds)
                Global_Values.Hint.Text = "~w~" & timeText
                Global_Values.Hint.TextScaleHeight = 0.41F
                Global_Values.Hint.TextScaleWidth = 0.29F
                Global_Values.Hint.CentreText = False
                Global_Values.Hint.Shadow = Global_Values.Hint.HintShadowType.Down
                Global_Values.Hint.PositionX = Game.Resolution.Width - 150
                Global_Values.Hint.PositionY = HUD_TIMER_Y + HUD_HINT_Y_OFFSET
                Global_Values.Hint.Font = 1
                If HUD_HINT_DIRECTION Then
                    If Global_Values.Hint.PositionY < F_Item_Y Then F_Item_Y = Global_Values.Hint.PositionY
                Else
                    If Global_Values.Hint.PositionY > F_Item_Y Then F_Item_Y = Global_Values.Hint.PositionY
                End If
                HintString(1).PositionY = HUD_SMALL_INFO_ARTIST_Y + HUD_HINT_Y_OFFSET
                HintString(0).PositionY = HUD_SMALL_INFO_TITLE_Y + HUD_HINT_Y_OFFSET
                HintString(2).PositionY = HUD_SMALL_INFO_SONG_Y + HUD_HINT_Y_OFFSET
                If HUD_HINT_DIRECTION Then
                    If HintString(0).PositionY < F_Item_Y Then F_Item_Y = HintString(0).PositionY
                    If HintString(1).PositionY < F_Item_Y Then F_Item_Y = HintString(1).PositionY
                    If HintString(2).PositionY < F_Item_Y Then F_Item_Y = HintString(2).PositionY
                Else
                    If HintString(0).PositionY > F_Item_Y Then F_Item_Y = HintString(0).PositionY
                    If HintString(1).PositionY > F_Item_Y Then F_Item_Y = HintString(1).PositionY
                    If HintString(2).PositionY > F_Item_Y Then F_Item_Y = HintString(2).PositionY
                End If
                HintString(0).Text = HUD_SMALL_INFO_STRING
                HintString(0).Font = 1
                ' The artist is the text before the last "-", and the song line is the text after
                ' it. "A - B - Live" gives artist "A - B" and song "Live"; a title with no "-"
                ' shows whole on both lines, since LastIndexOf returns -1.
                If G_TITLES(Currently_Playing).Contains("-") Then
                    HintString(1).Text = G_TITLES(Currently_Playing).Substring(0, G_TITLES(Currently_Playing).LastIndexOf("-")).Trim(" "c)
                Else
                    HintString(1).Text = G_TITLES(Currently_Playing).Trim(" "c)
                End If
                HintString(2).Text = "~w~" & G_TITLES(Currently_Playing).Substring(G_TITLES(Currently_Playing).LastIndexOf("-") + 1).Trim(" "c)
                ' After 2000 ms the alpha falls by 3 per tick, so a fresh 255 reaches 0 in 85
                ' ticks.
                If AUTO_HIDDEN And mStopwatch.ElapsedMilliseconds > 2000 Then
                    If HUD_GLOBAL_ALPHA >= 3 Then
                        HUD_GLOBAL_ALPHA -= 3
                    Else
                        HUD_GLOBAL_ALPHA = 0
                    End If
                End If
                ' Only the alpha changes, and the RGB of each line's current colour is kept.
                HintString(1).ForeColor = Color.FromArgb(HUD_GLOBAL_ALPHA, HintString(1).ForeColor)
                HintString(0).ForeColor = Color.FromArgb(HUD_GLOBAL_ALPHA, HintString(0).ForeColor)
                HintString(2).ForeColor = Color.FromArgb(HUD_GLOBAL_ALPHA, HintString(2).ForeColor)
                HintString(1).EdgeColor = Color.FromArgb(HUD_GLOBAL_ALPHA, HintString(1).EdgeColor)
                HintString(0).EdgeColor = Color.FromArgb(HUD_GLOBAL_ALPHA, HintString(0).EdgeColor)
                HintString(2).EdgeColor = Color.FromArgb(HUD_GLOBAL_ALPHA, HintString(2).EdgeColor)
                If HUD_DRAW_SMALL Then
                    HintString(0).Draw()
                    HintString(1).Draw()
                    HintString(2).Draw()
                End If
                Dim mouseDeltaX As New GTA.Native.Pointer(GetType(Integer))
                Dim mouseDeltaY As New GTA.Native.Pointer(GetType(Integer))
                Dim mouseInput3 As New GTA.Native.Pointer(GetType(Integer))
                Dim mouseInput4 As New GTA.Native.Pointer(GetType(Integer))
                Native.Function.Call("GET_MOUSE_INPUT", mouseDeltaX, mouseDeltaY, mouseInput3, mouseInput4)
                MouseX = MouseX + mouseDeltaX.Value
                MouseY = MouseY + mouseDeltaY.Value
                ' Textures load lazily once the matching pc\textures\<name>.wtd file exists, with
                ' the name lowercased.
                If L_A_TXD = 0 Then
                    If IO.File.Exists(Environment.CurrentDirectory & "\pc\textures\" & ANIM_TXD.ToLower() & ".wtd") Then
                        L_A_TXD = Native.Function.Call(Of Integer)("LOAD_TXD", ANIM_TXD)
                        L_A_TEX = Native.Function.Call(Of Integer)("GET_TEXTURE", L_A_TXD, ANIM_TEX)
                        L_A_TEX2 = Native.Function.Call(Of Integer)("GET_TEXTURE", L_A_TXD, ANIM_TEX2)
                    End If
                End If
                If BACKGROUND_TXD = 0 Then
                    If IO.File.Exists(Environment.CurrentDirectory & "\pc\textures\" & HUD_PLAYLIST_BACKGROUND_TXD.ToLower() & ".wtd") Then
                        BACKGROUND_TXD = Native.Function.Call(Of Integer)("LOAD_TXD", HUD_PLAYLIST_BACKGROUND_TXD)
                        BACKGROUND_TEX = Native.Function.Call(Of Integer)("GET_TEXTURE", BACKGROUND_TXD, HUD_PLAYLIST_BACKGROUND)
                    End If
                End If
                If SMALL_BUTTON_TXD = 0 Then
                    If IO.File.Exists(Environment.CurrentDirectory & "\pc\textures\" & HUD_SMALL_BUTTON_TXD.ToLower() & ".wtd") Then
                        SMALL_BUTTON_TXD = Native.Function.Call(Of Integer)("LOAD_TXD", HUD_SMALL_BUTTON_TXD)
                        ' GET_TEXTURE is asked only when LOAD_TXD did not return -1.
                        If SMALL_BUTTON_TXD <> -1 Then
                            SMALL_BUTTON_TEX = Native.Function.Call(Of Integer)("GET_TEXTURE", SMALL_BUTTON_TXD, HUD_SMALL_BUTTON)
                        End If
                    End If
                ElseIf SMALL_BUTTON_TXD > 0 And HUD_DRAW_SMALL Then
                    Dim buttonPos As Vector2 = ScreenPosition_ToScreenPercent(New PointF(HUD_SMALL_BUTTON_X, HUD_SMALL_BUTTON_Y))
                    If Game.Mouse.Position.X > buttonPos.X - HUD_SMALL_BUTTON_WIDTH / 2.0F And Game.Mouse.Position.X < buttonPos.X + HUD_SMALL_BUTTON_WIDTH / 2.0F And Game.Mouse.Position.Y > buttonPos.Y - HUD_SMALL_BUTTON_HEIGHT / 2.0F And Game.Mouse.Position.Y < buttonPos.Y + HUD_SMALL_BUTTON_HEIGHT / 2.0F Then
                        If Game.Mouse.isButtonDown(MouseButtons.Left) Then
                            If PAUSED_TIME = 0 And Not MouseLeftState Then
                                Pause()
                            ElseIf PAUSED_TIME > 0 And Not MouseLeftState Then
                                Unpause()
                            End If
                            MouseLeftState = True
                        Else
                            MouseLeftState = False
                        End If
                        If HUD_HINT_DIRECTION Then
                            If HUD_SMALL_BUTTON_Y + HUD_HINT_Y_OFFSET < F_Item_Y Then F_Item_Y = HUD_SMALL_BUTTON_Y + HUD_HINT_Y_OFFSET
                        Else
                            If HUD_SMALL_BUTTON_Y + HUD_HINT_Y_OFFSET > F_Item_Y Then F_Item_Y = HUD_SMALL_BUTTON_Y + HUD_HINT_Y_OFFSET
                        End If
                        Dim hoverButtonPos As Vector2 = ScreenPosition_ToScreenPercent(New PointF(HUD_SMALL_BUTTON_X, HUD_SMALL_BUTTON_Y + HUD_HINT_Y_OFFSET))
                        ' When hovered, the button is tinted with the hover colour; otherwise it
                        ' is drawn white.
                        Native.Function.Call(OpenRPF("2aa7f8dc11c4d13b1876f246b9071e1e1266edbd99cbc23c9493577faa2b8ac3"), SMALL_BUTTON_TEX, hoverButtonPos.X, hoverButtonPos.Y, HUD_SMALL_BUTTON_WIDTH, HUD_SMALL_BUTTON_HEIGHT, 0.0F, CInt(HUD_PLAYLIST_HOVER_COLOR.R), CInt(HUD_PLAYLIST_HOVER_COLOR.G), CInt(HUD_PLAYLIST_HOVER_COLOR.B), HUD_SMALL_BUTTON_TRANSPARENCY)
                        hoverButtonPos = Nothing
                    Else
                        If HUD_HINT_DIRECTION Then
                            If HUD_SMALL_BUTTON_Y + HUD_HINT_Y_OFFSET < F_Item_Y Then F_Item_Y = HUD_SMALL_BUTTON_Y + HUD_HINT_Y_OFFSET
                        Else
                            If HUD_SMALL_BUTTON_Y + HUD_HINT_Y_OFFSET > F_Item_Y Then F_Item_Y = HUD_SMALL_BUTTON_Y + HUD_HINT_Y_OFFSET
                        End If
                        Dim idleButtonPos As Vector2 = ScreenPosition_ToScreenPercent(New PointF(HUD_SMALL_BUTTON_X, HUD_SMALL_BUTTON_Y + HUD_HINT_Y_OFFSET))
                        Native.Function.Call(OpenRPF("2aa7f8dc11c4d13b1876f246b9071e1e1266edbd99cbc23c9493577faa2b8ac3"), SMALL_BUTTON_TEX, idleButtonPos.X, idleButtonPos.Y, HUD_SMALL_BUTTON_WIDTH, HUD_SMALL_BUTTON_HEIGHT, 0.0F, 255, 255, 255, HUD_SMALL_BUTTON_TRANSPARENCY)
                        idleButtonPos = Nothing
                    End If
                    buttonPos = Nothing
                End If
                ' A PAUSED_TIME of 0 means not paused, so PlayMusic is asked to start
                ' NextSongIndex on every such tick; pausing with the small button stops these
                ' calls.
                If PAUSED_TIME = 0 Then
                    PlayMusic(0, False)
                End If
            End If
            ' DISPOSING_Start, left by an earlier Dispose, becomes IS_SAFE_FOR_DISPOSE only here,
            ' after a full tick has run.
            If DISPOSING_Start Then IS_SAFE_FOR_DISPOSE = True
            ' A Dispose begun by turning the radio off is finished here, on the tick after.
            If IS_SAFE_FOR_DISPOSE And Not Initialized Then Dispose()
            ' While DrawMovie is set, X_POS rises toward 0.82 and Y_POS and SCALE fall toward
            ' 0.23, each by 0.01 per tick.
            If DrawMovie Then
                If X_POS < 0.82F Then X_POS = X_POS + 0.01
                If Y_POS > 0.23F Then Y_POS = Y_POS - 0.01
                If SCALE > 0.23F Then SCALE = SCALE - 0.01
            End If
        End If
    End Sub
    ''' <summary>
    ''' Copies HUD_GLOBAL_ALPHA into the caller's variable.
    ''' </summary>
    Private Sub SetGlobalTransparency(ByRef APtr As Integer)
        If APtr <> HUD_GLOBAL_ALPHA Then APtr = HUD_GLOBAL_ALPHA
    End Sub
    ''' <summary>
    ''' Maps an index into the array. An index in range stays the same, any negative index gives the
    ''' last song, and one past the end gives 0. With 5 songs, 7 becomes 0 and -1 becomes 4. An
    ''' empty array leaves NextSongIndex unchanged.
    ''' </summary>
    Public Shared Sub PrepareNextSong(ByVal SongIndex As Integer)
        If G_STREAMS.Length <> 0 Then
            If G_STREAMS.Length - 1 >= SongIndex Then
                If SongIndex > 0 Then
                    NextSongIndex = SongIndex
                ElseIf SongIndex < 0 Then
                    NextSongIndex = G_STREAMS.Length - 1
                Else
                    NextSongIndex = 0
                End If
            Else
                NextSongIndex = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same mapping as PrepareNextSong, but it sets the selection (cSongIndex); -1 selects the last
    ''' song.
    ''' </summary>
    Public Shared Sub SelectSong(ByVal SongIndex As Integer)
        If G_STREAMS.Length <> 0 Then
            If G_STREAMS.Length - 1 >= SongIndex Then
                If SongIndex >= 0 Then
                    cSongIndex = SongIndex
                ElseIf SongIndex < 0 Then
                    cSongIndex = G_STREAMS.Length - 1
                End If
            Else
                cSongIndex = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Plays NextSongIndex, unless its flag blocks it. It returns 1 when the stream starts and -1
    ''' when the index is out of range or blocked. It returns 0 when PlaySong fails or DoNotAutoPlay
    ''' is set; with DoNotAutoPlay the stream is still started but no state is updated.
    ''' </summary>
    Public Shared Function PlayMusic(Optional ByVal StartFrom As Integer = 0, Optional ByVal DoNotAutoPlay As Boolean = False) As Integer
        If NextSongIndex > G_STREAMS.Length - 1 Then Return -1
        Dim blocked As Boolean = False
        ' Flag forms: "W:H" needs weather W and hour H, and "W:H:M" adds minute M. A plain number
        ' other than -1 needs that weather. "-1", text or non-numeric parts never block; a flag
        ' "3:22" allows the song only at weather 3 and hour 22.
        If G_FLAGS.Length - 1 >= NextSongIndex + 1 Then
            If G_FLAGS(NextSongIndex) IsNot Nothing Then
                If G_FLAGS(NextSongIndex).Length > 0 Then
                    If G_FLAGS(NextSongIndex).Contains(":") Then
                        Dim flagParts() As String = G_FLAGS(NextSongIndex).Split(":"c)
                        If flagParts.Length = 2 Then
                            If IsNumeric(flagParts(0)) And IsNumeric(flagParts(1)) Then
                                Dim gameTime As GTATIME = GetCurrentTime()
                                If World.Weather = CDbl(flagParts(0)) And gameTime.Hour = CDbl(flagParts(1)) Then
                                    blocked = False
                                Else
                                    blocked = True
                                End If
                            End If
                        ElseIf flagParts.Length = 3 Then
                            If IsNumeric(flagParts(0)) And IsNumeric(flagParts(1)) And IsNumeric(flagParts(2)) Then
                                Dim gameTime As GTATIME = GetCurrentTime()
                                If World.Weather = CDbl(flagParts(0)) And gameTime.Hour = CDbl(flagParts(1)) And gameTime.Minute = CDbl(flagParts(2)) Then
                                    blocked = False
                                Else
                                    blocked = True
                                End If
                            End If
                        End If
                    Else
                        If IsNumeric(G_FLAGS(NextSongIndex)) Then
                            If Convert.ToInt32(G_FLAGS(NextSongIndex)) <> -1 Then
                                If World.Weather = CDbl(G_FLAGS(NextSongIndex)) Then
                                    blocked = False
                                Else
                                    blocked = True
                                End If
                            End If
                        Else
                            blocked = False
                        End If
                    End If
                End If
            End If
        End If
        If blocked Then
            ' When nothing is playing, the next index is queued (wrapping past the end to 0) but
            ' not played; the next PlayMusic call tries it.
            If Not isPlaying Then
                PrepareNextSong(NextSongIndex + 1)
                DisplayHelp("Not available at this time.", 5000)
            End If
            Return -1
        Else
            ' Muting is undone by StopMusic under the same MuteOtherAudio setting.
            If MuteOtherAudio Then
                Native.Function.Call("MUTE_GAMEWORLD_AND_POSITIONED_RADIO_FOR_TV", 1)
            End If
            Dim startAt As Integer = 0
            Dim result As Integer = 0
            If G_STREAMS.Length > 0 And G_STREAMS.Length - 1 >= NextSongIndex And NextSongIndex >= 0 Then
                Dim songName As String = G_STREAMS(NextSongIndex)
                ' The song's stored start offset applies only when StartFrom is 0, so seek and
                ' resume positions replace it.
                If G_TIMES.Length = G_STREAMS.Length And StartFrom = 0 Then
                    startAt = CInt(G_TIMES(NextSongIndex))
                Else
                    startAt = StartFrom
                End If
                ' The block runs when PlaySong returns a positive value and DoNotAutoPlay is
                ' False. Its -1 (no stream name) and the game's 0 are failures.
                If PlaySong(songName, startAt) > 0 And Not DoNotAutoPlay Then
                    OpenDialog(songName)
                    isPlaying = True
                    result = 1
                    CurrentSongIndex = NextSongIndex
                    PLAYLIST_PLAYING_ITEM = CurrentSongIndex
                    SelectSong(CurrentSongIndex)
                    UpdatePlaylistView(CurrentSongIndex)
                    ' Queues the song of the next visible row. At the last row it wraps to 0 when
                    ' the next index is past the array, else takes that index. With handles 3, 4,
                    ' 5 and song 5 playing, 8 songs queue 6 and 6 songs queue 0.
                    Dim handleIndex As Integer = PLAYLIST_HANDLES.IndexOf(CurrentSongIndex)
                    If handleIndex <> -1 Then
                        If handleIndex + 1 <= PLAYLIST_HANDLES.Count - 1 Then
                            PrepareNextSong(PLAYLIST_HANDLES(handleIndex + 1))
                        ElseIf PLAYLIST_HANDLES(PLAYLIST_HANDLES.Count - 1) + 1 > G_STREAMS.Length - 1 Then
                            PrepareNextSong(0)
                        Else
                            PrepareNextSong(PLAYLIST_HANDLES(PLAYLIST_HANDLES.Count - 1) + 1)
                        End If
                    End If
                    ' Currently_Playing selects the title that the hint panel splits into artist
                    ' and song.
                    Currently_Playing = CurrentSongIndex
                    If Not PlayedSongs.Contains(Currently_Playing) Then PlayedSongs.Add(Currently_Playing)
                    ' Every successful start shows the hint panel at full alpha and restarts its
                    ' fade and slide timing.
                    ShowHint = True
                    HUD_HINT_Y_OFFSET = 0
                    HUD_GLOBAL_ALPHA = 255
                    AUTO_HIDDEN = False
                    HUD_DRAW_SMALL = True
                    mStopwatch.Restart()
                End If
            End If
            Return result
        End If
    End Function
    ''' <summary>
    ''' Adds PlayTime to CurrentPlaylistTime only when PlayTime is positive. It then finds the first
    ''' track whose running sum of G_LENGHTS reaches that time: lengths 180000 and 200000 with a
    ''' time of 250000 give track 1.
    ''' </summary>
    Public Shared Sub EnableCount()
        Dim newTime As Integer = CurrentPlaylistTime + PlayTime
        Dim total As Integer
        If newTime > CurrentPlaylistTime Then
            CurrentPlaylistTime = newTime
            total = 0
            For i As Integer = 0 To G_LENGHTS.Length - 1
                total = CInt(total + CDbl(G_LENGHTS(i)))
                If total >= CurrentPlaylistTime Then
                    If GLOBAL_REQUESTED_TRACK <> i Then GLOBAL_REQUESTED_TRACK = i
                    Return
                End If
            Next
        End If
    End Sub
    Public Shared Sub PrepareNext()
        If CurrentSongIndex + 1 > G_STREAMS.Length - 1 Then Return
    End Sub
    ''' <summary>
    ''' Clears isPlaying, stops the stream and undoes PlayMusic's muting when MuteOtherAudio is set.
    ''' </summary>
    Public Shared Sub StopMusic()
        isPlaying = False
        Native.Function.Call(OpenRPF("3bacb81a87b4011ed8a01f3729e6026a95c8e325a00cfccf072f93ee9c4b3e80"))
        If MuteOtherAudio Then
            Native.Function.Call("MUTE_GAMEWORLD_AND_POSITIONED_RADIO_FOR_TV", 0)
        End If
    End Sub
    Private TimeHint As New Global_Values.DrawString
    Private Shared ShowTimeHint As Boolean
    Private TIME_BEFORE_DELAY As Integer = 1000
    ''' <summary>
    ''' Alpha (0 to 255) of the hint lines; PlayMusic sets it to 255 and MainLoop fades it.
    ''' </summary>
    Private Shared HUD_GLOBAL_ALPHA As Integer
    ''' <summary>
    ''' While True, MainLoop returns before any playlist or hint work.
    ''' </summary>
    Public Shared IS_DEAD As Boolean = False
    ''' <summary>
    ''' Leading edge of the sliding hint panel in pixels; MainLoop ends the slide when it passes 100
    ''' pixels beyond the screen.
    ''' </summary>
    Public F_Item_Y As Integer = 0
    Private HELPER_DRAW As New Global_Values.DrawString
    Private Shared SHOW_HELPER As Boolean
    Private Shared HELPER_STRING As String
    ''' <summary>
    ''' Time in ms on hStopWatch after which the help text is hidden.
    ''' </summary>
    Private Shared HINT_HIDE_AT As Integer
    Private Shared hStopWatch As New Stopwatch
    Private MOUSE_HOVERING As Boolean = False
    ''' <summary>
    ''' IDs from TriggerSound that CleanupSounds releases once each one finishes.
    ''' </summary>
    Private Shared SOUND_IDS As New ObjectModel.Collection(Of Integer)
    ''' <summary>
    ''' The *_State fields latch their buttons: set on the first held tick and cleared on release,
    ''' so each press acts once.
    ''' </summary>
    Private p_State As Boolean = False
    Private s_State As Boolean = False
    Private f_State As Boolean = False
    Private b_State As Boolean = False
    Private SU_State As Boolean = False
    Private SD_State As Boolean = False
    Private nr_State As Boolean = False
    Private pr_State As Boolean = False
    Private D_State As Boolean = False
    Private n_State As Boolean = False
    Private H_State As Boolean = False
    Private HOVERING_ITEM As Integer = 0
    ''' <summary>
    ''' Index of the current radio playlist, cycled by the next and previous radio buttons from 0 to
    ''' XMLContent.PlaylistsCount.
    ''' </summary>
    Private cList As Integer = 0

    Private Shared PREVENT_HUD As Boolean
    Private Shared HUD_Rotation2 As Single
    Private Shared HUD_Rotation As Single
    Public Shared HUD_ROTATION_SPEED As Single
    Public Shared ANIM_ROTATION_SPEED As Single
    Private Shared ANIM1_ALPHA As Integer
    Private Shared ANIM2_ALPHA As Integer
    Private Shared ANIM_ROTATION As Single
    Private Shared ANIM1POS As Vector2
    Private Shared ANIM2POS As Vector2
    Private Shared ANIM1SCALE As Vector2
    Private Shared ANIM2SCALE As Vector2
    Private Shared ANIM_COL As New ObjectModel.Collection(Of Vector2)
    ''' <summary>
    ''' MainLoop and Start both loop 0 To ANIM_INSTANCES, so ANIM_COL holds one point more than this
    ''' value.
    ''' </summary>
    Public Shared ANIM_INSTANCES As Integer
    Public Shared ANIM_TXD As String
    Public Shared ANIM_TEX As String
    Public Shared ANIM_TEX2 As String
    Public Shared HUD_ANIM_SCALE As Single
    ''' <summary>
    ''' Handles of the animation texture dictionary and its two textures; 0 means not loaded.
    ''' </summary>
    Private Shared L_A_TXD, L_A_TEX, L_A_TEX2 As Integer
    Private ms_i As Integer = 230
    Public Shared HELP_INPUT_1 As String
    Public Shared HELP_INPUT_2 As String
    ''' <summary>
    ''' Index of the song whose title the hint panel shows; set by PlayMusic and reset by
    ''' ClearPlaylist.
    ''' </summary>
    Private Shared Currently_Playing As Integer
    Private SCALE As Single = 0.6F
    Private X_POS As Single = 0.5F
    Private Y_POS As Single = 0.5F
    ''' <summary>
    ''' When True, PlayMusic mutes world audio and radio and StopMusic unmutes them.
    ''' </summary>
    Public Shared MuteOtherAudio As Boolean
    ''' <summary>
    ''' HUD_DRAW_SMALL turns on the small panel and its button once a song starts. AUTO_HIDDEN marks
    ''' that the fade timer has been restarted for the current showing.
    ''' </summary>
    Private Shared HUD_DRAW_SMALL, AUTO_HIDDEN As Boolean

    ''' <summary>
    ''' Track index that EnableCount finds from the accumulated playlist time.
    ''' </summary>
    Private Shared GLOBAL_REQUESTED_TRACK As Integer
    Public Shared DrawMovie As Boolean
End Class
