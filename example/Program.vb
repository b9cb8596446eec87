' The example host: it does the part of the game's script hook. Run in the game folder, it loads
' GaltaLia.dll, creates every script class in it, then reads commands from standard input, one a line,
' and after each prints the native calls that it made (see README).
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports GTA

Module Program
    Private Declare Sub joySetState Lib "libwinmm.so" (ByVal Buttons As Integer, ByVal POV As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal Z As Integer, ByVal R As Integer)
    Private ReadOnly Scripts As New List(Of Script)
    Private LastTick As String

    Sub Main()
        Dim Library As Assembly = Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GaltaLia.dll"))
        For Each ScriptType As Type In Library.GetTypes()
            If ScriptType.IsSubclassOf(GetType(Script)) AndAlso Not ScriptType.IsAbstract Then
                Scripts.Add(CType(Activator.CreateInstance(ScriptType, True), Script))
                Console.WriteLine("script " & ScriptType.FullName)
            End If
        Next
        Print()
        Dim Line As String = Console.ReadLine()
        While Line IsNot Nothing
            Run(Line.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
            Line = Console.ReadLine()
        End While
    End Sub

    Private Sub Run(ByVal Words() As String)
        If Words.Length = 0 Then Return
        Console.WriteLine("> " & String.Join(" ", Words))
        LastTick = Nothing
        Select Case Words(0)
            Case "key"
                Dim Key As Keys = [Enum].Parse(GetType(Keys), Words(1), True)
                Script.HeldKey = Key
                Tick()
                Script.HeldKey = Keys.None
                For Each s As Script In Scripts
                    Guard(s, Sub() s.DoKeyUp(Key))
                Next
                Print()
            Case "mouse"
                Game.Mouse.Position = New PointF(Val(Words(1)), Val(Words(2)))
                Tick()
            Case "click"
                Game.Mouse.Buttons = MouseButtons.Left
                Tick()
                Game.Mouse.Buttons = MouseButtons.None
                Tick()
            Case "wheel"
                Game.Mouse.Wheel = CInt(Words(1))
                Tick()
                Game.Mouse.Wheel = 0
            Case "joy"
                joySetState(CInt(Words(1)), 65535, 32767, 32767, 32767, 32767)
                Tick()
                joySetState(0, 65535, 32767, 32767, 32767, 32767)
                Tick()
            Case "tick"
                For i As Integer = 1 To If(Words.Length > 1, CInt(Words(1)), 1)
                    Tick()
                Next
            Case "weather"
                World.Weather = CInt(Words(1))
            Case "time"
                World.CurrentDayTime = New TimeSpan(CInt(Words(1)), CInt(Words(2)), 0)
            Case "answer"
                Native.Function.Answer(Words(1), Words.Skip(2).ToArray())
            Case Else
                Console.WriteLine("unknown command " & Words(0))
        End Select
        Flush()
    End Sub

    ''' <summary>One frame, about 16 ms: the timers, then every script. A tick that made the same
    ''' calls as the one before is counted, not printed again.</summary>
    Private Sub Tick()
        Print()
        GTA.Timer.TickAll()
        For Each s As Script In Scripts
            Guard(s, AddressOf s.DoTick)
        Next
        Dim Made As String = String.Join(Environment.NewLine, Native.Function.Calls)
        Native.Function.Calls.Clear()
        If Made = LastTick Then
            Repeats += 1
        Else
            Flush()
            If Made <> "" Then Console.WriteLine(Made)
            LastTick = Made
        End If
        Threading.Thread.Sleep(16)
    End Sub

    Private Repeats As Integer

    Private Sub Flush()
        If Repeats > 0 Then Console.WriteLine("(the same " & Repeats & " more ticks)")
        Repeats = 0
    End Sub

    Private Sub Print()
        For Each c As String In Native.Function.Calls
            Console.WriteLine(c)
        Next
        Native.Function.Calls.Clear()
    End Sub

    ''' <summary>As the hook does, a script's error is reported and the game goes on.</summary>
    Private Sub Guard(ByVal s As Script, ByVal Action As Action)
        Try
            Action()
        Catch e As Exception
            Print()
            Console.WriteLine("error in " & s.GetType().Name & ": " & e.ToString())
        End Try
    End Sub
End Module
