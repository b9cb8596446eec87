Imports System.IO
Imports Xunit

''' <summary>The tests that call the script's code in this process share the stand-in game, the
''' joypad and the current folder, so they run one at a time.</summary>
<CollectionDefinition("In process", DisableParallelization:=True)>
Public Class InProcess
    Friend Declare Sub joySetState Lib "libwinmm.so" (ByVal Buttons As Integer, ByVal POV As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal Z As Integer, ByVal R As Integer)

    ''' <summary>The joypad reports these buttons, D-pad and X axis on the next poll.</summary>
    Friend Shared Sub Pad(ByVal Buttons As Integer, Optional ByVal POV As Integer = 65535, Optional ByVal X As Integer = 32767)
        joySetState(Buttons, POV, X, 32767, 32767, 32767)
        GTA.Timer.TickAll()
    End Sub

    ''' <summary>A new empty folder made the current one, with these (path, text) files.</summary>
    Friend Shared Function Folder(ParamArray Files() As String) As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "galtalia-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        For i As Integer = 0 To Files.Length - 1 Step 2
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(d, Files(i))))
            File.WriteAllText(Path.Combine(d, Files(i)), Files(i + 1))
        Next
        Environment.CurrentDirectory = d
        Return d
    End Function
End Class
