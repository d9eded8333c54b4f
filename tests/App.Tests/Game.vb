Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the mod in the stand-in host as the README's start command does, in a fresh game folder.
''' </summary>
Public Class Game
    Public ReadOnly Host As ScriptHost.Host
    Public ReadOnly Folder As String

    Public Sub New(ParamArray settings() As String)
        Folder = IO.Path.Combine(IO.Path.GetTempPath(), "game-" & Guid.NewGuid().ToString("N"))
        Host = New ScriptHost.Host(Folder)
        For Each line In settings
            Host.Run("ini scripts/settings.ini " & line)
        Next
        Host.Load(GetType(AnimationScript).Assembly)
        ' The first run shows the welcome overlay, which Back leaves.
        Host.Run("wait 400", "key Back", "wait 300")
    End Sub

    Public Function Ini(file As String, section As String, key As String) As String
        Return New IniFile(IO.Path.Combine(Folder, file), "").ReadString(key, section, "", False)
    End Function
End Class
