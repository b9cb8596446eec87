' Gathers helper code for a game script built on the GTA scripting API: converting pixel positions
' to screen fractions, appending lines to a text file, wrapping game natives for random numbers,
' time and date, keeping name-to-index lists of entities, drawing on-screen text, reading a joypad
' and reacting to key releases. Hint, DrawString and the Keyboard script get several native
' function names from OpenRPF, whose result is passed to Function.Call as the name. GtaJoypad
' polls the Windows multimedia joystick API on a game timer, updates its pressed flags and axis
' values, raises events and copies the raw button mask into the shared Joy0Buttonz field. The
' Keyboard script reads key settings from MusicPlayer and starts, stops, pauses or hides that
' player depending on the released key.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native

Public Module Pigeon

    ''' <summary>
    ''' Holds a day, month and year; GetCurrentDate fills only Day and Month, so Year stays at its
    ''' initial 0 in the values it returns.
    ''' </summary>
    Public Class GTADATE
        Public Property Day As Int32 = 0
        Public Property Month As Int32 = 0
        Public Property Year As Int32 = 0
    End Class


    ''' <summary>
    ''' Concatenates Chr of each code in order, so {72, 105} gives "Hi" and an empty array gives an
    ''' empty string. Chr raises an ArgumentException for codes outside its accepted range, and this
    ''' function lets that propagate.
    ''' </summary>
    Public Function CharCodesToString(ByVal CharCodes As Integer()) As String

        Dim text As String = ""
        For Each ch As Integer In CharCodes
            text &= Chr(ch)
        Next
        Return text

    End Function

    Private func1 As String = "965cf4cc2e1ae7f7d75dfe605609cd3e3e076fa7fdf951be582b3b2a42a79ae8"

    ' Key characters (placeholder values)
    Private KeyChar1 As Integer = 0
    Private KeyChar2 As Integer = 0
    Private KeyChar3 As Integer = 0
    Private KeyChar4 As Integer = 0
    Private KeyChar5 As Integer = 0
    Private KeyChar6 As Integer = 0

    ''' <summary>
    ''' The six integers are copied into this array once, when the module is initialised; assigning
    ''' KeyChar1 to KeyChar6 afterwards does not change KeyChars, which is the array OpenRPF reads.
    ''' </summary>
    Private KeyChars As Integer() = {KeyChar1, KeyChar2, KeyChar3, KeyChar4, KeyChar5, KeyChar6}

    ''' <summary>
    ''' Maps a pixel position to fractions of the current game resolution: dividing by one hundredth
    ''' of the size and then by 100 is the same as dividing by the size. At 1280 by 720, (640, 360)
    ''' gives 640 / 12.8 / 100 = 0.5 and 360 / 7.2 / 100 = 0.5, and positions beyond the edge give
    ''' values above 1.
    ''' </summary>
    Public Function ScreenPosition_ToScreenPercent(ByVal SPosition As System.Drawing.PointF) As Vector2


        ' Width and Height are integers, but / is floating division in Visual Basic, so a width of
        ' 1366 gives 13.66 rather than 13.
        Dim GameResolutionX As Single = Game.Resolution.Width / 100
        Dim GameResolutionY As Single = Game.Resolution.Height / 100

        Return New Vector2 With {.X = SPosition.X / GameResolutionX / 100, .Y = SPosition.Y / GameResolutionY / 100}


    End Function


    Private pass1 As String = "password for hashes"
    Private pass2 As String = "this is just a pass for rpf strings"
    Private pass3 As String = "not not not not not"

    ''' <summary>
    ''' Builds the key from KeyChars on every call and returns what
    ''' XMLEncoding.ConvertSelectedString produces for the given hex text and that key.
    ''' Hint.Display, DrawString.Draw and the Keyboard script pass the result straight to
    ''' Function.Call as a native name, so the result must be a valid native name for those calls to
    ''' work.
    ''' </summary>
    Public Function OpenRPF(ByVal hash As String) As String
        Dim xEnc As New XMLEncoding(HashingAlgorithm.SHA256)
        Dim key As String = Pigeon.CharCodesToString(KeyChars)
        Return xEnc.ConvertSelectedString(hash, key)
    End Function

    ''' <summary>
    ''' Module-level buffer shared by every WriteData call; WriteData clears it after writing and
    ''' when an exception is caught, so text from one call does not carry into the next.
    ''' </summary>
    Private sb As New System.Text.StringBuilder()
    Private cList As Integer = 0

    ''' <summary>
    ''' Overwritten on every joypad poll by GtaJoypad.HandleJoyPadInput with the raw dwButtons
    ''' bitmask, so it holds the latest sample of whichever GtaJoypad instance polled last.
    ''' </summary>
    Public Joy0Buttonz As Integer = 0

    ''' <summary>
    ''' Print has an empty body, so the Pigeon.Debug.Print calls in the Keyboard script produce no
    ''' output.
    ''' </summary>
    Class Debug
        Public Shared Sub Print(ByVal Message As String)
        End Sub


    End Class
    ''' <summary>
    ''' Rebuilds the target file in memory and rewrites it: the existing content unless ReplaceFile
    ''' is set, then wData, optionally followed by " @ " and the current local date and time. If the
    ''' file holds the line "a" and wData is "b" with AddTime False, the file ends up with "a" and
    ''' "b" on separate lines; with ReplaceFile True it holds only "b". Any exception, such as a
    ''' missing folder, is caught and nothing is written.
    ''' </summary>
    Public Sub WriteData(ByVal wData As String, Optional ReplaceFile As Boolean = False, Optional ByVal wFileName As String = "AllTxtfiles.txt", Optional ByVal AddTime As Boolean = True, Optional ByVal Path As String = "")


        Dim gPath As String = ""
        Dim FoundFile As String
        Dim FileFound As Boolean = False

        ' An empty Path selects the user's Documents folder, found through
        ' Environment.SpecialFolder.Personal.
        If Path <> "" Then
            gPath = Path
        Else
            gPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End If
        Try
            ' wFileName is used as a search pattern, so wildcards can match several files; each
            ' match appends its content and another copy of wData, and everything is then written
            ' to the single path built from gPath and wFileName.
            For Each FoundFile In System.IO.Directory.EnumerateFiles(gPath, wFileName)
                FileFound = True
                ' The reader is closed at the end of each Using block, before the StreamWriter
                ' below opens the same file for overwriting.
                Using sr As New System.IO.StreamReader(FoundFile)
                    If ReplaceFile = True Then
                    Else
                        sb.Append(sr.ReadToEnd())
                    End If
                    If AddTime = True Then
                        sb.AppendLine(wData & " @ " & DateTime.Now)
                    Else
                        sb.AppendLine(wData)
                    End If
                End Using
            Next
            ' No match means the file does not exist yet: only the new line is buffered, and the
            ' StreamWriter creates the file.
            If FileFound = False Then
                If AddTime = True Then
                    sb.AppendLine(wData & " @ " & DateTime.Now)
                Else
                    sb.AppendLine(wData)
                End If
            End If
            ' The StreamWriter overwrites rather than appends, which is why the existing content
            ' was first read into sb.
            Using x As New System.IO.StreamWriter(gPath & "\" & wFileName)
                x.Write(sb.ToString())
                sb.Clear()
            End Using
        Catch e As Exception
            sb.Clear()
        End Try
    End Sub


    ''' <summary>
    ''' Passes the bounds to the GENERATE_RANDOM_INT_IN_RANGE native together with a Pointer that
    ''' the native fills, then converts the pointed value to Integer.
    ''' </summary>
    Public Function RandomIntegerInRange(ByVal rLBound As Integer, ByVal rUBound As Integer) As Integer

        Dim result As New Pointer(GetType(Int32))


        GTA.Native.Function.Call("GENERATE_RANDOM_INT_IN_RANGE", rLBound, rUBound, result)

        Return CInt(result)

    End Function


    Public Class GTATIME
        Public Property Hour As Int32 = 0
        Public Property Minute As Int32 = 0
        Public Property Second As Int32 = 0
    End Class
    ''' <summary>
    ''' Reads hour and minute through two out Pointers filled by GET_TIME_OF_DAY; Second is never
    ''' filled, so it stays 0.
    ''' </summary>
    Public Function GetCurrentTime() As GTATIME

        Dim CurrentTime As New GTATIME
        Dim HOUR As New Pointer(GetType(Int32))
        Dim MINUTE As New Pointer(GetType(Int32))

        GTA.Native.Function.Call("GET_TIME_OF_DAY", HOUR, MINUTE)

        CurrentTime.Hour = CInt(HOUR)
        CurrentTime.Minute = CInt(MINUTE)

        Return CurrentTime

    End Function

    ''' <summary>
    ''' Hour and Minute are passed to SET_TIME_OF_DAY without any range check in this method.
    ''' </summary>
    Public Sub SetCurrentTime(ByVal Hour As Int32, ByVal Minute As Int32)

        GTA.Native.Function.Call("SET_TIME_OF_DAY", Hour, Minute)

    End Sub

    Public Function GetCurrentDate() As GTADATE

        Dim GTADate As New GTADATE

        Dim gDay As New Pointer(GetType(Int32))
        Dim gMonth As New Pointer(GetType(Int32))

        GTA.Native.Function.Call("GET_CURRENT_DATE", gDay, gMonth)

        GTADate.Day = CInt(gDay)
        GTADate.Month = CInt(gMonth)

        Return GTADate


    End Function


    ''' <summary>
    ''' Keeps four registries, each a pair of parallel collections where position i of the name list
    ''' belongs to position i of the index list. All members are Shared, so one registry serves the
    ''' whole script. The name lists are public and can be changed directly, which would put them
    ''' out of step with the private index lists; FindObjectIndex compares counts before reading.
    ''' </summary>
    Public Class Global_Values
        Public Shared AllVehicles As New System.Collections.ObjectModel.Collection(Of String)
        Public Shared AllCharacters As New System.Collections.ObjectModel.Collection(Of String)
        Public Shared AllObjects As New System.Collections.ObjectModel.Collection(Of String)
        Public Shared AllCheckPoints As New System.Collections.ObjectModel.Collection(Of String)

        Private Shared CharacterIndexes As New System.Collections.ObjectModel.Collection(Of Integer)
        Private Shared VehicleIndexes As New System.Collections.ObjectModel.Collection(Of Integer)
        Private Shared ObjectIndexes As New System.Collections.ObjectModel.Collection(Of Integer)
        Private Shared CheckPointIndexes As New System.Collections.ObjectModel.Collection(Of Integer)

        ''' <summary>
        ''' Adds the pair only when the name is new; a repeated name is ignored, so its first index
        ''' stays in effect. The test is case-sensitive, so "Ped" and "ped" become two entries.
        ''' </summary>
        Public Shared Sub AddNewChar(ByVal CharName As String, ByVal cIndex As Int32)

            If AllCharacters.Contains(CharName) = False Then
                AllCharacters.Add(CharName)
                CharacterIndexes.Add(cIndex)
            Else

            End If

        End Sub
        ''' <summary>
        ''' Same rule as AddNewChar, applied to the vehicle lists.
        ''' </summary>
        Public Shared Sub AddNewVehicle(ByVal VehicleName As String, ByVal vIndex As Int32)

            If AllVehicles.Contains(VehicleName) = False Then
                AllVehicles.Add(VehicleName)
                VehicleIndexes.Add(vIndex)
            Else

            End If

        End Sub

        ''' <summary>
        ''' Same rule as AddNewChar, applied to the object lists.
        ''' </summary>
        Public Shared Sub AddNewObject(ByVal ObjectName As String, ByVal oIndex As Int32)

            If AllObjects.Contains(ObjectName) = False Then
                AllObjects.Add(ObjectName)
                ObjectIndexes.Add(oIndex)

            Else

            End If

        End Sub
        ''' <summary>
        ''' Same rule as AddNewChar, applied to the checkpoint lists.
        ''' </summary>
        Public Shared Sub AddNewCheckPoint(ByVal CheckPointName As String, ByVal cIndex As Int32)

            If AllCheckPoints.Contains(CheckPointName) = False Then
                AllCheckPoints.Add(CheckPointName)
                CheckPointIndexes.Add(cIndex)
            Else

            End If

        End Sub


        ''' <summary>
        ''' Only characters can be removed one by one; the other kinds are emptied only through
        ''' Clear.
        ''' </summary>
        Public Shared Sub DeleteCharacter(ByVal CharacterName As String)
            If AllCharacters.Contains(CharacterName) Then

                ' The position must be looked up before the name is removed: removing first would
                ' make IndexOf return -1, and RemoveAt(-1) would throw.
                CharacterIndexes.RemoveAt(AllCharacters.IndexOf(CharacterName))
                AllCharacters.Remove(CharacterName)

            End If

        End Sub
        ''' <summary>
        ''' Empties all eight collections, names and indexes together, so each pair stays aligned.
        ''' </summary>
        Public Shared Sub Clear()
            AllObjects.Clear()
            AllCharacters.Clear()
            AllVehicles.Clear()
            CharacterIndexes.Clear()
            ObjectIndexes.Clear()
            VehicleIndexes.Clear()
            CheckPointIndexes.Clear()
            AllCheckPoints.Clear()
        End Sub

        ''' <summary>
        ''' Returns the index stored beside ObjectName in the list chosen by ObjectType, or -1 when
        ''' the name is absent, when the two lists differ in length, or for type 0 and any other
        ''' value. After AddNewVehicle("car", 7), FindObjectIndex("car", 2) returns 7, while
        ''' FindObjectIndex("car", 1) returns -1 because type 1 searches characters.
        ''' </summary>
        Public Shared Function FindObjectIndex(ByVal ObjectName As String, ByVal ObjectType As Int32) As Integer
            Dim retObjectIndex As Integer = -1
            Select Case ObjectType ' 0: Blip 1:Character 2: Vehicle 3: Object 4: Checkpoint
                Case 1
                    Dim gIndexOfChar As Integer = AllCharacters.IndexOf(ObjectName)

                    If gIndexOfChar <> -1 Then

                        ' Equal counts are required before indexing, so a name list changed from
                        ' outside cannot lead to a mismatched or out-of-range index read.
                        If CharacterIndexes.Count = AllCharacters.Count Then


                            retObjectIndex = CharacterIndexes(gIndexOfChar)


                        End If


                    Else

                    End If
                Case 2
                    Dim gIndexOfVehicle As Integer = AllVehicles.IndexOf(ObjectName)
                    If gIndexOfVehicle <> -1 Then

                        If VehicleIndexes.Count = AllVehicles.Count Then
                            retObjectIndex = VehicleIndexes(gIndexOfVehicle)
                        End If

                    End If

                Case 3
                    Dim gIndexOfObject As Integer = AllObjects.IndexOf(ObjectName)
                    If gIndexOfObject <> -1 Then

                        If ObjectIndexes.Count = AllObjects.Count Then
                            retObjectIndex = ObjectIndexes(gIndexOfObject)
                        End If

                    End If
                Case 4
                    Dim gIndexOfCheckPoint As Integer = AllCheckPoints.IndexOf(ObjectName)
                    If gIndexOfCheckPoint <> -1 Then

                        If CheckPointIndexes.Count = AllCheckPoints.Count Then
                            retObjectIndex = CheckPointIndexes(gIndexOfCheckPoint)
                        End If

                    End If
                ' Type 0 has no registry and keeps the -1 default.
                Case 0


            End Select
            Return retObjectIndex
        End Function


        ''' <summary>
        ''' Draws one on-screen text from Shared settings, so there is a single hint for the whole
        ''' script: callers set the fields and then call Display.
        ''' </summary>
        Class Hint

            Enum HintShadowType As Int32
                None = -1
                Down = 0
                Up = 1
                Left = 2
                Right = 3
            End Enum

            Public Shared Rectangle As System.Drawing.RectangleF
            Public Shared BackColor As System.Drawing.Color
            Public Shared Duration As Int32
            Public Shared Text As String
            Public Shared ForeColor As System.Drawing.Color
            Public Shared Font As Int32
            Public Shared CentreText As Boolean
            Public Shared TextWrapWidth As Single
            Public Shared TextWrapHeight As Single
            Public Shared TextScaleWidth As Single
            Public Shared TextScaleHeight As Single
            ''' <summary>
            ''' Shared fields start at their type defaults, so Shadow begins as 0, which is Down,
            ''' not None.
            ''' </summary>
            Public Shared Shadow As HintShadowType
            Public Shared PositionX As Int32
            Public Shared PositionY As Int32
            Public Shared Background As Boolean
            ''' <summary>
            ''' Converts PositionX and PositionY to screen fractions, issues natives that receive
            ''' the font, centring, shadow, scale, wrap, colour, background, justification and edge
            ''' values, and ends with the native that receives the position, the literal "STRING"
            ''' and Text.
            ''' </summary>
            Public Shared Sub Display() ' OSD HINT


                Dim P As New System.Drawing.PointF With {.X = PositionX, .Y = PositionY}
                Dim SP As Vector2 = ScreenPosition_ToScreenPercent(P)

                GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115ccb9d4a48ff789d1935183747b01437c7e"), Font)
                GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cceb101c064d5f9a1231e2771b2e184fed"), CentreText)


                ' Only Down sends 1 as the first argument; None, Up, Left and Right all send 0, so
                ' those four behave alike here.
                If Shadow = HintShadowType.Down Then
                    GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc4518f29bbfb1f9bbfbdc23fa5cb46e738bebfa72d2aec236f7a65ae6d99ca4be"), 1, 0, 0, 0, 255)

                Else
                    GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc4518f29bbfb1f9bbfbdc23fa5cb46e738bebfa72d2aec236f7a65ae6d99ca4be"), 0, 0, 0, 0, 255)
                End If


                GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc8462493c1603ebc7b8db27c24046ab5a"), TextScaleWidth, TextScaleHeight)
                GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc257652380456971cc5aeee12f8eafb7e"), 0.1, 0.7)
                ' Colour channels are Bytes converted to Integer, so each argument is 0 to 255;
                ' the trailing 100 is passed as written.
                GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc6342adb1d4f17ebeafcf48481a6bad25"), CInt(ForeColor.R), CInt(ForeColor.G), CInt(ForeColor.B), CInt(ForeColor.A), 100)

                ' Background only switches the first argument between 1 and 0; of BackColor only
                ' the alpha channel is sent, with 0 and 255 fixed in between.
                If Background Then
                    GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc27e1461513d99a07e3ff58937840ba965efa0875dcd6b02b514331b48b41454e"), 1, 0, 255, CInt(BackColor.A))
                Else
                    GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc27e1461513d99a07e3ff58937840ba965efa0875dcd6b02b514331b48b41454e"), 0, 0, 255, CInt(BackColor.A))
                End If

                GTA.Native.Function.Call("SET_TEXT_JUSTIFY", 2)

                GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc169323624e8f86a9c5af48560c821997"), 1, 1, 1, 1, 255)

                ' This call stays last: it receives the converted position SP and Text after every
                ' setting call above has been issued.
                GTA.Native.Function.Call(Pigeon.OpenRPF("daa39239f20a585f227dc7b39bbfdac3941ce10cb98eac2525b015ae9c90af14320d38fe262c84e4c9552fbcb1f85ec3bc283dc28d9fd875306676ffe14cbe3eac7609b7cd55e6fdee03894c82db8522"), SP.X, SP.Y, "STRING", Text)


                P = Nothing
                SP = Nothing
            End Sub

        End Class


        ''' <summary>
        ''' Instance counterpart of Hint: each DrawString keeps its own settings, so several texts
        ''' can be configured independently and drawn with Draw. It adds optional wrapping, an edge
        ''' colour and one extra fixed call, and its HintShadowType is a separate enum from the one
        ''' in Hint.
        ''' </summary>
        Class DrawString
            Public Rectangle As System.Drawing.RectangleF
            Public BackColor As System.Drawing.Color
            Public Duration As Int32
            Public Text As String
            Public ForeColor As System.Drawing.Color
            Public Font As Int32
            Public EdgeColor As System.Drawing.Color
            Public CentreText As Boolean
            Public TextWrapWidth As Single
            Public TextWrapHeight As Single
            Public TextScaleWidth As Single
            Public TextScaleHeight As Single
            Public Shadow As HintShadowType
            Public PositionX As Int32
            Public PositionY As Int32
            Public Background As Boolean
            Public WrapText As Boolean
            Public SetEdge As Boolean
            Enum HintShadowType As Int32
                None = -1
                Down = 0
                Up = 1
                Left = 2
                Right = 3
            End Enum

            ''' <summary>
            ''' Resets every field to its type default; Nothing on a value type means zero, so
            ''' Shadow becomes 0 (Down, not None), the colours become Color.Empty with all channels
            ''' 0, and Font becomes 0.
            ''' </summary>
            Public Sub Clear()
                Rectangle = Nothing
                BackColor = Nothing
                Duration = 0
                Text = Nothing
                ForeColor = Nothing
                Font = Nothing
                CentreText = Nothing
                TextWrapHeight = 0
                TextWrapWidth = 0
                TextScaleHeight = 0
                TextScaleWidth = 0
                Shadow = Nothing
                PositionX = Nothing
                PositionY = Nothing
                Background = Nothing
                WrapText = Nothing
                SetEdge = Nothing
            End Sub
            ''' <summary>
            ''' Follows the same sequence as Hint.Display but reads instance fields; the wrap call
            ''' is sent only when WrapText is True, while the edge call is sent in both branches
            ''' with different arguments.
            ''' </summary>
            Public Sub Draw() ' OSD HINT


                Dim P As New System.Drawing.PointF With {.X = PositionX, .Y = PositionY}
                Dim SP As Vector2 = ScreenPosition_ToScreenPercent(P)

                GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115ccb9d4a48ff789d1935183747b01437c7e"), Font)
                GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cceb101c064d5f9a1231e2771b2e184fed"), CentreText)


                If Shadow = DrawString.HintShadowType.Down Then
                    GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc4518f29bbfb1f9bbfbdc23fa5cb46e738bebfa72d2aec236f7a65ae6d99ca4be"), 1, 0, 0, 0, 255)

                Else
                    GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc4518f29bbfb1f9bbfbdc23fa5cb46e738bebfa72d2aec236f7a65ae6d99ca4be"), 0, 0, 0, 0, 255)
                End If


                GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc8462493c1603ebc7b8db27c24046ab5a"), TextScaleWidth, TextScaleHeight)
                ' When WrapText is False, no wrap call is issued for this draw.
                If WrapText Then
                    GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc257652380456971cc5aeee12f8eafb7e"), TextWrapWidth, TextWrapHeight)
                End If

                GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc6342adb1d4f17ebeafcf48481a6bad25"), CInt(ForeColor.R), CInt(ForeColor.G), CInt(ForeColor.B), CInt(ForeColor.A), 100)

                If Background Then
                    GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc27e1461513d99a07e3ff58937840ba965efa0875dcd6b02b514331b48b41454e"), 1, 0, 255, CInt(BackColor.A))
                Else
                    GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc27e1461513d99a07e3ff58937840ba965efa0875dcd6b02b514331b48b41454e"), 0, 0, 255, CInt(BackColor.A))
                End If

                ' Passes the fixed pair 0 and 5 on every draw, whatever the fields hold.
                GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc8f002240abde109c1e39f4195a2ae12bbdf247199e5853073fa05c8754cc9890"), 0, 5)

                ' With SetEdge the first argument is 1 and all four EdgeColor channels are sent;
                ' without it the first argument is 0, the colour channels are 0 and only
                ' EdgeColor's alpha is kept.
                If SetEdge Then
                    GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc169323624e8f86a9c5af48560c821997"), 1, CInt(EdgeColor.R), CInt(EdgeColor.G), CInt(EdgeColor.B), CInt(EdgeColor.A))

                Else
                    GTA.Native.Function.Call(Pigeon.OpenRPF("9db50df5380323b345eb6bbe87e115cc169323624e8f86a9c5af48560c821997"), 0, 0, 0, 0, CInt(EdgeColor.A))
                End If

                GTA.Native.Function.Call(Pigeon.OpenRPF("daa39239f20a585f227dc7b39bbfdac3941ce10cb98eac2525b015ae9c90af14320d38fe262c84e4c9552fbcb1f85ec3bc283dc28d9fd875306676ffe14cbe3eac7609b7cd55e6fdee03894c82db8522"), SP.X, SP.Y, "STRING", Text)


                P = Nothing
                SP = Nothing
            End Sub
        End Class


    End Class

    ''' <summary>
    ''' Reads one joystick through the Windows multimedia joyGetPosEx function on a game timer,
    ''' decodes each sample into pressed flags, normalised axis values and events, and exposes the
    ''' flags through read-only properties. Each tick runs JoyPadTimer_Tick, which fills joy and
    ''' hands it to HandleJoyPadInput; the constructor starts polling and Clear stops it.
    ''' </summary>
    Public Class GtaJoypad
        Public Const JOY_BUTTON1 As Integer = 1
        Public Const JOY_BUTTON2 As Integer = 2
        Public Const JOY_BUTTON3 As Integer = 4
        Public Const JOY_BUTTON4 As Integer = 8
        ''' <summary>
        ''' Button masks follow the dwButtons bit layout with one bit per button, so bit 4 is 16 and
        ''' bit 10 is 1024. HandleJoyPadInput compares dwButtons to these by exact equality, so only
        ''' one button held alone matches.
        ''' </summary>
        Public Const JOY_BUTTON_LEFT_2 As Integer = (1 << 4)
        Public Const JOY_BUTTON_RIGHT_2 As Integer = (1 << 5)
        Public Const JOY_BUTTON_LEFT_1 As Integer = (1 << 6)
        Public Const JOY_BUTTON_RIGHT_1 As Integer = (1 << 7)
        Public Const JOY_BUTTON_START As Integer = (1 << 8)
        Public Const JOY_BUTTON_SELECT As Integer = (1 << 9)
        Public Const JOY_BUTTON8 As Integer = (1 << 10)

        ''' <summary>
        ''' Raw axis positions run from 0 to &amp;HFFFF (65535); HandleJoyPadInput centres them on
        ''' JOY_BUTTON_MOVE_DEFAULT_ANALOG, 32767, not on JOY_BUTTON_MOVE_DEFAULT.
        ''' </summary>
        Public Const _
JOY_BUTTON_MOVE_LEFT As Integer = &H0,
JOY_BUTTON_MOVE_RIGHT As Integer = &HFFFF,
JOY_BUTTON_MOVE_TOP As Integer = &H0,
JOY_BUTTON_MOVE_BOTTOM As Integer = &HFFFF,
JOY_BUTTON_MOVE_DEFAULT As Integer = 32511,
JOY_BUTTON_MOVE_DEFAULT_ANALOG As Integer = 32767


        Public Const JOY_RETURNBUTTONS As Long = 128

        Public Const JOY_RETURNCENTERED As Long = 1024

        Public Const JOY_RETURNPOV As Long = 64

        Public Const JOY_RETURNR As Long = 8

        Public Const JOY_RETURNU As Integer = 16

        Public Const JOY_RETURNV As Integer = 32

        Public Const JOY_RETURNX As Long = 1

        Public Const JOY_RETURNY As Long = 2

        Public Const JOY_RETURNZ As Long = 4

        ''' <summary>
        ''' The eight flags add up to 255; JOY_RETURNCENTERED (1024) is not included.
        ''' </summary>
        Public Const JOY_RETURNALL As Long = 1 + 2 + 4 + 8 + 16 + 32 + 64 + 128 ' whole enchilada


        ''' <summary>
        ''' Reused for every poll: joyGetPosEx writes into it ByRef, and the dwSize and dwFlags set
        ''' in the constructor stay in it for later calls.
        ''' </summary>
        Private joy As JOYINFOEX
        Private Speedy As Integer = 0
        Private JoyPadID As Integer = 0
        ''' <summary>
        ''' WithEvents lets the Handles clause on JoyPadTimer_Tick follow whichever timer is
        ''' assigned, including the new one the constructor creates; the timer made by this
        ''' initialiser is replaced before it is started.
        ''' </summary>
        Private WithEvents JoyPadTimer As New GTA.Timer(1)


        ''' <summary>
        ''' Declared ByRef so the API writes straight into the caller's JOYINFOEX.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("winmm.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, ExactSpelling:=True)> _
        Private Shared Function joyGetPosEx(ByVal uJoyID As UInt32, ByRef pji As JOYINFOEX) As Int32
        End Function

        ''' <summary>
        ''' Runs on each timer tick: refreshes joy from the device chosen by JoyPadID, then decodes
        ''' it. joy is passed ByVal to HandleJoyPadInput, so the handler works on a copy of the
        ''' sample.
        ''' </summary>
        Public Sub JoyPadTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles JoyPadTimer.Tick
            joyGetPosEx(JoyPadID, joy)
            HandleJoyPadInput(joy)
        End Sub


        ''' <summary>
        ''' Stops the timer and drops it, so the instance stops polling and raises no further poll
        ''' events; a second call would fail because JoyPadTimer is then Nothing.
        ''' </summary>
        Public Sub Clear()
            JoyPadTimer.Stop()
            JoyPadTimer = Nothing
            joy = Nothing
            JoyPadID = Nothing
        End Sub

        ''' <summary>
        ''' dwSize and dwFlags are set before the first joyGetPosEx call because the structure
        ''' passed to it carries them; that call fills joy with an initial sample.
        ''' </summary>
        Public Sub New(ByVal JOYPADINDEX As Integer)

            JoyPadTimer = New GTA.Timer(1)
            JoyPadTimer.Start()
            joy.dwFlags = JOY_RETURNALL
            ' Len on this structure gives its size: thirteen Int32 fields of 4 bytes each, 52.
            joy.dwSize = Len(joy)
            joyGetPosEx(JOYPADINDEX, joy)
            JoyPadID = JOYPADINDEX

        End Sub
        ''' <summary>
        ''' Field order and types mirror the JOYINFOEX layout of thirteen 32-bit values; reordering
        ''' or retyping them would change which field the API writes each value into.
        ''' </summary>
        Private Structure JOYINFOEX
            Public dwSize As Int32
            Public dwFlags As Int32
            Public dwXpos As Int32
            Public dwYpos As Int32
            Public dwZpos As Int32
            Public dwRpos As Int32
            Public dwUpos As Int32
            Public dwVpos As Int32
            Public dwButtons As Int32
            Public dwButtonNumber As Int32
            Public dwPOV As Int32
            Public dwReserved1 As Int32
            Public dwReserved2 As Int32
        End Structure
        ''' <summary>
        ''' Logical button ids, not bit masks: presses are reported with these values through
        ''' JoystickButtonPressed and looked up by IsJoypadButtonPressed.
        ''' </summary>
        Public Enum GameButtons As Integer
            Button1Pressed = 1
            Button2Pressed = 2
            Button3Pressed = 3
            Button4Pressed = 4
            BackButton1Pressed = 5
            BackButton2Pressed = 6
            BackButton3Pressed = 7
            BackButton4Pressed = 8
            StartPressed = 9
            SelectPressed = 10
            LeftStick_B1 = 11
            LeftStick_B2 = 12
            ' D-Pad

            LeftPressed = 21
            RightPressed = 22
            DownPressed = 23
            UpPressed = 24


            LeftStickUp = 41
            LeftStickDown = 42
            LeftStickL_L = 43
            LeftStick_R = 44


            RighStick_U = 45
            RightStick_D = 46
            RightStick_L = 47
            RightStick_R = 49

        End Enum
        ''' <summary>
        ''' ClearedAll makes the D-pad release event fire once; the pressed flags below block
        ''' repeated press events until all buttons are released.
        ''' </summary>
        Private ClearedAll As Boolean = False
        Private Button1Pressed As Boolean = False
        Private Button2Pressed As Boolean = False
        Private Button3Pressed As Boolean = False
        Private Button4Pressed As Boolean = False
        Private BackButton1Pressed As Boolean = False
        Private BackButton2Pressed As Boolean = False
        Private BackButton3Pressed As Boolean = False
        Private BackButton4Pressed As Boolean = False
        Private StartPressed As Boolean = False
        Private SelectPressed As Boolean = False
        Private LeftPressed As Boolean = False
        Private RightPressed As Boolean = False
        Private DownPressed As Boolean = False
        Private UpPressed As Boolean = False
        Private StickPositionX As Single = 0D
        Private StickPositionY As Single = 0D
        Private StickPositionZ As Single = 0D
        Private Widgen As Boolean = False
        Private SpeedUp As Boolean = False
        ''' <summary>
        ''' Up and Left share 0 and Down and Right share &amp;HFFFF, so a value of this enum alone
        ''' does not tell a horizontal direction from a vertical one.
        ''' </summary>
        Public Enum JoyPadAxis As Int32
            Up = 0
            Down = &HFFFF
            Left = &H0
            Right = &HFFFF
        End Enum
        ''' <summary>
        ''' Decodes one sample in a fixed order: time-scale flag, D-pad from dwPOV, X and Y axes, Z
        ''' and R axes, then buttons. The button Select comes last because several of its cases
        ''' leave with Exit Sub, and any step placed after it would be skipped for those masks.
        ''' </summary>
        Private Sub HandleJoyPadInput(ByVal joyStickInfo As JOYINFOEX)
            Pigeon.Joy0Buttonz = joyStickInfo.dwButtons
            ' Sets Game.TimeScale to 1 once each time dwButtonNumber drops to 0 after a sample
            ' with dwButtonNumber 1 cleared SpeedUp; the first sample with dwButtonNumber 0 after
            ' construction also triggers it.
            If joyStickInfo.dwButtonNumber = 0 And SpeedUp = False Then
                SpeedUp = True
                Game.TimeScale = 1.0F
            ElseIf SpeedUp = True And joyStickInfo.dwButtonNumber = 1 Then
                SpeedUp = False
            End If

            Select Case joyStickInfo.dwFlags
                Case 0

                Case 1

            End Select

            ' dwPOV is in hundredths of a degree clockwise from up, with 65535 meaning centred.
            ' DPad events use 0 for up, 1 right, 2 down, 3 left and -1 released, and fire on every
            ' poll while a direction is held.
            Select Case joyStickInfo.dwPOV

                Case 0
                    UpPressed = True
                    LeftPressed = False
                    DownPressed = False
                    RightPressed = False
                    ClearedAll = False
                    RaiseEvent DPad(0, True)
                ' Diagonals set two flags; 4500 and 31500 raise both directions, while 13500 and
                ' 22500 raise only the down event although two flags are set.
                Case 4500
                    RightPressed = True
                    UpPressed = True
                    LeftPressed = False
                    DownPressed = False
                    ClearedAll = False
                    RaiseEvent DPad(0, True)
                    RaiseEvent DPad(1, True)
                Case 9000
                    LeftPressed = False
                    UpPressed = False
                    RightPressed = True
                    DownPressed = False
                    ClearedAll = False
                    RaiseEvent DPad(1, True)
                Case 13500
                    LeftPressed = False
                    UpPressed = False
                    RightPressed = True
                    DownPressed = True
                    ClearedAll = False
                    RaiseEvent DPad(2, True)
                Case 18000
                    LeftPressed = False
                    UpPressed = False
                    RightPressed = False
                    DownPressed = True
                    ClearedAll = False
                    RaiseEvent DPad(2, True)
                Case 22500
                    LeftPressed = True
                    UpPressed = False
                    RightPressed = False
                    DownPressed = True
                    ClearedAll = False
                    RaiseEvent DPad(2, True)
                Case 27000
                    LeftPressed = True
                    UpPressed = False
                    RightPressed = False
                    DownPressed = False
                    ClearedAll = False
                    RaiseEvent DPad(3, True)
                Case 31500
                    LeftPressed = True
                    UpPressed = True
                    DownPressed = False
                    RightPressed = False
                    ClearedAll = False
                    RaiseEvent DPad(0, True)
                    RaiseEvent DPad(3, True)
                ' On release the flags clear on every centred poll, but the -1 event fires only on
                ' the first one, guarded by ClearedAll, which any held direction resets.
                Case 65535
                    LeftPressed = False
                    UpPressed = False
                    DownPressed = False
                    RightPressed = False
                    If ClearedAll = False Then
                        RaiseEvent DPad(-1, True)
                        ClearedAll = True
                    End If

            End Select
            ' A raw position p becomes (p - 32767) / 32767: 0 gives -1, 32767 gives 0 and 65535
            ' gives about 1.00003. An event fires when the new non-zero value differs from the
            ' stored one, so holding the stick still raises nothing; there is no dead zone, so a
            ' resting reading of 32511 gives about -0.0078 and counts as movement.
            If (((joyStickInfo.dwXpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767 <> 0) And (CSng((joyStickInfo.dwXpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767) <> StickPositionX)) Then
                StickPositionX = (joyStickInfo.dwXpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
                RaiseEvent Analog_Sticks(0, StickPositionX)
            ElseIf StickPositionX = CSng((joyStickInfo.dwXpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767) = False And StickPositionX <> 0 Then
                StickPositionX = (joyStickInfo.dwXpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
                RaiseEvent Analog_Sticks(0, StickPositionX)
            End If
            ' The Y axis follows the same rules and is reported as axis 1.
            If (((joyStickInfo.dwYpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767 <> 0) And (CSng((joyStickInfo.dwYpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767) <> StickPositionY)) Then
                StickPositionY = (joyStickInfo.dwYpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
                RaiseEvent Analog_Sticks(1, StickPositionY)
            ElseIf StickPositionY = CSng((joyStickInfo.dwYpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767) = False And StickPositionY <> 0 Then
                StickPositionY = (joyStickInfo.dwYpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
                RaiseEvent Analog_Sticks(1, StickPositionY)
            End If

            ' The Z axis only updates StickPositionZ, with no event; after the R block below,
            ' StickPositionZ always holds the normalised R value, so this result only decides
            ' whether that block's centred case fires.
            If (((joyStickInfo.dwZpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767 <> 0) And ((joyStickInfo.dwZpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767 <> StickPositionZ)) Then
                StickPositionZ = (joyStickInfo.dwZpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767

            ElseIf StickPositionZ = (joyStickInfo.dwZpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767 = False And StickPositionZ <> 0 Then

                StickPositionZ = (joyStickInfo.dwZpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767

            End If
            ' R is reported as axis 2 on every poll while off centre, with no change check, so a
            ' held deflection raises Analog_Sticks continuously.
            Select Case (joyStickInfo.dwRpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
                Case Is < 0
                    StickPositionZ = (joyStickInfo.dwRpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
                    RaiseEvent Analog_Sticks(2, (joyStickInfo.dwRpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767)
                Case Is > 0
                    StickPositionZ = (joyStickInfo.dwRpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
                    RaiseEvent Analog_Sticks(2, (joyStickInfo.dwRpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767)
                ' At exact centre the zero event fires only when StickPositionZ is non-zero, which
                ' can come from the previous R value or from the Z axis just processed; with Z at
                ' 65535 and R at 32767, Analog_Sticks(2, 0) is raised on every poll.
                Case 0
                    If ((joyStickInfo.dwRpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767 = 0) And (StickPositionZ <> 0) Then
                        StickPositionZ = (joyStickInfo.dwRpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
                        RaiseEvent Analog_Sticks(2, 0.0F)
                    End If
            End Select


            ' No buttons down clears every pressed flag at once, never one at a time: after
            ' holding button 1, adding button 2 and releasing button 1, Button1Pressed stays True
            ' until all buttons are up.
            If joyStickInfo.dwButtonNumber = 0 Then
                Button1Pressed = False
                Button2Pressed = False
                Button3Pressed = False
                Button4Pressed = False
                BackButton1Pressed = False
                BackButton2Pressed = False
                BackButton3Pressed = False
                BackButton4Pressed = False
                StartPressed = False
                SelectPressed = False
            End If

            ' A press is reported only when dwButtonNumber is 1. It raises JoystickButtonPressed
            ' with the GameButtons value and -1, and ButtonDown with 1 to 10, once until the flags
            ' are cleared above.
            Select Case joyStickInfo.dwButtons
                Case JOY_BUTTON1
                    If joyStickInfo.dwButtonNumber = 1 Then
                        If Button1Pressed = False Then
                            RaiseEvent JoystickButtonPressed(GameButtons.Button1Pressed, -1)
                            RaiseEvent ButtonDown(1)
                            Button1Pressed = True
                        End If
                    End If
                Case JOY_BUTTON2
                    If joyStickInfo.dwButtonNumber = 1 Then
                        If Button2Pressed = False Then
                            Button2Pressed = True
                            RaiseEvent JoystickButtonPressed(GameButtons.Button2Pressed, -1)
                            RaiseEvent ButtonDown(2)
                        End If
                    End If
                ' Two-button masks such as 3 (buttons 1 and 2), and 5 to 7 and 9 to 14 below, end
                ' the handler without an event; combinations that match no case raise nothing
                ' either.
                Case 3
                    ' NOTHING TO SHOW
                    Exit Sub
                Case JOY_BUTTON3
                    If joyStickInfo.dwButtonNumber = 1 Then
                        If Button3Pressed = False Then
                            Button3Pressed = True
                            RaiseEvent JoystickButtonPressed(GameButtons.Button3Pressed, -1)
                            RaiseEvent ButtonDown(3)
                        End If
                    End If
                Case JOY_BUTTON3 + 1
                    ' NOTHING TO SHOW
                    Exit Sub
                Case JOY_BUTTON3 + 2
                    ' NOTHING TO SHOW
                    Exit Sub
                Case JOY_BUTTON3 + 3
                    ' NOTHING TO SHOW
                    Exit Sub
                Case JOY_BUTTON4
                    If joyStickInfo.dwButtonNumber = 1 Then
                        If Button4Pressed = False Then
                            Button4Pressed = True
                            RaiseEvent JoystickButtonPressed(GameButtons.Button4Pressed, -1)
                            RaiseEvent ButtonDown(4)
                        End If
                    End If
                Case JOY_BUTTON4 + 1
                    ' NOTHING TO SHOW
                    Exit Sub
                Case JOY_BUTTON4 + 2
                    ' NOTHING TO SHOW
                    Exit Sub
                Case JOY_BUTTON4 + 3
                    ' NOTHING TO SHOW
                    Exit Sub
                Case JOY_BUTTON4 + 4
                    ' NOTHING TO SHOW
                    Exit Sub
                Case JOY_BUTTON4 + 5
                    ' NOTHING TO SHOW
                    Exit Sub
                Case JOY_BUTTON4 + 6
                    ' NOTHING TO SHOW
                    Exit Sub
                Case JOY_BUTTON_LEFT_2
                    If joyStickInfo.dwButtonNumber = 1 Then
                        If BackButton1Pressed = False Then
                            BackButton1Pressed = True
                            RaiseEvent JoystickButtonPressed(GameButtons.BackButton1Pressed, -1)
                            RaiseEvent ButtonDown(5)
                        End If
                    End If
                Case JOY_BUTTON_RIGHT_2
                    If joyStickInfo.dwButtonNumber = 1 Then
                        If BackButton2Pressed = False Then
                            BackButton2Pressed = True
                            RaiseEvent JoystickButtonPressed(GameButtons.BackButton2Pressed, -1)
                            RaiseEvent ButtonDown(6)
                        End If
                    End If
                Case JOY_BUTTON_LEFT_1 ' 64
                    If joyStickInfo.dwButtonNumber = 1 Then
                        If BackButton3Pressed = False Then
                            BackButton3Pressed = True
                            RaiseEvent JoystickButtonPressed(GameButtons.BackButton3Pressed, -1)
                            RaiseEvent ButtonDown(7)
                        End If
                    End If
                Case JOY_BUTTON_RIGHT_1 ' 128
                    If joyStickInfo.dwButtonNumber = 1 Then
                        If BackButton4Pressed = False Then
                            BackButton4Pressed = True
                            RaiseEvent JoystickButtonPressed(GameButtons.BackButton4Pressed, -1)
                            RaiseEvent ButtonDown(8)
                        End If
                    End If
                Case JOY_BUTTON_START ' 256
                    If joyStickInfo.dwButtonNumber = 1 Then
                        If StartPressed = False Then
                            StartPressed = True
                            RaiseEvent JoystickButtonPressed(GameButtons.StartPressed, -1)
                            RaiseEvent ButtonDown(9)
                        End If
                    End If
                Case JOY_BUTTON_SELECT ' 512
                    If joyStickInfo.dwButtonNumber = 1 Then
                        If SelectPressed = False Then
                            SelectPressed = True
                            RaiseEvent JoystickButtonPressed(GameButtons.SelectPressed, -1)
                            RaiseEvent ButtonDown(10)
                        End If
                    End If
                ' Masks 1024 and 2048 have no pressed flag, so they raise JoystickButtonPressed
                ' with the raw mask and dwButtonNumber on every poll while held.
                Case JOY_BUTTON8 ' 1024
                    RaiseEvent JoystickButtonPressed(joyStickInfo.dwButtons, joyStickInfo.dwButtonNumber)
                Case &H800 ' 2048
                    RaiseEvent JoystickButtonPressed(joyStickInfo.dwButtons, joyStickInfo.dwButtonNumber)
                Case 0
                    Exit Sub
            End Select

        End Sub

        Public Event JoystickButtonPressed As JoystickButtonPressedEventHandler

        ''' <summary>
        ''' These properties return flags set by HandleJoyPadInput or AxisEvent, so they show the
        ''' state as of the latest poll, not a live device read.
        ''' </summary>
        Public ReadOnly Property Button1 As Boolean
            Get
                Return Button1Pressed
            End Get
        End Property
        Public ReadOnly Property Button2 As Boolean
            Get
                Return Button2Pressed
            End Get
        End Property

        Public ReadOnly Property Button3 As Boolean
            Get
                Return Button3Pressed
            End Get
        End Property

        Public ReadOnly Property Button4 As Boolean
            Get
                Return Button4Pressed
            End Get
        End Property

        Public ReadOnly Property BackButton1 As Boolean
            Get
                Return BackButton1Pressed
            End Get
        End Property

        Public ReadOnly Property BackButton2 As Boolean
            Get
                Return BackButton2Pressed
            End Get
        End Property

        Public ReadOnly Property BackButton3 As Boolean
            Get
                Return BackButton3Pressed
            End Get
        End Property

        Public ReadOnly Property BackButton4 As Boolean
            Get
                Return BackButton4Pressed
            End Get
        End Property

        Public ReadOnly Property SelectButton As Boolean
            Get
                Return SelectPressed
            End Get
        End Property

        Public ReadOnly Property StartButton As Boolean
            Get
                Return StartPressed
            End Get
        End Property

        ' D-Pad

        Public ReadOnly Property LeftButton As Boolean
            Get
                Return LeftPressed
            End Get
        End Property

        Public ReadOnly Property RightButton As Boolean
            Get
                Return RightPressed
            End Get
        End Property

        Public ReadOnly Property UpButton As Boolean
            Get
                Return UpPressed
            End Get
        End Property

        Public ReadOnly Property DownButton As Boolean
            Get
                Return DownPressed
            End Get
        End Property
        ' Analog Sticks
        Public ReadOnly Property AnalogueX As Single
            Get
                Return StickPositionX
            End Get
        End Property

        Public ReadOnly Property AnalogueY As Single
            Get
                Return StickPositionY
            End Get
        End Property
        ''' <summary>
        ''' Holds the normalised R-axis value after each poll, because the R block in
        ''' HandleJoyPadInput overwrites the Z-axis result.
        ''' </summary>
        Public ReadOnly Property AnalogueZ As Single
            Get
                Return StickPositionZ
            End Get
        End Property
        ''' <summary>
        ''' Maps a GameButtons value to its flag. LeftStick_R, LeftStickUp and RighStick_U report
        ''' any non-zero X, Y or Z value respectively, whatever the direction, so LeftStick_R is
        ''' also True with the stick pushed left; LeftStickDown, LeftStickL_L and the other members
        ''' with no case here return False.
        ''' </summary>
        Public Function IsJoypadButtonPressed(ByVal iButton As GameButtons) As Boolean
            Dim PressedState As Boolean = False

            Select Case iButton

                Case GameButtons.Button1Pressed
                    If Button1Pressed Then
                        PressedState = True
                    End If
                Case GameButtons.Button2Pressed
                    If Button2Pressed Then
                        PressedState = True
                    End If
                Case GameButtons.Button3Pressed
                    If Button3Pressed Then
                        PressedState = True
                    End If
                Case GameButtons.Button4Pressed
                    If Button4Pressed Then
                        PressedState = True
                    End If
                Case GameButtons.BackButton1Pressed
                    If BackButton1Pressed Then
                        PressedState = True
                    End If

                Case GameButtons.BackButton2Pressed
                    If BackButton2Pressed Then
                        PressedState = True
                    End If
                Case GameButtons.BackButton3Pressed
                    If BackButton3Pressed Then
                        PressedState = True
                    End If
                Case GameButtons.BackButton4Pressed
                    If BackButton4Pressed Then
                        PressedState = True
                    End If
                Case GameButtons.StartPressed
                    If StartPressed Then
                        PressedState = True
                    End If
                Case GameButtons.SelectPressed
                    If SelectPressed Then
                        PressedState = True
                    End If
                Case GameButtons.LeftStick_R
                    If StickPositionX <> 0 Then
                        PressedState = True
                    End If
                Case GameButtons.LeftStickUp
                    If StickPositionY <> 0 Then
                        PressedState = True
                    End If

                Case GameButtons.RighStick_U
                    If StickPositionZ <> 0 Then
                        PressedState = True
                    End If

                Case GameButtons.UpPressed
                    If UpPressed = True Then
                        PressedState = True
                    End If
                Case GameButtons.DownPressed
                    If DownPressed = True Then
                        PressedState = True
                    End If
                Case GameButtons.LeftPressed
                    If LeftPressed = True Then
                        PressedState = True
                    End If
                Case GameButtons.RightPressed
                    If RightPressed = True Then
                        PressedState = True
                    End If
            End Select

            Return PressedState
        End Function

        ''' <summary>
        ''' Handles this instance's own JoystickButtonPressed event, so it runs on every raise;
        ''' Button arrives either as a GameButtons value from 1 to 10 with State -1, or as the raw
        ''' mask 1024 or 2048 with dwButtonNumber as State.
        ''' </summary>
        Public Sub ButtonEvent(ByVal Button As Int32, ByVal State As Boolean) Handles Me.JoystickButtonPressed

            Select Case Button

                Case JOY_BUTTON1

                Case JOY_BUTTON2

                Case JOY_BUTTON3

                Case JOY_BUTTON4

                Case JOY_BUTTON_LEFT_2

                Case JOY_BUTTON_RIGHT_2
                Case JOY_BUTTON_LEFT_1

                Case JOY_BUTTON_RIGHT_1

                Case JOY_BUTTON_START

                Case JOY_BUTTON_SELECT

                Case JOY_BUTTON8

                Case &H800

            End Select
        End Sub

        Public Event JoystickAxisMove As JoystickAxisMoveEventHandler
        Public Event ButtonDown As ButtonDownEventHandler
        Public Event ButtonUp As ButtonUpEventHandler

        Public Event Analog_Sticks As Analog_SticksEventHandler
        Public Event DPad As DPadEventHandler

        ''' <summary>
        ''' Handles JoystickAxisMove on this instance: on axis 0, state 1 marks left and -1 right;
        ''' on axis 1, state 1 marks up and -1 down. Each raises DPad with the same direction codes
        ''' as the POV handling, and state 0 clears that axis's pair of flags without an event.
        ''' </summary>
        Public Sub AxisEvent(ByVal Axis As Integer, ByVal State As Integer) Handles Me.JoystickAxisMove
            Select Case Axis

                Case 0
                    Select Case State
                        Case 1

                            LeftPressed = True
                            RaiseEvent DPad(3, True)

                        Case -1
                            RightPressed = True
                            RaiseEvent DPad(1, True)
                        Case 0
                            RightPressed = False
                            LeftPressed = False
                    End Select

                Case 1
                    Select Case State

                        Case 1
                            UpPressed = True
                            RaiseEvent DPad(0, True)
                        Case -1
                            DownPressed = True
                            RaiseEvent DPad(2, True)
                        Case 0
                            DownPressed = False
                            UpPressed = False
                    End Select
                Case 2
                    Select Case State
                        Case Is < JOY_BUTTON_MOVE_DEFAULT_ANALOG

                        Case Is > JOY_BUTTON_MOVE_DEFAULT_ANALOG

                    End Select
                Case 3
                    Select Case State
                        Case Is < JOY_BUTTON_MOVE_DEFAULT_ANALOG

                        Case Is > JOY_BUTTON_MOVE_DEFAULT_ANALOG

                    End Select
                Case 21
                Case 22
                Case 23
                Case 24
            End Select
        End Sub


        ''' <summary>
        ''' DPad handlers receive the direction codes 0 to 3 and -1; Analog_Sticks handlers receive
        ''' axis 0 for X, 1 for Y and 2 for R, with values from about -1 to 1.
        ''' </summary>
        Public Delegate Sub ButtonDownEventHandler(Button As Integer)
        Public Delegate Sub ButtonUpEventHandler(Button As Integer)

        Public Delegate Sub DPadEventHandler(Direction As Int32, State As Boolean)
        Public Delegate Sub JoystickAxisMoveEventHandler(ByVal Axis As Integer, ByVal State As Integer)
        Public Delegate Sub JoystickButtonPressedEventHandler(ByVal Button As Int32, ByVal State As Int32)

        Public Delegate Sub Analog_SticksEventHandler(Axis As Integer, Strenght As Single)

    End Class

    ''' <summary>
    ''' Script subclass whose KeyUp handler drives MusicPlayer; the configurable keys are parsed
    ''' from MusicPlayer's settings on every key release, so changes to those settings apply from
    ''' the next release.
    ''' </summary>
    Public Class Keyboard

        Inherits Script

        Private M_TIME As Single = 0D
        Private MUTE As Boolean = False

        Public Sub TheKeyUPPrivate(ByVal sender As Object, ByVal key As GTA.KeyEventArgs) Handles Me.KeyUp

            Dim DisposeButtonKey As Int32 = 0
            Dim HidePlaylistButtonKey As Int32 = 0

            ' A setting such as "KEY_77" yields key code 77, the M key; without an underscore, or
            ' with a non-numeric second part, the code stays 0. Only the text between the first
            ' and second underscore is read.
            If MusicPlayer.BUTTON_DISPOSE.Contains("_") Then
                Dim s() As String = MusicPlayer.BUTTON_DISPOSE.Split("_")
                If IsNumeric(s(1)) Then

                    DisposeButtonKey = Convert.ToInt32(s(1))
                End If
            End If

            If MusicPlayer.BUTTON_HIDEPLAYLIST.Contains("_") Then
                Dim s() As String = MusicPlayer.BUTTON_HIDEPLAYLIST.Split("_")
                If IsNumeric(s(1)) Then
                    HidePlaylistButtonKey = Convert.ToInt32(s(1))


                End If
            End If
            ' Cases are tried top to bottom and the first match wins, so a configured key equal to
            ' F1, F7, K, F9, F10 or LaunchMail runs that case instead: a dispose key of 75 (K)
            ' does nothing, and a hide key of 52 (D4) does nothing. If both configured keys are
            ' equal, the dispose case wins.
            Select Case key.Key

                Case Keys.F1


                    Dim gPlaylistButton As String = MusicPlayer.BUTTON_PLAYLIST
                    Dim gPlayButton As String = MusicPlayer.BUTTON_PLAY

                    Dim PButton As String = ""
                    Dim gButton As String = ""

                    ' Only settings containing "KEY_" in any letter case are turned into a
                    ' character; other settings, such as a button name, are shown as written.
                    ' "KEY_80" shows as "Press KEY P for playlist", since Chr(80) is P.
                    If gPlaylistButton.ToUpper.Contains("KEY_") Then
                        Dim s() As String = gPlaylistButton.Split("_")
                        If IsNumeric(s(1)) Then
                            PButton = "Press KEY " & Chr(s(1)).ToString & " for playlist"
                        Else
                            PButton = "~r~Wrong configuration"

                        End If
                    Else
                        PButton = "Press " & gPlaylistButton & " for playlist"
                    End If


                    If gPlayButton.ToUpper.Contains("KEY_") Then
                        Dim s() As String = gPlayButton.Split("_")
                        If IsNumeric(s(1)) Then

                            gButton = "~n~Press KEY " & Chr(s(1)).ToString & " to play"
                        Else
                            gButton = "~n~~r~Wrong configuration" & Chr(34)

                        End If
                    Else
                        gButton = "~n~Press " & gPlayButton & " to play"
                    End If


                    ' Both halves are shown in one help message; a malformed half is replaced by
                    ' the error text while the other half still shows.
                    MusicPlayer.DisplayHelp(PButton & gButton, 10000)

                Case Keys.F7



                Case Keys.K



                Case Keys.F9

                    GTA.Native.Function.Call("REGISTER_SCRIPT_WITH_AUDIO", 1)
                ' Sets MUTE and calls radio natives by name: disabling the frontend radio, muting
                ' positioned and TV radio, freezing and retuning to SAN_JUAN_SOUNDS, then
                ' RETUNE_RADIO_UP.
                Case Keys.F10


                    GTA.Native.Function.Call("DISABLE_FRONTEND_RADIO", 1)
                    MUTE = True
                    GTA.Native.Function.Call("MUTE_GAMEWORLD_AND_POSITIONED_RADIO_FOR_TV", 1)
                    GTA.Native.Function.Call("MUTE_POSITIONED_RADIO", 1)
                    GTA.Native.Function.Call("FREEZE_RADIO_STATION", "SAN_JUAN_SOUNDS")
                    GTA.Native.Function.Call("RETUNE_RADIO_TO_STATION_NAME", "SAN_JUAN_SOUNDS")
                    GTA.Native.Function.Call("RETUNE_RADIO_UP", 1)

                Case Keys.LaunchMail

                    Pigeon.Debug.Print("PID: " & Process.GetCurrentProcess.Id)
                ' Toggles the player: when it is running, its hint and playlist are hidden and it
                ' is stopped, marked uninitialised and disposed, and control and mouse are
                ' restored; otherwise it is set up from the first playlist and track 0 starts.
                Case DisposeButtonKey


                    Pigeon.Debug.Print("msc")

                    If MusicPlayer.Initialized Then


                        MusicPlayer.ShowHint = False
                        MusicPlayer.ShowPlayList = False

                        MusicPlayer.StopMusic()
                        Pigeon.Debug.Print("stop")
                        MusicPlayer.Initialized = False
                        MusicPlayer.Dispose()

                        Player.CanControlCharacter = True
                        Game.Mouse.Enabled = False

                        ' Same call with the same arguments as in the Pause case; both run where
                        ' the script hands control back to the player.
                        GTA.Native.Function.Call(Pigeon.OpenRPF("57fe1de0014f36b0590884e6ae9dc5c8b20431a0de4f4a71550f872da25adc6d"), 0.0F, 0, 0, 2, 0, 0, 0)



                    Else

                        XMLContent.PrepareNextPlaylist(-1) ' Start from first playlist
                        XMLContent.ReadSkin() ' Read the skin xml
                        MusicPlayer.Start(False)
                        MusicPlayer.PlayMusic(0, False)
                        Pigeon.Debug.Print("play")
                        MusicPlayer.ShowHint = True
                    End If

                    ' Runs after either branch, so character control ends up matching playlist
                    ' visibility whatever the toggle did.
                    If MusicPlayer.IsPlaylistVisible Then
                        Player.CanControlCharacter = False
                    Else
                        Player.CanControlCharacter = True


                    End If

                    Exit Select

                Case Keys.D4

                ' This restarts track 0 and hides the playlist. Control is given back and the
                ' character's position is released.
                Case HidePlaylistButtonKey
                    MusicPlayer.PlayMusic(0, False)
                    MusicPlayer.ShowPlayList = False
                    Player.CanControlCharacter = True
                    Player.Character.FreezePosition = False
                    Exit Select
                ' Pauses when isPlaying is True and otherwise unpauses, so pressing Pause with
                ' nothing playing takes the unpause branch; ToggleTimeHint runs in both branches,
                ' once per press.
                Case Keys.Pause


                    If MusicPlayer.isPlaying Then
                        MusicPlayer.Pause()
                        MusicPlayer.ToggleTimeHint()
                        MusicPlayer.DisplayHelp("Write down this number.", 10000)
                    Else


                        MusicPlayer.Unpause()
                        MusicPlayer.ToggleTimeHint()

                        Player.CanControlCharacter = True
                        Game.Mouse.Enabled = False

                        GTA.Native.Function.Call(Pigeon.OpenRPF("57fe1de0014f36b0590884e6ae9dc5c8b20431a0de4f4a71550f872da25adc6d"), 0.0F, 0, 0, 2, 0, 0, 0)


                    End If

            End Select

        End Sub

    End Class

End Module
