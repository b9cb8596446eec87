' Stand-in for the game and its .NET script hook (namespace GTA): the members that src/ calls, plus the
' few that a host needs to create scripts, tick them and their timers, and hand them keys, mouse and
' wheel. It records every native call; it models only the natives that src/ names in plain text, and
' any other name answers what the host queued for it, else the default of the type asked for.
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms

Namespace GTA
    Public Class Script
        Public Property Interval As Integer
        Public Event Tick As EventHandler
        Public Event PerFrameDrawing As EventHandler(Of GraphicsEventArgs)
        Public Event KeyUp As EventHandler(Of KeyEventArgs)
        ''' <summary>The key the host holds down; isKeyPressed answers for it alone.</summary>
        Public Shared Property HeldKey As Keys

        Public ReadOnly Property Player As Player
            Get
                Return Game.LocalPlayer
            End Get
        End Property

        Public Function isKeyPressed(ByVal Key As Keys) As Boolean
            Return Key = HeldKey
        End Function

        ''' <summary>Called by the host once a frame.</summary>
        Public Sub DoTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
            RaiseEvent PerFrameDrawing(Me, New GraphicsEventArgs)
        End Sub

        ''' <summary>Called by the host when a key is released.</summary>
        Public Sub DoKeyUp(ByVal Key As Keys)
            RaiseEvent KeyUp(Me, New KeyEventArgs(Key))
        End Sub
    End Class

    Public Class Timer
        Private Shared ReadOnly Timers As New List(Of Timer)
        Private Running As Boolean
        Public Event Tick As EventHandler

        ''' <summary>The host ticks every started timer once a frame, whatever its interval.</summary>
        Public Sub New(ByVal Interval As Integer)
            Timers.Add(Me)
        End Sub

        Public Sub Start()
            Running = True
        End Sub

        Public Sub [Stop]()
            Running = False
        End Sub

        ''' <summary>Called by the host once a frame: every started timer ticks.</summary>
        Public Shared Sub TickAll()
            For Each t As Timer In Timers.ToArray()
                If t.Running Then t.RaiseTick()
            Next
        End Sub

        Private Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Property Key As Keys

        Public Sub New(ByVal Key As Keys)
            Me.Key = Key
        End Sub
    End Class

    Public Structure Vector2
        Public X As Single
        Public Y As Single

        Public Sub New(ByVal X As Single, ByVal Y As Single)
            Me.X = X
            Me.Y = Y
        End Sub
    End Structure

    Public Class Texture
        Public Sub New(ByVal Data As Byte())
        End Sub
    End Class

    Public Class Game
        Public Shared ReadOnly Property Resolution As New Size(1280, 720)
        Public Shared ReadOnly Property LocalPlayer As New Player
        Public Shared ReadOnly Property Mouse As New Mouse
        Public Shared Property TimeScale As Single = 1.0F
    End Class

    Public Class World
        Public Shared Property Weather As Integer
        Public Shared Property CurrentDayTime As TimeSpan = New TimeSpan(12, 0, 0)
        Public Shared Property CurrentDate As Date = New Date(2008, 4, 29)
    End Class

    Public Class Mouse
        Private mEnabled As Boolean
        ''' <summary>The pointer in fractions of the screen, as the host sets it.</summary>
        Public Property Position As PointF = New PointF(0.5F, 0.5F)
        ''' <summary>The buttons the host holds down.</summary>
        Public Property Buttons As MouseButtons
        ''' <summary>What GET_MOUSE_WHEEL reports.</summary>
        Public Property Wheel As Integer

        Public Property Enabled As Boolean
            Get
                Return mEnabled
            End Get
            Set(ByVal value As Boolean)
                mEnabled = value
                Native.Function.Record("Mouse.Enabled = " & value)
            End Set
        End Property

        Public Function isButtonDown(ByVal Button As MouseButtons) As Boolean
            Return (Buttons And Button) = Button
        End Function
    End Class

    Public Class Player
        Public ReadOnly Property Character As New Ped

        Public WriteOnly Property CanControlCharacter As Boolean
            Set(ByVal value As Boolean)
                Native.Function.Record("Player.CanControlCharacter = " & value)
            End Set
        End Property
    End Class

    Public Class Ped
        Public WriteOnly Property FreezePosition As Boolean
            Set(ByVal value As Boolean)
                Native.Function.Record("Ped.FreezePosition = " & value)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return "Ped"
        End Function
    End Class
