Imports System.Drawing
Imports System.IO
Imports Xunit
Imports GaltaLia.Pigeon

''' <summary>Calls 20 to 24: what Pigeon and XMLContent offer other scripts, called as they would call them.</summary>
<Collection("In process")>
Public Class CallTests
    <Fact>
    Public Sub GlobalValuesFindsEachRegisteredKindByName()
        ' Global_Values is shared by every test in this process, so each test empties it before
        ' registering its own names.
        Global_Values.Clear()
        Global_Values.AddNewChar("niko", 11)
        Global_Values.AddNewChar("niko", 99)
        Global_Values.AddNewVehicle("taxi", 22)
        Global_Values.AddNewObject("crate", 33)
        Global_Values.AddNewCheckPoint("pier", 44)
        ' Kinds 1 to 4 are looked up in the order of the Add calls: character, vehicle, object,
        ' checkpoint. The character name is expected to give 11, so when one name is registered
        ' twice the first registration is the one found.
        Assert.Equal({11, 22, 33, 44}, {Global_Values.FindObjectIndex("niko", 1), Global_Values.FindObjectIndex("taxi", 2), Global_Values.FindObjectIndex("crate", 3), Global_Values.FindObjectIndex("pier", 4)})
        ' Deleting the name is expected to leave no match, although it was registered twice.
        Global_Values.DeleteCharacter("niko")
        Assert.Equal(-1, Global_Values.FindObjectIndex("niko", 1))
        Global_Values.Clear()
        ' Clear empties every kind, not only characters.
        Assert.Equal(-1, Global_Values.FindObjectIndex("taxi", 2))
    End Sub

    <Fact>
    Public Sub FindObjectIndexAnswersMinusOneForOtherTypesNamesAndMismatchedLists()
        Global_Values.Clear()
        Global_Values.AddNewVehicle("taxi", 22)
        Global_Values.AddNewChar("niko", 11)
        ' Kinds 0 and 5 lie outside 1 to 4, kind 1 is the wrong kind for a vehicle, and "Taxi"
        ' differs from the registered name only in case; all four must answer -1.
        Assert.Equal({-1, -1, -1, -1}, {Global_Values.FindObjectIndex("taxi", 0), Global_Values.FindObjectIndex("taxi", 5), Global_Values.FindObjectIndex("taxi", 1), Global_Values.FindObjectIndex("Taxi", 2)})
        ' A name added to AllCharacters alone, with no index beside it, puts the character lists
        ' out of step; the lookup is then expected to answer -1 even for the registered character.
        Global_Values.AllCharacters.Add("roman")
        Assert.Equal(-1, Global_Values.FindObjectIndex("niko", 1))
        ' Clearing again keeps the unmatched entry out of later tests.
        Global_Values.Clear()
    End Sub

    <Fact>
    Public Sub WriteDataAppendsLinesAndReplacesTheText()
        Dim d As String = InProcess.Folder()
        ' False as the second argument appends a line to the file in folder d.
        WriteData("first", False, "log.txt", False, d)
        WriteData("second", False, "log.txt", False, d)
        ' Line endings are normalised before comparing: each LF becomes CRLF, then a CR before
        ' CRLF collapses, so "first" ended by LF or by CRLF both become "first" and CRLF.
        Assert.Equal("first" & vbCrLf & "second" & vbCrLf, File.ReadAllText(Path.Combine(d, "log.txt")).Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
        ' True as the second argument replaces the whole text; with the fourth also True, the line
        ' is expected to begin "only @ " with more text after it.
        WriteData("only", True, "log.txt", True, d)
        Dim Text As String = File.ReadAllText(Path.Combine(d, "log.txt"))
        Assert.StartsWith("only @ ", Text)
        ' One line after trimming shows that the two appended lines are gone.
        Assert.Single(Text.Trim().Split(ChrW(10)))
    End Sub

    <Fact>
    Public Sub GameClockDateAndRandomComeFromTheGame()
        SetCurrentTime(14, 30)
        Dim Now As GTATIME = GetCurrentTime()
        ' Seconds, and below it the year, are expected 0, as Native.Function answers the time and
        ' date natives with hour and minute, day and month only.
        Assert.Equal({14, 30, 0}, {Now.Hour, Now.Minute, Now.Second})
        GTA.World.CurrentDate = New Date(2008, 12, 24)
        Dim Today As GTADATE = GetCurrentDate()
        Assert.Equal({24, 12, 0}, {Today.Day, Today.Month, Today.Year})
        ' Twenty draws, each checked to lie within 5 to 8.
        For i As Integer = 1 To 20
            Assert.InRange(RandomIntegerInRange(5, 8), 5, 8)
        Next
    End Sub

    <Fact>
    Public Sub IniFileWritesAndReadsBackEachTypeAndDeletes()
        Dim Ini As New XMLContent.IniFile(Path.Combine(InProcess.Folder(), "t.ini"))
        Ini.WriteString("A", "name", "parrot")
        Ini.WriteInteger("A", "count", 42)
        Ini.WriteBoolean("B", "on", True)
        Assert.Equal("parrot", Ini.GetString("A", "name", "none"))
        Assert.Equal(42, Ini.GetInteger("A", "count", 0))
        Assert.True(Ini.GetBoolean("B", "on", False))
        ' A missing key or a missing section gives back the default passed in.
        Assert.Equal({"none", 7}, {Ini.GetString("A", "missing", "none"), Ini.GetInteger("C", "count", 7)})
        Assert.True(Ini.GetBoolean("A", "missing", True))
        ' A Nothing value removes only that key; "count" in the same section stays.
        Ini.WriteString("A", "name", Nothing)
        Assert.Equal("gone", Ini.GetString("A", "name", "gone"))
        Assert.Equal(42, Ini.GetInteger("A", "count", 0))
        ' A Nothing key removes section A whole, while section B keeps its value.
        Ini.WriteString("A", Nothing, Nothing)
        Assert.Equal(0, Ini.GetInteger("A", "count", 0))
        Assert.True(Ini.GetBoolean("B", "on", False))
    End Sub

    <Fact>
    Public Sub VideoListReadsVideosTitlesTimesAndFlags()
        ' Two videos; only the first has a numeric time and flags, and the second's time "soon" is
        ' not a number.
        Dim d As String = InProcess.Folder("videos.xml", "<videos><video>intro</video><title>&lt;b&gt;Hello</title><time>1500</time><flags>2</flags>" &
            "<video>outro</video><title>a &lt; b</title><time>soon</time></videos>")
        XMLContent.ReadVideoContent(Path.Combine(d, "videos.xml"))
        Assert.Equal({"INTRO", "OUTRO"}, XMLContent.StreamedVideos)
        ' Entities are decoded, and a tag such as <b> becomes ~b~, while a plain "<" stays as
        ' text.
        Assert.Equal({"~b~Hello", "a < b"}, XMLContent.StreamedMovieTitles)
        ' The non-numeric time and the missing flags add no entries, so each list holds one value.
        Assert.Equal({1500}, XMLContent.StreamedMovieTimes)
        Assert.Equal({"2"}, XMLContent.StreamedMovieFlags)
        ' Reading a file that does not exist leaves the lists as they were.
        XMLContent.ReadVideoContent(Path.Combine(d, "missing.xml"))
        Assert.Equal({"INTRO", "OUTRO"}, XMLContent.StreamedVideos)
    End Sub

    <Fact>
    Public Sub VideoSkinGivesEachTypeAndTheDefaults()
        Dim d As String = InProcess.Folder("skin.xml", "<skin><title>Movies</title><count>12</count><scale>0.5</scale><colour>Red</colour><word>many</word></skin>")
        XMLContent.ReadVideoSkin(Path.Combine(d, "skin.xml"))
        ' Each GetContent fills only the Next field of the type asked for; a call with no type
        ' asks for a string.
        XMLContent.StreamedDynamicContent.GetContent("TITLE")
        XMLContent.StreamedDynamicContent.GetContent("COUNT", XMLContent.StreamedDynamicContent.CTypes.CInt32)
        XMLContent.StreamedDynamicContent.GetContent("SCALE", XMLContent.StreamedDynamicContent.CTypes.CSingle)
        XMLContent.StreamedDynamicContent.GetContent("COLOUR", XMLContent.StreamedDynamicContent.CTypes.CColor)
        ' "many" is not a number, so NextInt32 is expected to keep 12 from the COUNT call.
        XMLContent.StreamedDynamicContent.GetContent("WORD", XMLContent.StreamedDynamicContent.CTypes.CInt32)
        Assert.Equal("Movies", XMLContent.StreamedDynamicContent.NextString)
        Assert.Equal(12, XMLContent.StreamedDynamicContent.NextInt32)
        Assert.Equal(0.5F, XMLContent.StreamedDynamicContent.NextSingle)
        Assert.Equal(Color.Red, XMLContent.StreamedDynamicContent.NextColor)
        For Each Missing As XMLContent.StreamedDynamicContent.CTypes In [Enum].GetValues(GetType(XMLContent.StreamedDynamicContent.CTypes))
            ' The lower-case key counts as missing, so every type takes the default asserted next.
            XMLContent.StreamedDynamicContent.GetContent("title", Missing)
        Next
        Assert.Equal({"<<EMPTY>>", "0", "0", "Color [AntiqueWhite]"}, {XMLContent.StreamedDynamicContent.NextString, XMLContent.StreamedDynamicContent.NextInt32.ToString(), XMLContent.StreamedDynamicContent.NextSingle.ToString(), XMLContent.StreamedDynamicContent.NextColor.ToString()})
        ' Clear drops the loaded skin, so even TITLE is missing afterwards.
        XMLContent.Clear()
        XMLContent.StreamedDynamicContent.GetContent("TITLE")
        Assert.Equal("<<EMPTY>>", XMLContent.StreamedDynamicContent.NextString)
    End Sub
End Class
