Imports Xunit
Imports GaltaLia.Pigeon

''' <summary>Job 19: GtaJoypad polls the pad on its timer.</summary>
<Collection("In process")>
Public Class JoypadTests
    <Fact>
    Public Sub ButtonsLatchUntilAllAreReleasedAndTheDPadAndSticksRaiseEvents()
        ' Pad sets the joypad state and ticks every started timer, so each Pad call is one poll of
        ' this joypad.
        Dim Joypad As New GtaJoypad(0)
        Dim Events As New List(Of String)
        AddHandler Joypad.DPad, Sub(d, s) Events.Add("dpad " & d)
        AddHandler Joypad.Analog_Sticks, Sub(a, v) Events.Add("stick " & a & " " & Math.Round(v, 2))
        AddHandler Joypad.ButtonDown, Sub(b) Events.Add("button " & b)
        ' Each pair is a raw button bit and the game button it should report: 256 is 9, 16 is 5,
        ' 32 is 6, 2 is 2 and 4 is 3.
        For Each Pressed As Integer() In {New Integer() {256, 9}, New Integer() {16, 5}, New Integer() {32, 6}, New Integer() {2, 2}, New Integer() {4, 3}}
            InProcess.Pad(Pressed(0))
            Assert.True(Joypad.IsJoypadButtonPressed(Pressed(1)))
            InProcess.Pad(0)
            Assert.False(Joypad.IsJoypadButtonPressed(Pressed(1)))
        Next
        InProcess.Pad(2)
        ' With button 2 still held, the added bit 4 is not reported: the first button stays
        ' latched until all are released.
        InProcess.Pad(2 + 4)
        Assert.True(Joypad.IsJoypadButtonPressed(GtaJoypad.GameButtons.Button2Pressed))
        Assert.False(Joypad.IsJoypadButtonPressed(GtaJoypad.GameButtons.Button3Pressed))
        InProcess.Pad(2)
        Assert.True(Joypad.IsJoypadButtonPressed(GtaJoypad.GameButtons.Button2Pressed))
        ' D-pad angle 9000 reports right and 18000 reports down; X at 65535 moves stick 0 to 1,
        ' and releasing sends it back to 0.
        InProcess.Pad(0, 9000)
        Assert.True(Joypad.IsJoypadButtonPressed(GtaJoypad.GameButtons.RightPressed))
        Assert.False(Joypad.IsJoypadButtonPressed(GtaJoypad.GameButtons.LeftPressed))
        InProcess.Pad(0, 18000, 65535)
        Assert.False(Joypad.IsJoypadButtonPressed(GtaJoypad.GameButtons.Button2Pressed))
        Assert.True(Joypad.IsJoypadButtonPressed(GtaJoypad.GameButtons.DownPressed))
        InProcess.Pad(0)
        InProcess.Pad(0)
        ' Leading "dpad -1" events, raised before any D-pad press, are dropped before comparing.
        Assert.Equal({"button 9", "button 5", "button 6", "button 2", "button 3", "button 2", "dpad 1", "dpad 2", "stick 0 1", "dpad -1", "stick 0 0"}, Events.SkipWhile(Function(e) e = "dpad -1"))
        Joypad.Clear()
        ' A joypad on index 1 is expected not to see a button set through joySetState.
        Dim Second As New GtaJoypad(1)
        InProcess.Pad(1)
        Assert.False(Second.IsJoypadButtonPressed(GtaJoypad.GameButtons.Button1Pressed))
        InProcess.Pad(0)
        Second.Clear()
    End Sub
End Class
