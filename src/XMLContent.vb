' Loads player data from XML and INI files into shared state. PrepareNextPlaylist picks a playlist
' file name from scripts\radio under the current directory. Read then parses that file into
' parallel collections of sound names, titles, times, lengths and flags, and ReadSkin parses the
' matching _skin.xml into HUD settings. ReadVideoContent and ReadVideoSkin do the same for a video
' list and its skin; the latter feeds StreamedDynamicContent, whose GetContent looks values up by
' name and hands them back through shared Next properties. PrepareNextPlaylist sets the name that
' Read and ReadSkin open, so it has to run first when switching playlists. IniFile wraps the
' Windows profile API for INI key/value files.
Imports GaltaLia.MusicPlayer
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Reflection
Imports System.Drawing
Imports System.Xml

Public Class XMLContent
    ''' <summary>
    ''' Each method passes the path in strFilename straight to the ANSI kernel32 profile functions,
    ''' so nothing is cached in this object. Every write is followed by a flush of the system's
    ''' cached copy, so the file on disk reflects it right away.
    ''' </summary>
    Public Class IniFile
        ''' <summary>
        ''' The path used by every call. When it has no directory part, the profile functions look
        ''' for the file in the Windows directory, not the current one.
        ''' </summary>
        Private strFilename As String

        ''' <summary>
        ''' ANSI form: section, key and value text are converted with the system code page on the
        ''' way in and out.
        ''' </summary>
        Private Declare Function GetPrivateProfileString Lib "kernel32.dll" _
        Alias "GetPrivateProfileStringA" ( _
        ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal lpDefault As String, _
        ByVal lpReturnedString As StringBuilder, _
        ByVal nSize As Integer, _
        ByVal lpFileName As String) _
        As Integer

        Private Declare Function WritePrivateProfileString Lib "kernel32.dll" _
        Alias "WritePrivateProfileStringA" ( _
        ByVal lpApplicationName As String, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String, _
        ByVal lpFileName As String) _
        As Integer

        ''' <summary>
        ''' Reads a key as an integer, returning nDefault when the section or key is missing.
        ''' </summary>
        Private Declare Function GetPrivateProfileInt Lib "kernel32.dll" _
        Alias "GetPrivateProfileIntA" ( _
        ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal nDefault As Integer, _
        ByVal lpFileName As String) _
        As Integer

        ''' <summary>
        ''' Binds the same WritePrivateProfileStringA entry point a second time with Integer
        ''' parameters, so Flush can pass 0 for each string pointer.
        ''' </summary>
        Private Declare Function FlushPrivateProfileString Lib "kernel32.dll" _
        Alias "WritePrivateProfileStringA" ( _
        ByVal lpApplicationName As Integer, _
        ByVal lpKeyName As Integer, _
        ByVal lpString As Integer, _
        ByVal lpFileName As String) _
        As Integer

        Public Sub New( _
        ByVal Filename As String)
            strFilename = Filename
            Debug.Print(strFilename)
        End Sub

        ReadOnly Property FileName() As String
            Get
                Return strFilename
            End Get
        End Property

        ''' <summary>
        ''' The buffer holds 256 characters, so a stored value longer than 255 comes back cut to
        ''' 255. When the key is missing, the API copies Default into the buffer, so Default is what
        ''' comes back.
        ''' </summary>
        Public Function GetString( _
            ByVal Section As String, _
            ByVal Key As String, _
            ByVal [Default] As String) _
            As String

            Dim len As Integer
            Dim sb As New StringBuilder(256)

            len = GetPrivateProfileString(Section, Key, _
            [Default], sb, sb.Capacity, strFilename)
            ' Left trims the text to exactly the count the API reported. With a count of 0, the
            ' buffer's own text is returned.
            If len > 0 Then
                Return Microsoft.VisualBasic.Left( _
                    sb.ToString(), len)

            End If
            Return sb.ToString()
        End Function

        Public Function GetInteger( _
            ByVal Section As String, _
            ByVal Key As String, _
            ByVal [Default] As Integer) _
            As Integer

            Return GetPrivateProfileInt(Section, _
                Key, [Default], strFilename)
        End Function

        ''' <summary>
        ''' The default goes in as 1 or 0, and only a stored integer of exactly 1 reads as True, so
        ''' a stored 2 gives False. A missing key gives back Default.
        ''' </summary>
        Public Function GetBoolean( _
            ByVal Section As String, _
            ByVal Key As String, _
            ByVal [Default] As Boolean) _
            As Boolean

            Return (GetPrivateProfileInt(Section, _
                Key, Convert.ToInt32([Default]), strFilename) = 1)
        End Function

        ''' <summary>
        ''' Creates the section and key when they are absent, then flushes.
        ''' </summary>
        Public Sub WriteString( _
            ByVal Section As String, _
            ByVal Key As String, _
            ByVal Value As String)

            WritePrivateProfileString(Section, Key, _
                Value, strFilename)
            Flush()
        End Sub

        ''' <summary>
        ''' Value is turned into its decimal text, so 42 is stored as "42". Flush runs again after
        ''' WriteString's own flush.
        ''' </summary>
        Public Sub WriteInteger( _
            ByVal Section As String, _
            ByVal Key As String, _
            ByVal Value As Integer)

            WriteString(Section, Key, Value)
            Flush()
        End Sub

        ''' <summary>
        ''' True is stored as "1" and False as "0", the exact values GetBoolean reads back as True
        ''' and False.
        ''' </summary>
        Public Sub WriteBoolean( _
            ByVal Section As String, _
            ByVal Key As String, _
            ByVal Value As Boolean)

            WriteString(Section, Key, Convert.ToInt32(Value))
            Flush()
        End Sub

        ''' <summary>
        ''' Calling WritePrivateProfileString with section, key and value all null makes the system
        ''' write its cached copy of the named file to disk.
        ''' </summary>
        Private Sub Flush()
            ' ByVal not allowed in declaration, so 
            ' we have to pass 0 as 
            ' a pointer (ByVal As Integer) 
            FlushPrivateProfileString(0, 0, 0, _
                strFilename)
        End Sub
    End Class
    ''' <summary>
    ''' Parallel lists filled by Read from the current playlist. StreamedFiles and StreamedTitles
    ''' grow one entry per SOUND and TITLE element, while times and lengths only take numeric text.
    ''' The lists can therefore differ in length, and matching them by index relies on the playlist
    ''' file's layout.
    ''' </summary>
    Public Shared StreamedFiles As New System.Collections.ObjectModel.Collection(Of String)
    Public Shared StreamedTitles As New System.Collections.ObjectModel.Collection(Of String)
    Public Shared StreamedFlags As New System.Collections.ObjectModel.Collection(Of String)
    Public Shared StreamedTimes As New System.Collections.ObjectModel.Collection(Of Int32)
    Public Shared StreamedGUI As New System.Collections.ObjectModel.Collection(Of String)
    Public Shared StreamedLenghts As New System.Collections.ObjectModel.Collection(Of Int32)
    ''' <summary>
    ''' Bare file names of the playlists found by PrepareNextPlaylist, in the order
    ''' Directory.GetFiles returned them.
    ''' </summary>
    Public Shared PlaylistNames As New System.Collections.ObjectModel.Collection(Of String)
    ''' <summary>
    ''' File name that Read and ReadSkin open under scripts\radio. It stays "new.xml" until
    ''' PrepareNextPlaylist finds a playlist.
    ''' </summary>
    Public Shared PlayListName As String = "new.xml"

    ''' <summary>
    ''' Index that PrepareNextPlaylist loads on its next automatic step.
    ''' </summary>
    Private Shared sIndex As Integer = 0
    ''' <summary>
    ''' Holds the highest valid index into PlaylistNames, not the count: two playlists give 1, and
    ''' none gives -1.
    ''' </summary>
    Public Shared Property PlaylistsCount As Int32 = 0

    Public Shared Sub Write(ByVal BankName As String, ByVal RPF As String, ByVal AudioFile As String)


    End Sub
    ''' <summary>
    ''' Filled by ReadVideoContent. Like the audio lists, they grow independently, so their lengths
    ''' can differ.
    ''' </summary>
    Public Shared StreamedVideos As New System.Collections.ObjectModel.Collection(Of String)
    Public Shared StreamedMovieTitles As New System.Collections.ObjectModel.Collection(Of String)
    Public Shared StreamedMovieTimes As New System.Collections.ObjectModel.Collection(Of Int32)
    Public Shared StreamedMovieFlags As New System.Collections.ObjectModel.Collection(Of String)
    ''' <summary>
    ''' Set by PrepareNextPlaylist from sIndex; see the note there for how it relates to the
    ''' playlist just loaded.
    ''' </summary>
    Public Shared CURRENT_PLAYLIST As Integer = 0
    ''' <summary>
    ''' Rescans the folder on every call, so added or removed files are picked up. PIndex -1 takes
    ''' the playlist at sIndex and advances: with a, b and c found, calls load a, b, c, then wrap to
    ''' a. A PIndex of 0 or more loads that index without advancing, so PIndex 1 loads b and the
    ''' next automatic call loads b again. Any other negative value reloads sIndex without
    ''' advancing.
    ''' </summary>
    Public Shared Sub PrepareNextPlaylist(Optional ByVal PIndex As Int32 = -1)
        ' Directory.GetFiles throws if scripts\radio doesn't exist under the process's current
        ' directory, so the path moves with the working directory.
        Dim files As String() = IO.Directory.GetFiles(System.Environment.CurrentDirectory & "\scripts\radio")
        ' The old collection is cleared before it is dropped, so any code still holding a
        ' reference to it sees it empty rather than stale.
        If Not PlaylistNames Is Nothing Then
            PlaylistNames.Clear()
            PlaylistNames = Nothing
        End If
        PlaylistNames = New System.Collections.ObjectModel.Collection(Of String)
        If files.Length > 0 Then
            For Each f As String In files
                ' GetFileName strips the directory, so only the bare name is stored and later
                ' joined back onto scripts\radio.
                Dim fileName As String = IO.Path.GetFileName(f)
                ' Skin files share the folder, so any name containing _skin, in any case, is left
                ' out before the .xml test.
                If fileName.ToUpper.Contains("_SKIN") Then
                    Continue For
                End If
                ' This tests Contains, not EndsWith, so a name such as list.xml.bak is also taken
                ' as a playlist.
                If fileName.ToLower.Contains(".xml") Then
                    PlaylistNames.Add(fileName)
                End If
            Next
        End If
        PlaylistsCount = PlaylistNames.Count - 1
        If PIndex >= 0 Then
            ' An index past the end isn't rejected; it falls through to the wrap-around branch
            ' below.
            sIndex = PIndex
        End If
        ' An index past the end loads the first playlist; with none, the name is kept.
        If sIndex <= PlaylistNames.Count - 1 Then
            PlayListName = PlaylistNames(sIndex)
            If (PIndex = -1) Then
                sIndex = sIndex + 1
            End If
        ElseIf PlaylistNames.Count > 0 Then
            PlayListName = PlaylistNames(0)
            If (PIndex = -1) Then
                ' Index 0 was just loaded, so the next automatic step takes index 1.
                sIndex = 1
            End If
        End If
        ' After an automatic step this is one past the index just loaded, so loading
        ' PlaylistNames(0) stores 1. After an explicit PIndex it equals PIndex.
        CURRENT_PLAYLIST = sIndex
    End Sub
    ''' <summary>
    ''' A missing file returns before anything is reset, so the previous video lists stay in place.
    ''' Otherwise the four lists are replaced and filled in file order from the children of the root
    ''' element: VIDEO text uppercased, TITLE text, numeric TIME text and FLAGS text.
    ''' </summary>
    Public Shared Sub ReadVideoContent(ByVal FilePath As String)
        If Not IO.File.Exists(FilePath) Then
            Debug.Print("#FILE DOES NOT EXIST")
            Exit Sub
        End If

        If Not StreamedVideos Is Nothing Then
            StreamedVideos.Clear()
            StreamedVideos = Nothing
        End If
        StreamedVideos = New System.Collections.ObjectModel.Collection(Of String)

        If Not StreamedMovieTitles Is Nothing Then
            StreamedMovieTitles.Clear()
            StreamedMovieTitles = Nothing
        End If
        StreamedMovieTitles = New System.Collections.ObjectModel.Collection(Of String)

        If Not StreamedMovieTimes Is Nothing Then
            StreamedMovieTimes.Clear()
            StreamedMovieTimes = Nothing
        End If
        StreamedMovieTimes = New System.Collections.ObjectModel.Collection(Of Int32)


        If Not StreamedMovieFlags Is Nothing Then
            StreamedMovieFlags.Clear()
            StreamedMovieFlags = Nothing
        End If
        StreamedMovieFlags = New System.Collections.ObjectModel.Collection(Of String)

        ' The resolver is set to Nothing so that a DOCTYPE can't make the reader fetch external
        ' DTDs or entities.
        Dim reader As XmlTextReader = New XmlTextReader(FilePath)
        reader.XmlResolver = Nothing
        reader.Read()
        Dim sName As String = ""
        While reader.Read()
            reader.MoveToElement()
            ' Depth 1 is a child of the root element. Its name, from either the start tag or the
            ' end tag, becomes the current tag. Whitespace between elements has an empty
            ' LocalName, so it leaves the tag unchanged.
            If (reader.Depth = 1) Then
                If Not (reader.LocalName = "") Then
                    sName = reader.LocalName.ToUpper
                End If
            ElseIf (reader.Depth = 2) And Not reader.Value.ToString = "" Then
                If sName = "VIDEO" Then
                    StreamedVideos.Add(reader.Value.ToString.ToUpper)
                    Debug.Print("added video: " & reader.Value.ToString.ToUpper)
                ElseIf sName = "TITLE" Then
                    Dim title As String = reader.Value.ToString()
                    ' Both < and > must be present for either to be replaced. The reader has
                    ' already decoded &lt; and &gt;, so <b>Hi becomes ~b~Hi, while a title holding
                    ' only < is kept as it is.
                    If title.Contains("<") And title.Contains(">") Then
                        title = title.Replace("<", "~")
                        title = title.Replace(">", "~")
                    End If
                    StreamedMovieTitles.Add(title)
                ElseIf sName = "TIME" Then
                    ' IsNumeric accepts text such as 12.5, which is then rounded when converted
                    ' for the Int32 collection. A number beyond the Int32 range passes this test
                    ' but throws when added.
                    If IsNumeric(reader.Value) Then
                        StreamedMovieTimes.Add(reader.Value.ToString)
                    End If
                ElseIf sName = "FLAGS" Then
                    StreamedMovieFlags.Add(reader.Value.ToString)
                End If
            End If
        End While
        reader.Close()
    End Sub
    ''' <summary>
    ''' A missing playlist returns before the reset, keeping the last playlist's lists. The root's
    ''' children drive a small state machine: ROOTBANK starts a name buffer, RPF appends to it,
    ''' SOUND completes it into StreamedFiles, and TITLE, TIME, LENGHT and FLAGS fill their own
    ''' lists. SOUND and TITLE each end a group by clearing the buffer and the duplicate filter held
    ''' in manager.
    ''' </summary>
    Public Shared Sub Read()
        If Not IO.File.Exists(System.Environment.CurrentDirectory & "\scripts\radio\" & PlayListName) Then
            Exit Sub
        End If

        If Not StreamedFiles Is Nothing Then
            StreamedFiles.Clear()
            StreamedFiles = Nothing
        End If
        StreamedFiles = New System.Collections.ObjectModel.Collection(Of String)

        If Not StreamedTitles Is Nothing Then
            StreamedTitles.Clear()
            StreamedTitles = Nothing
        End If
        StreamedTitles = New System.Collections.ObjectModel.Collection(Of String)


        If Not StreamedTimes Is Nothing Then
            StreamedTimes.Clear()
            StreamedTimes = Nothing
        End If
        StreamedTimes = New System.Collections.ObjectModel.Collection(Of Int32)

        If Not StreamedLenghts Is Nothing Then
            StreamedLenghts.Clear()
            StreamedLenghts = Nothing
        End If
        StreamedLenghts = New System.Collections.ObjectModel.Collection(Of Int32)


        If Not StreamedFlags Is Nothing Then
            StreamedFlags.Clear()
            StreamedFlags = Nothing
        End If
        StreamedFlags = New System.Collections.ObjectModel.Collection(Of String)


        If Not StreamedGUI Is Nothing Then
            StreamedGUI.Clear()
            StreamedGUI = Nothing
        End If
        StreamedGUI = New System.Collections.ObjectModel.Collection(Of String)

        ' The XML is read forward only, one node at a time, so each tag's text is handled as soon
        ' as it is reached, and the order of tags in the file sets the grouping.
        Dim reader As XmlTextReader = New XmlTextReader(System.Environment.CurrentDirectory & "\scripts\radio\" & PlayListName)
        reader.XmlResolver = Nothing
        reader.Read()
        Dim Buffer As String = ""
        ' Holds tag:value pairs seen in the current group; SOUND and TITLE clear it.
        Dim manager As New System.Collections.ObjectModel.Collection(Of String)
        StreamedFiles.Clear()
        Dim sName As String = ""
        While reader.Read()
            reader.MoveToElement()

            ' Same depth rule as ReadVideoContent: children of the root set the tag, and the text
            ' inside them is the value.
            If (reader.Depth = 1) Then
                If Not (reader.LocalName = "") Then
                    sName = reader.LocalName.ToUpper
                End If
            ElseIf (reader.Depth = 2) And Not reader.Value.ToString = "" Then
                ' Each value with its tag, seen since the last SOUND or TITLE, is remembered, and a
                ' tag's value already in that set is dropped before dispatch.
                ' After a TITLE, TIME 120 followed by LENGHT 120 stores both.
                If Not manager.Contains(sName & ":" & reader.Value.ToString) Then
                    manager.Add(sName & ":" & reader.Value.ToString)
                    If sName = "ROOTBANK" Then
                        ' ROOTBANK replaces the buffer rather than appending to it, so a second
                        ' bank in one group discards the first. With ROOTBANK radio, RPF music and
                        ' SOUND song1, the stored name is RADIO_MUSIC_SONG1.
                        Buffer = reader.Value.ToString.ToUpper & "_"

                    ElseIf sName = "RPF" Then
                        Buffer = Buffer & reader.Value.ToString.ToUpper & "_"

                    ElseIf sName = "SOUND" Then
                        ' The buffer is emptied after each SOUND, so a second SOUND with no new
                        ' ROOTBANK or RPF is stored bare: song2 gives SONG2.
                        Buffer = Buffer & reader.Value.ToString.ToUpper()
                        StreamedFiles.Add(Buffer)
                        Buffer = ""
                        manager.Clear()

                    ElseIf sName = "TITLE" Then
                        Dim title As String = reader.Value.ToString
                        ' Both markers must appear for either to be swapped, so [*b*]Hi becomes
                        ' ~b~Hi, while a title holding only [* is kept unchanged.
                        If title.Contains("[*") And title.Contains("*]") Then
                            title = title.Replace("[*", "~")
                            title = title.Replace("*]", "~")
                        End If
                        StreamedTitles.Add(title)
                        ' A TITLE also empties the buffer, so a ROOTBANK and RPF given before a
                        ' TITLE are lost, and the SOUND after it is stored without them. For a
                        ' prefix, ROOTBANK and RPF have to come after the TITLE.
                        Buffer = ""
                        manager.Clear()

                    ElseIf sName = "TIME" Then
                        If IsNumeric(reader.Value) Then
                            ' As in ReadVideoContent, numeric text is converted to Int32 when
                            ' added, so 12.5 is rounded and an out-of-range number throws.
                            StreamedTimes.Add(reader.Value.ToString)
                        End If

                    ElseIf sName = "LENGHT" Then
                        ' Length goes through the same test and conversion as TIME.
                        If IsNumeric(reader.Value) Then
                            StreamedLenghts.Add(reader.Value.ToString)
                        End If

                    ElseIf sName = "FLAGS" Then
                        StreamedFlags.Add(reader.Value.ToString)

                    End If


                End If
            End If
        End While
        reader.Close()
    End Sub

    ''' <summary>
    ''' Sets both the name and value lists to Nothing without replacing them. GetContent then prints
    ''' NO CONTENT and returns the default for the requested type until ReadVideoSkin or ReadSkin
    ''' builds new lists.
    ''' </summary>
    Public Shared Sub Clear()
        If Not StreamedDynamicContent.ContentNames Is Nothing Then
            StreamedDynamicContent.ContentNames.Clear()
            StreamedDynamicContent.ContentNames = Nothing
        End If
        If Not StreamedDynamicContent.ContentValues Is Nothing Then
            StreamedDynamicContent.ContentValues.Clear()
            StreamedDynamicContent.ContentValues = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A name list and a value list matched by index, filled by ReadVideoSkin. GetContent writes
    ''' its result into the Next property for the requested type instead of returning it. A caller
    ''' must read that property right after the call, before another lookup overwrites it.
    ''' </summary>
    Public Class StreamedDynamicContent
        Public Shared ContentNames As New System.Collections.ObjectModel.Collection(Of String)
        Public Shared ContentValues As New System.Collections.ObjectModel.Collection(Of String)
        ''' <summary>
        ''' Result slots written by GetContent. Each keeps its last value until a lookup of its own
        ''' type changes it.
        ''' </summary>
        Public Shared Property NextInt32 As Int32 = 0
        Public Shared Property NextString As String = ""
        Public Shared Property NextSingle As Single = 0.0
        Public Shared Property NextColor As Color = Color.AntiqueWhite
        ''' <summary>
        ''' Picks which Next property GetContent fills.
        ''' </summary>
        Public Enum CTypes
            CString = 0
            CInt32 = 1
            CSingle = 2
            CColor = 3
        End Enum
        ''' <summary>
        ''' Names are stored uppercased and Contains is case-sensitive, so CName must be uppercase
        ''' to match. A missing name, or a name list of Nothing, sets the requested slot to its
        ''' default: &lt;&lt;EMPTY&gt;&gt;, 0, 0.0 or AntiqueWhite. Matching by index assumes each
        ''' named element gave exactly one value, in the same order.
        ''' </summary>
        Public Shared Sub GetContent(ByVal CName As String, Optional ByVal ContentType As CTypes = CTypes.CString)
            If ContentNames Is Nothing Then
                Debug.Print("NO CONTENT")
            ElseIf ContentNames.Contains(CName) Then
                ' With more values than names, the lookup assigns nothing and returns. Names are
                ' de-duplicated but values are not, so a skin with COLOR Red, COLOR Blue and SIZE
                ' 3 gives two names and three values, and every lookup leaves the slots as they
                ' were.
                If ContentNames.Count >= ContentValues.Count Then
                    Select Case ContentType
                        Case CTypes.CString
                            NextString = ContentValues(ContentNames.IndexOf(CName))
                        Case CTypes.CInt32
                            ' Non-numeric text leaves NextInt32 unchanged rather than resetting
                            ' it, and CInt rounds a fractional value to a whole number.
                            If IsNumeric(ContentValues(ContentNames.IndexOf(CName))) Then
                                NextInt32 = CInt(ContentValues(ContentNames.IndexOf(CName)))
                            End If
                        Case CTypes.CSingle
                            ' Non-numeric text likewise leaves NextSingle unchanged.
                            If IsNumeric(ContentValues(ContentNames.IndexOf(CName))) Then
                                NextSingle = Convert.ToSingle(ContentValues(ContentNames.IndexOf(CName)))
                            End If
                        Case CTypes.CColor
                            Dim i As Int32 = ContentNames.IndexOf(CName)
                            ' Color.FromName doesn't throw on an unknown name; it gives a color
                            ' that isn't a known color.
                            NextColor = Color.FromName(ContentValues(i))
                    End Select
                End If
                Exit Sub
            End If
            ' Reached when the name is absent or the name list is Nothing.
            If ContentType = CTypes.CString Then
                NextString = "<<EMPTY>>"
            End If
            If ContentType = CTypes.CInt32 Then
                NextInt32 = 0
            End If
            If ContentType = CTypes.CSingle Then
                NextSingle = 0.0
            End If
            If ContentType = CTypes.CColor Then
                NextColor = Color.AntiqueWhite
            End If
        End Sub

    End Class
    ''' <summary>
    ''' The lists are replaced before the file check, so a missing file leaves them empty rather
    ''' than Nothing, and GetContent then gives defaults without printing NO CONTENT. Every child
    ''' element of the root adds its uppercased name once, and every non-empty text inside one adds
    ''' a value, whatever the tag.
    ''' </summary>
    Public Shared Sub ReadVideoSkin(ByVal FilePath As String)
        If Not StreamedDynamicContent.ContentNames Is Nothing Then
            StreamedDynamicContent.ContentNames.Clear()
            StreamedDynamicContent.ContentNames = Nothing
        End If
        If Not StreamedDynamicContent.ContentValues Is Nothing Then
            StreamedDynamicContent.ContentValues.Clear()
            StreamedDynamicContent.ContentValues = Nothing
        End If
        StreamedDynamicContent.ContentNames = New System.Collections.ObjectModel.Collection(Of String)
        StreamedDynamicContent.ContentValues = New System.Collections.ObjectModel.Collection(Of String)
        If Not IO.File.Exists(FilePath) Then
            Exit Sub
        End If

        Dim reader As XmlTextReader = New XmlTextReader(FilePath)
        reader.XmlResolver = Nothing
        reader.Read()
        Dim sName As String = ""
        While reader.Read()
            reader.MoveToElement()
            If (reader.Depth = 1) Then
                If Not (reader.LocalName = "") Then
                    sName = reader.LocalName.ToUpper()

                    ' A repeated element name is kept only once, so IndexOf finds its first
                    ' position.
                    If StreamedDynamicContent.ContentNames.Contains(reader.LocalName.ToUpper) = False Then
                        StreamedDynamicContent.ContentNames.Add(reader.LocalName.ToUpper)
                    End If
                End If
            ElseIf (reader.Depth = 2) Then
                ' Values aren't tied to sName. An element with no text adds a name but no value,
                ' which shifts the pairing of every later name, so with <A></A><B>x</B>, A is
                ' paired with x.
                If Not (reader.Value.ToString = "") Then
                    StreamedDynamicContent.ContentValues.Add(reader.Value.ToString)
                End If
            End If
        End While
        reader.Close()
    End Sub
    ''' <summary>
    ''' Three settings are reset on every call. Every other HUD setting keeps its last value unless
    ''' the skin file sets it, so switching playlists can carry settings over. Each recognised tag's
    ''' text is converted and stored in its HUD setting; unknown tags, and non-numeric text for
    ''' numeric settings, are ignored. Names are recorded in ContentNames, but ContentValues is left
    ''' empty.
    ''' </summary>
    Public Shared Sub ReadSkin()
        HUD_HINT_Y_OFFSET = 0
        HUD_SELECT_OFFSET = 0
        HUD_HINT_DIRECTION = True
        If Not StreamedDynamicContent.ContentNames Is Nothing Then
            StreamedDynamicContent.ContentNames.Clear()
            StreamedDynamicContent.ContentNames = Nothing
        End If
        If Not StreamedDynamicContent.ContentValues Is Nothing Then
            StreamedDynamicContent.ContentValues.Clear()
            StreamedDynamicContent.ContentValues = Nothing
        End If
        StreamedDynamicContent.ContentNames = New System.Collections.ObjectModel.Collection(Of String)
        StreamedDynamicContent.ContentValues = New System.Collections.ObjectModel.Collection(Of String)
        ' Replace is case-sensitive: rock.xml gives rock_skin.xml, while a name ending in .XML is
        ' left unchanged.
        Dim skinName As String = PlayListName.Replace(".xml", "_skin.xml")
        If Not IO.File.Exists(System.Environment.CurrentDirectory & "\scripts\radio\" & skinName) Then
            Exit Sub
        End If
        Debug.Print(skinName & " is skin.")
        Dim reader As XmlTextReader = New XmlTextReader(System.Environment.CurrentDirectory & "\scripts\radio\" & skinName)
        reader.XmlResolver = Nothing
        reader.Read()
        skinName = Nothing
        Dim sName As String = ""
        While reader.Read()
            reader.MoveToElement()
            If (reader.Depth = 1) Then
                If Not (reader.LocalName = "") Then
                    ' sName keeps the last tag seen, so each text node is applied to the element
                    ' that contains it.
                    sName = reader.LocalName.ToUpper()
                    If StreamedDynamicContent.ContentNames.Contains(reader.LocalName.ToUpper) = False Then
                        StreamedDynamicContent.ContentNames.Add(reader.LocalName.ToUpper)
                    End If
                End If
            ElseIf (reader.Depth = 2) Then
                If Not (reader.Value.ToString = "") Then
                    If sName = "ANIM_TXD" Then
                        ANIM_TXD = reader.Value.ToString
                    ElseIf sName = "ANIM_INSTANCES" Then
                        If IsNumeric(reader.Value) Then
                            ' IsNumeric also passes 12.5, which CInt rounds to a whole number,
                            ' with ties going to even.
                            ANIM_INSTANCES = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_ROTATION_SPEED" Then
                        If IsNumeric(reader.Value) Then
                            HUD_ROTATION_SPEED = Convert.ToSingle(reader.Value.ToString)
                        End If
                    ElseIf sName = "ANIM_ROTATION_SPEED" Then
                        If IsNumeric(reader.Value) Then
                            ANIM_ROTATION_SPEED = Convert.ToSingle(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_ENABLE_CAM" Then
                        If IsNumeric(reader.Value) Then
                            ' Any number other than 1, such as 0 or 2, turns the camera setting
                            ' off. Non-numeric text must be exactly True or False, so true is
                            ' ignored and the setting keeps its value.
                            If CInt(reader.Value.ToString) = 1 Then
                                HUD_ENABLE_CAM = True
                            Else
                                HUD_ENABLE_CAM = False
                            End If
                        Else
                            If reader.Value = "True" Then
                                HUD_ENABLE_CAM = True
                            ElseIf reader.Value = "False" Then
                                HUD_ENABLE_CAM = False
                            End If
                        End If
                    ElseIf sName = "GUI_ANIM_SCALE" Then
                        If IsNumeric(reader.Value) Then
                            HUD_ANIM_SCALE = Convert.ToSingle(reader.Value.ToString)
                        End If
                    ElseIf sName = "ANIM_TEXTURE1" Then
                        ANIM_TEX = reader.Value.ToString
                    ElseIf sName = "ANIM_TEXTURE2" Then
                        ANIM_TEX2 = reader.Value.ToString
                    ElseIf sName = "GUI_TIME_Y" Then
                        If IsNumeric(reader.Value) Then
                            ' Positions and sizes given to CInt are rounded to whole numbers.
                            ' Settings read with Convert.ToSingle or CSng keep their fractions.
                            HUD_TIMER_Y = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_HINT_DIRECTION" Then
                        Dim hintres As Boolean = False
                        ' TryParse guards the conversion: True, false or TRUE with surrounding
                        ' spaces are accepted. Any other text keeps the True set at the start.
                        If Boolean.TryParse(reader.Value, hintres) Then
                            HUD_HINT_DIRECTION = Convert.ToBoolean(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_COLOR" Then
                        ' Color tags take a name such as Red, with no check beforehand.
                        HUD_SMALL_COLOR = Color.FromName(reader.Value.ToString)
                    ElseIf sName = "GUI_SMALL_TRANSPARENCY" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_TRANSPARENCY = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_TEXT_OUTLINE_COLOR" Then
                        'not supported yet
                    ElseIf sName = "GUI_TITLE_FONT" Then
                        If IsNumeric(reader.Value) Then
                            HUD_TITLE_FONT = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_TITLE_TEXT" Then
                        Dim str As String = reader.Value.ToString
                        ' Same [* *] marker rule as playlist titles: both must be present for
                        ' either to become ~.
                        If str.Contains("[*") And str.Contains("*]") Then
                            str = str.Replace("[*", "~")
                            str = str.Replace("*]", "~")
                        End If
                        HUD_TITLE_TEXT = str
                    ElseIf sName = "GUI_TITLE_WIDTH" Then
                        If IsNumeric(reader.Value) Then
                            HUD_TITLE_WIDTH = Convert.ToSingle(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_TITLE_HEIGHT" Then
                        If IsNumeric(reader.Value) Then
                            HUD_TITLE_HEIGHT = Convert.ToSingle(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_TITLE_X" Then
                        If IsNumeric(reader.Value) Then
                            HUD_TITLE_POS_X = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_TITLE_Y" Then
                        If IsNumeric(reader.Value) Then
                            HUD_TITLE_POS_Y = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_TITLE_TRANSPARENCY" Then
                        If IsNumeric(reader.Value) Then
                            HUD_TITLE_TRANSPARENCY = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_TITLE_COLOR" Then
                        HUD_TITLE_COLOR = Color.FromName(reader.Value.ToString)
                    ElseIf sName = "GUI_SMALL_WIDTH" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_WIDTH = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_HEIGHT" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_HEIGHT = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_X" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_X = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_Y" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_Y = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_BUTTON" Then
                        HUD_SMALL_BUTTON = reader.Value.ToString
                    ElseIf sName = "GUI_BACKGROUND" Then
                        HUD_PLAYLIST_BACKGROUND = reader.Value.ToString
                    ElseIf sName = "GUI_BACKGROUND_TXD" Then
                        HUD_PLAYLIST_BACKGROUND_TXD = reader.Value.ToString
                    ElseIf sName = "GUI_BACKGROUND_X" Then
                        If IsNumeric(reader.Value) Then
                            HUD_BACKGROUND_X = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_BACKGROUND_Y" Then
                        If IsNumeric(reader.Value) Then
                            HUD_BACKGROUND_Y = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_BACKGROUND_WIDTH" Then
                        If IsNumeric(reader.Value) Then
                            HUD_BACKGROUND_WIDTH = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_BACKGROUND_HEIGHT" Then
                        If IsNumeric(reader.Value) Then
                            HUD_BACKGROUND_HEIGHT = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_BACKGROUND_TRANSPARENCY" Then
                        If IsNumeric(reader.Value) Then
                            HUD_BACKGROUND_TRANSPARENCY = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_PLAYLIST_TEXT_DISTANCE" Then
                        If IsNumeric(reader.Value) Then
                            HUD_PLAYLIST_TEXT_DISTANCE = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_PLAYLIST_TEXT_COLOR" Then
                        HUD_PLAYLIST_TEXT_COLOR = Color.FromName(reader.Value.ToString)
                    ElseIf sName = "GUI_PLAYLIST_SELECT_TRANSPARENCY" Then
                        If IsNumeric(reader.Value) Then
                            HUD_PLAYLIST_SELECT_TRANSPARENCY = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_PLAYLIST_TEXT_WIDTH" Then
                        If IsNumeric(reader.Value) Then
                            ' CSng, like Convert.ToSingle and IsNumeric, parses with the current
                            ' culture's number format.
                            HUD_PLAYLIST_TEXT_WIDTH = CSng(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_PLAYLIST_SELECT_WIDTH" Then
                        If IsNumeric(reader.Value) Then
                            HUD_PLAYLIST_SELECT_WIDTH = CSng(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SELECT_OFFSET" Then
                        If IsNumeric(reader.Value) Then
                            ' The text goes in as it is and is converted to HUD_SELECT_OFFSET's
                            ' own type on assignment. The field was set to 0 above, so a skin
                            ' without this tag leaves it at 0.
                            HUD_SELECT_OFFSET = reader.Value.ToString
                        End If
                    ElseIf sName = "GUI_PLAYLIST_TEXT_X" Then
                        If IsNumeric(reader.Value) Then
                            HUD_PLAYLIST_TEXT_X = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_PLAYLIST_TEXT_Y" Then
                        If IsNumeric(reader.Value) Then
                            HUD_PLAYLIST_TEXT_Y = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_PLAYLIST_TEXT_HEIGHT" Then
                        If IsNumeric(reader.Value) Then
                            HUD_PLAYLIST_TEXT_HEIGHT = CSng(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_PLAYLIST_TEXT_FONT" Then
                        If IsNumeric(reader.Value) Then
                            HUD_PLAYLIST_TEXT_FONT = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_PLAYLIST_SELECTED_COLOR" Then
                        HUD_PLAYLIST_SELECT_COLOR = Color.FromName(reader.Value.ToString)
                    ElseIf sName = "GUI_PLAYLIST_PLAYING_COLOR" Then
                        HUD_PLAYLIST_PLAYING_COLOR = Color.FromName(reader.Value.ToString)
                    ElseIf sName = "GUI_PLAYLIST_HOVER_COLOR" Then
                        HUD_PLAYLIST_HOVER_COLOR = Color.FromName(reader.Value.ToString)
                    ElseIf sName = "GUI_PLAYLIST_COLOR_OVERLAY" Then
                        HUD_PLAYLIST_COLOR_OVERLAY = Color.FromName(reader.Value.ToString)
                    ElseIf sName = "GUI_PLAYLIST_TEXT_BACKGROUND_COLOR" Then
                        HUD_PLAYLIST_TEXT_BACKGROUND_COLOR = Color.FromName(reader.Value.ToString)
                    ElseIf sName = "GUI_PLAYLIST_TEXT_BACKGROUND_TRANSPARENCY" Then
                        If IsNumeric(reader.Value) Then
                            HUD_PLAYLIST_TEXT_BACKGROUND_TRANSPARENCY = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_PLAYLIST_COLOR_OVERLAY_TRANSPARENCY" Then
                        If IsNumeric(reader.Value) Then
                            HUD_PLAYLIST_COLOR_OVERLAY_TRANSPARENCY = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_PLAYLIST_COUNT" Then
                        If IsNumeric(reader.Value) Then
                            HUD_PLAYLIST_COUNT = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_BUTTON_TXD" Then
                        HUD_SMALL_BUTTON_TXD = reader.Value.ToString
                    ElseIf sName = "GUI_SMALL_BUTTON_X" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_BUTTON_X = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_BUTTON_Y" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_BUTTON_Y = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_BUTTON_WIDTH" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_BUTTON_WIDTH = Convert.ToSingle(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_BUTTON_HEIGHT" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_BUTTON_HEIGHT = Convert.ToSingle(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_BUTTON_TRANSPARENCY" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_BUTTON_TRANSPARENCY = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_BUTTON_HOVER_COLOR" Then
                        If IsNumeric(reader.Value) Then
                            ' Unlike the other color tags, this one takes a number that is cast to
                            ' a KnownColor member, not a color name. A name such as Red fails
                            ' IsNumeric and is ignored.
                            HUD_SMALL_BUTTON_HOVER_COLOR = System.Drawing.Color.FromKnownColor(CType(CInt(reader.Value), KnownColor))
                        End If
                    ElseIf sName = "GUI_SMALL_INFO_STRING" Then
                        Dim str As String = reader.Value.ToString
                        ' Same [* *] marker rule as GUI_TITLE_TEXT.
                        If str.Contains("[*") And str.Contains("*]") Then
                            str = str.Replace("[*", "~")
                            str = str.Replace("*]", "~")
                        End If
                        HUD_SMALL_INFO_STRING = str
                    ElseIf sName = "GUI_SMALL_INFO_TITLE_X" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_INFO_TITLE_X = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_INFO_TITLE_Y" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_INFO_TITLE_Y = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_INFO_TEXT_SIZE" Then
                        'not used
                    ElseIf sName = "GUI_SMALL_ARTIST_X" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_INFO_ARTIST_X = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_ARTIST_Y" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_INFO_ARTIST_Y = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_ARTIST_SIZE" Then
                        'not used
                    ElseIf sName = "GUI_SMALL_SONG_X" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_INFO_SONG_X = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_SONG_Y" Then
                        If IsNumeric(reader.Value) Then
                            HUD_SMALL_INFO_SONG_Y = CInt(reader.Value.ToString)
                        End If
                    ElseIf sName = "GUI_SMALL_SONG_SIZE" Then
                        'not used
                    ElseIf sName = "GUI_PLAYLIST_COLOR" Then
                        'not supported yet
                    ElseIf sName = "GUI_PLAYLIST_BACKGROUND" Then
                        'not used
                    ElseIf sName = "GUI_PLAYLIST_TITLE_POSITION" Then
                        'not used
                    ElseIf sName = "GUI_PLAYLIST_TITLE_SIZE" Then
                        'not used
                    ElseIf sName = "GUI_PLAYLIST_LIST_POSITION" Then
                        'not used
                    ElseIf sName = "GUI_PLAYLIST_LIST_ITEM_SIZE" Then
                        'not used
                    ElseIf sName = "GUI_PLAYLIST_LIST_ITEM_DISTANCE_Y" Then
                        'not used
                    ElseIf sName = "GUI_PLAYLIST_ITEM_COUNT" Then
                        'not used
                    End If
                End If
            End If
        End While
        reader.Close()
    End Sub
End Class
