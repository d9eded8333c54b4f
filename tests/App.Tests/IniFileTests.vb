Imports System.Drawing
Imports System.Windows.Forms
Imports GTA.Math
Imports Xunit

Public Class IniFileTests
    ''' <summary>
    ''' xUnit creates a new class instance for each test, so every test gets its own INI file path.
    ''' </summary>
    Private ReadOnly path As String = IO.Path.Combine(IO.Path.GetTempPath(), "ini-" & Guid.NewGuid().ToString("N") & ".ini")

    <Fact>
    Public Sub ValuesReadBackAsWritten()
        Dim ini As New IniFile(path, "")
        ini.WriteValue("Name", "Main", "Stone suit")
        ini.WriteBool("On", "Main", True)
        ini.WriteValue("Scale", "Main", CStr(2.5))
        ini.WriteValue("Toggle", "Keys", Keys.F7.ToString())
        ini.WriteColor("Tint", "Look", Color.FromArgb(10, 20, 30, 40))
        ini.WriteVector3("Offset", "Look", New Vector3(1.5F, -2, 3))

        ' A second IniFile reads the file from disk, so the values come back from what was written
        ' rather than from the first object.
        Dim again As New IniFile(path, "")
        Assert.Equal("Stone suit", again.ReadString("Name", "Main", "x"))
        Assert.True(again.ReadBool("On", "Main", False))
        ' 2.5 is written with CStr, and the test expects ReadDouble to parse it back to exactly
        ' 2.5.
        Assert.Equal(2.5, again.ReadDouble("Scale", "Main", 0))
        Assert.Equal(Keys.F7, again.ReadKeys("Toggle", "Keys", Keys.None))
        Assert.Equal(Color.FromArgb(10, 20, 30, 40), again.ReadColor("Tint", "Look", Color.Black))
        Assert.Equal(New Vector3(1.5F, -2, 3), again.ReadVector3("Offset", "Look", Vector3.Zero))
    End Sub

    <Fact>
    Public Sub MissingKeyAnswersItsDefaultAndIsWrittenBack()
        Dim ini As New IniFile(path, "")
        Assert.Equal(7, ini.ReadInt("Count", "Main", 7))
        ' ReadString with its last argument False answers "abc" but does not store it. That is why
        ' the same key reads as "" on the next line.
        Assert.Equal("abc", ini.ReadString("Text", "Main", "abc", False))
        Assert.Equal("7", ini.ReadString("Count", "Main", "", False))
        Assert.Equal("", ini.ReadString("Text", "Main", "", False))
    End Sub

    <Fact>
    Public Sub MalformedValuesKeepTheDefault()
        Dim ini As New IniFile(path, "")
        ' The Vector3 has two parts instead of three, 300 is out of range for a color channel, and
        ' "NoSuchKey" is not a Keys name. Each read must fall back to its default.
        ini.WriteValue("Offset", "Look", "1;2")
        ini.WriteValue("Tint", "Look", "1;2;300;4")
        ini.WriteValue("Toggle", "Keys", "NoSuchKey")
        Assert.Equal(New Vector3(9, 9, 9), ini.ReadVector3("Offset", "Look", New Vector3(9, 9, 9)))
        Assert.Equal(Color.Red, ini.ReadColor("Tint", "Look", Color.Red))
        Assert.Equal(Keys.F5, ini.ReadKeys("Toggle", "Keys", Keys.F5))
    End Sub
End Class
