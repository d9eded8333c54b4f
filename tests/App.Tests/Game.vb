Imports System.Reflection
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the mod in the stand-in host as the README's start command does, in a fresh game folder
''' holding the mod's shipped files.
''' </summary>
Public Class Game
    Implements IDisposable

    Public ReadOnly Host As ScriptHost.Host
    Public ReadOnly Folder As String

    Public Sub New(Optional prepare As Action(Of Game) = Nothing)
        Folder = IO.Path.Combine(IO.Path.GetTempPath(), "game-" & Guid.NewGuid().ToString("N"))
        Host = New ScriptHost.Host(Folder)
        Dim shipped As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Game).Assembly.Location), "scripts")
        For Each f In IO.Directory.GetFiles(shipped, "*", IO.SearchOption.AllDirectories)
            Dim target As String = IO.Path.Combine(Folder, "scripts", f.Substring(shipped.Length + 1))
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
            IO.File.Copy(f, target)
        Next
        Run("ini scripts/settings.ini ToggleKey Menu F5")
        If prepare IsNot Nothing Then prepare(Me)
        Host.Load(GetType(AnimationScript).Assembly)
        ' The first run shows the welcome overlay, which Back leaves.
        Run("wait 400", "key Back", "wait 300")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Quit()
        Environment.CurrentDirectory = IO.Path.GetTempPath()
        IO.Directory.Delete(Folder, True)
    End Sub

    Public Sub Run(ParamArray lines() As String)
        Host.Run(lines)
    End Sub

    ''' <summary>True when the check holds on some frame within ms.</summary>
    Public Function Seen(ms As Integer, check As Func(Of Boolean)) As Boolean
        Dim [end] = Now.AddMilliseconds(ms)
        Do
            If check() Then Return True
            Run("ticks 1")
        Loop While Now < [end]
        Return False
    End Function

    Public Function Path(file As String) As String
        Return IO.Path.Combine(Folder, file)
    End Function

    ''' <summary>Reads a value the way the mod writes it (key slot first).</summary>
    Public Function Ini(file As String, section As String, key As String) As String
        Return New IniFile(Path(file), "").ReadString(key, section, "", False)
    End Function

    Public Sub SetIni(file As String, section As String, key As String, value As String)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Path(file)))
        Dim writer As New IniFile(Path(file), "")
        writer.WriteValue(key, section, value)
    End Sub

    ''' <summary>Opens the main menu and selects the item at that position.</summary>
    Public Sub SelectMainItem(index As Integer)
        Run("key F5", "wait 50")
        For i = 1 To index
            Run("key NumPad2")
        Next
        Run("key NumPad5", "wait 300")
    End Sub

    ''' <summary>Does what a licensed reply does: renames the main menu's locked item to the unlocked one.</summary>
    Public Sub Unlock()
        AnimationScript.MainMenu.CurrentPage.findItem(AnimNames.MainItem7Key).name = AnimNames.ek
    End Sub

    ''' <summary>Puts on the first suit of the suits menu (the default one unless the test wrote others), closes the menu.</summary>
    Public Sub WearSuit()
        SelectMainItem(1)
        Run("key NumPad5", "wait 300", "key F5", "wait 50")
    End Sub
End Class

''' <summary>Reaches the mod's private members by name.</summary>
Public Module Members
    Public Const Any As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static

    ''' <summary>The field of the object, or the shared field of AnimationScript given Nothing.</summary>
    Public Function Field(o As Object, name As String) As Object
        Return If(o Is Nothing, GetType(AnimationScript), o.GetType()).GetField(name, Any).GetValue(o)
    End Function

    Public Function Invoke(o As Object, name As String, ParamArray args() As Object) As Object
        Return o.GetType().GetMethod(name, Any).Invoke(o, args)
    End Function
End Module
