Imports System.IO
Imports Xunit

''' <summary>Runs the example host in a copy of game/, as a player would, and hands back what it
''' printed. The hidden native names are spelled as the code spells them and named by their caller.</summary>
Public Module Host
    ''' <summary>PlaySong's first hidden call: the song and where it starts.</summary>
    Public Const PlaySongName As String = "d801d6b8c85aaed9d75f6a3595bf025b48ffa67bbdd7ca34e5467b6740625d7e3974024403f5eafb1a8bbea89343b30ab7172dfc9dde9d486717b4e228528593c1006041b438eae1d0b67756328d69ec"
    ''' <summary>PlaySong's second hidden call, read into PlayTime.</summary>
    Public Const PlayTimeName As String = "29e21fc257ee961f7983fc56f27eebf5983e61b70cb07efc84e90f2c41478e2a7352bd6fa175236cc47f71c8d3c3ba67"
    ''' <summary>StopMusic's hidden call.</summary>
    Public Const StopMusicName As String = "3bacb81a87b4011ed8a01f3729e6026a95c8e325a00cfccf072f93ee9c4b3e80"
    ''' <summary>The last call of DrawString.Draw and Hint.Display, with the position and the text.</summary>
    Public Const DrawName As String = "daa39239f20a585f227dc7b39bbfdac3941ce10cb98eac2525b015ae9c90af14320d38fe262c84e4c9552fbcb1f85ec3bc283dc28d9fd875306676ffe14cbe3eac7609b7cd55e6fdee03894c82db8522"
    ''' <summary>DrawString.Draw's hidden call with the text's colour, its alpha fourth.</summary>
    Public Const ColourName As String = "9db50df5380323b345eb6bbe87e115cc6342adb1d4f17ebeafcf48481a6bad25"
    ''' <summary>MainLoop's hidden call for the overlay, the bars and the boxes.</summary>
    Public Const RectName As String = "c44e81919a9600418d293c9b68d63239148870b513be8a92bfebc6b624448c92"
    ''' <summary>MainLoop's hidden call for the background, the particles and the small button.</summary>
    Public Const SpriteName As String = "2aa7f8dc11c4d13b1876f246b9071e1e1266edbd99cbc23c9493577faa2b8ac3"
    ''' <summary>The first hidden call of TogglePlaylist, also made when the radio goes off.</summary>
    Public Const CameraName As String = "57fe1de0014f36b0590884e6ae9dc5c8b20431a0de4f4a71550f872da25adc6d"
    ''' <summary>The answer that confirms one song request and refuses the later ones.</summary>
    Public Const ConfirmOne As String = "answer " & PlaySongName & " 1 0"

    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>The game/ folder of the checkout.</summary>
    Public Function GameFolder() As String
        Dim d As New DirectoryInfo(Bin)
        While Not Directory.Exists(Path.Combine(d.FullName, "game", "scripts", "radio"))
            d = d.Parent
        End While
        Return Path.Combine(d.FullName, "game")
    End Function

    ''' <summary>A fresh copy of game/, with the files given as (path, text) pairs written over it.</summary>
    Public Function NewGame(ParamArray Files() As String) As String
        Dim Target As String = Path.Combine(Path.GetTempPath(), "galtalia-" & Guid.NewGuid().ToString("N"))
        Dim Source As String = GameFolder()
        For Each f As String In Directory.GetFiles(Source, "*", SearchOption.AllDirectories)
            Dim Copy As String = Path.Combine(Target, f.Substring(Source.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(Copy))
            File.Copy(f, Copy)
        Next
        For i As Integer = 0 To Files.Length - 1 Step 2
            Dim Written As String = Path.Combine(Target, Files(i))
            Directory.CreateDirectory(Path.GetDirectoryName(Written))
            File.WriteAllText(Written, Files(i + 1))
        Next
        Return Target
    End Function

    ''' <summary>The host's output for these commands, run in Game (a fresh copy of game/ if left out).</summary>
    Public Function Run(ByVal Commands As String, Optional ByVal Game As String = Nothing) As Output
        Dim Start As New ProcessStartInfo("mono", """" & Path.Combine(Bin, "Example.exe") & """") With {
            .WorkingDirectory = If(Game, NewGame()),
            .UseShellExecute = False,
            .RedirectStandardInput = True,
            .RedirectStandardOutput = True}
        Start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(Start)
            p.StandardInput.Write(Commands.Replace("; ", vbLf) & vbLf)
            p.StandardInput.Close()
            Dim Text As String = p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(120000))
            Return New Output(Text)
        End Using
    End Function

    ''' <summary>The playlists of a game folder in the order that the host lists them, skins left out.</summary>
    Public Function Playlists(ByVal Game As String) As String()
        Return Directory.GetFiles(Path.Combine(Game, "scripts", "radio")).Select(Function(f) Path.GetFileName(f)).Where(Function(f) Not f.ToUpper().Contains("_SKIN") AndAlso f.ToLower().Contains(".xml")).ToArray()
    End Function
End Module

''' <summary>What the host printed, split at each command it echoed.</summary>
Public Class Output
    Public ReadOnly Text As String
    Public ReadOnly Sections As New List(Of String())

    Public Sub New(ByVal Text As String)
        Me.Text = Text
        Dim Lines As New List(Of String)
        For Each Line As String In Text.Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If Line.StartsWith("> ") Then
                Sections.Add(Lines.ToArray())
                Lines.Clear()
            End If
            Lines.Add(Line)
        Next
        Sections.Add(Lines.ToArray())
        Assert.DoesNotContain("error in", Text)
    End Sub

    ''' <summary>The lines printed for the n-th command (0 is the start).</summary>
    Default Public ReadOnly Property Section(ByVal n As Integer) As String()
        Get
            Return Sections(n)
        End Get
    End Property

    ''' <summary>The texts that DrawString.Draw and Hint.Display put on screen in the n-th command.</summary>
    Public Function Texts(ByVal n As Integer) As String()
        Return Sections(n).Where(Function(l) l.StartsWith(DrawName)).Select(AddressOf TextOf).ToArray()
    End Function

    ''' <summary>The text that one call of DrawName puts on screen.</summary>
    Public Shared Function TextOf(ByVal Line As String) As String
        Return Line.Substring(Line.IndexOf("""STRING"", ") + 11).TrimEnd(")"c).Trim(""""c)
    End Function
End Class