End Namespace

Namespace GTA.Native
    Public Class Pointer
        Public Property Value As Object

        Public Sub New(ByVal Type As Type)
            If Type.IsValueType Then Value = Activator.CreateInstance(Type)
        End Sub

        Public Shared Widening Operator CType(ByVal p As Pointer) As Integer
            Return CInt(p.Value)
        End Operator

        Public Overrides Function ToString() As String
            Return "ptr"
        End Function
    End Class

    Public Class [Function]
        ''' <summary>Every call so far, one line each; the host reads and clears it.</summary>
        Public Shared ReadOnly Calls As New List(Of String)
        Private Shared ReadOnly Answers As New Dictionary(Of String, Queue(Of Object))
        Private Shared ReadOnly Rnd As New Random()
        Private Shared ReadOnly PlayingSounds As New HashSet(Of Integer)
        Private Shared LastHandle As Integer
        Private Shared LastMouse As PointF = New PointF(0.5F, 0.5F)

        ''' <summary>What the native Name answers from its next call on: each call takes the next
        ''' value, and the last one stays.</summary>
        Public Shared Sub Answer(ByVal Name As String, ParamArray Values() As Object)
            Answers(Name) = New Queue(Of Object)(Values)
        End Sub

        Friend Shared Sub Record(ByVal Line As String)
            Calls.Add(Line)
        End Sub

        Public Shared Sub [Call](ByVal Name As String, ParamArray Arguments() As Object)
            Run(Name, Arguments)
        End Sub

        Public Shared Function [Call](Of T)(ByVal Name As String, ParamArray Arguments() As Object) As T
            Dim Result As Object = Run(Name, Arguments)
            If Result Is Nothing Then Return Nothing
            Return CTypeDynamic(Of T)(Result)
        End Function

        Private Shared Function Run(ByVal Name As String, ByVal Arguments() As Object) As Object
            Record(Name & "(" & String.Join(", ", Arguments.Select(AddressOf Format)) & ")")
            Select Case Name
                Case "GENERATE_RANDOM_INT_IN_RANGE"
                    Arguments(2).Value = Rnd.Next(Arguments(0), Arguments(1))
                Case "GET_TIME_OF_DAY"
                    Arguments(0).Value = World.CurrentDayTime.Hours
                    Arguments(1).Value = World.CurrentDayTime.Minutes
                Case "SET_TIME_OF_DAY"
                    World.CurrentDayTime = New TimeSpan(Arguments(0), Arguments(1), 0)
                Case "GET_CURRENT_DATE"
                    Arguments(0).Value = World.CurrentDate.Day
                    Arguments(1).Value = World.CurrentDate.Month
                Case "GET_MOUSE_WHEEL"
                    Arguments(0).Value = Game.Mouse.Wheel
                Case "GET_MOUSE_INPUT"
                    Dim Position As PointF = Game.Mouse.Position
                    Arguments(0).Value = CInt((Position.X - LastMouse.X) * Game.Resolution.Width)
                    Arguments(1).Value = CInt((Position.Y - LastMouse.Y) * Game.Resolution.Height)
                    LastMouse = Position
                Case "GET_SOUND_ID", "LOAD_TXD", "GET_TEXTURE"
                    LastHandle += 1
                    Return LastHandle
                Case "PLAY_SOUND_FRONTEND"
                    PlayingSounds.Add(Arguments(0))
                Case "STOP_SOUND"
                    PlayingSounds.Remove(Arguments(0))
                Case "HAS_SOUND_FINISHED"
                    Return Not PlayingSounds.Contains(Arguments(0))
                Case "GET_STRING_WIDTH"
                    Return Len(Arguments(0)) / 100.0F
                Case "GET_STRING_WIDTH_WITH_STRING"
                    Return Len(Arguments(1)) / 100.0F
                Case Else
                    Dim Queued As Queue(Of Object) = Nothing
                    If Answers.TryGetValue(Name, Queued) AndAlso Queued.Count > 0 Then
                        Return If(Queued.Count > 1, Queued.Dequeue(), Queued.Peek())
                    End If
            End Select
            Return Nothing
        End Function

        Private Shared Function Format(ByVal Argument As Object) As String
            If TypeOf Argument Is String Then Return """" & Argument & """"
            If TypeOf Argument Is IFormattable Then Return CType(Argument, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Return Convert.ToString(Argument)
        End Function
    End Class
End Namespace
