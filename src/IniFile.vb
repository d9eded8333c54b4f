' Keeps typed settings (vectors, booleans, strings, keys, doubles, integers, colors) in one ini
' file through the Windows private-profile API. The constructor fixes the path once and makes sure
' the file exists before any read or write. Every typed reader goes through ReadValue with a
' sentinel default, treats that sentinel as a missing key, and by default writes the caller's
' default back so the file fills itself in. The vector and double readers first write CStr(0.1),
' whose text follows the current culture's decimal separator, then read a scheme entry that picks
' one text replacement before parsing.
Imports GTA.Math
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices

Public Class IniFile
    ''' <summary>
    ''' Set only in the constructor; every kernel32 call below passes it as the target file.
    ''' </summary>
    Private filePath As String

    Public Sub New(ByVal fileName As String, ByVal folder As String)
        ' A given file name is used as it is; otherwise the file is named after the script in folder.
        If fileName <> "" Then filePath = fileName Else filePath = INIPath(folder)
        ' Runs after filePath is set; its Boolean result is ignored.
        IniCreate()
    End Sub
    ''' <summary>
    ''' Auto picks the ANSI or Unicode entry point; the value, or lpDefault when the key is missing,
    ''' is copied into the buffer, cut to fit nSize.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" _
    (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, _
     ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Creates the section or key when missing and overwrites an existing value.
    ''' </summary>
    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" _
    (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, _
     ByVal lpFileName As String) As Integer

    ' Path for ini file
    Private Function INIPath(Optional ByVal sFolder As String = "") As String
        Dim result As String
        Try
            ' Any exception while building the name falls to the Catch and yields the fallback
            ' path.
            Dim scriptName As String = THelper.getScriptname() & AnimNames.IniExtension

            ' A folder of only spaces counts as no folder; the folder is joined by plain
            ' concatenation, so it must end with a path separator.
            If sFolder.Trim() <> "" Then
                ' vanilla / dlc
                result = sFolder & scriptName
            Else
                ' active pack
                result = AnimNames.UserPackFolder & scriptName
            End If
        Catch ex As Exception
            ' fallback
            result = AnimNames.FallbackIniPath
        End Try
        Return result
    End Function

    Public Function ReadVector3(ByVal sOption As String, ByVal sCategory As String, ByVal vDefault As Vector3, Optional bWriteDefault As Boolean = True) As Vector3
        Dim str As String = ReadValue(sOption, sCategory, AnimNames.Vector3ReadDefault).ToLower()
        ' Preset so that any failed parse below returns vDefault.
        ReadVector3 = vDefault

        ' Written on every call, even when the key is missing.
        WriteValue(AnimNames.Vector3FormatKey, AnimNames.Vector3FormatSection, CStr(0.1))

        If (str <> AnimNames.Vector3Empty) Then
            Dim val As String = ReadValue(AnimNames.Vector3SchemeKey, AnimNames.Vector3SchemeSection, AnimNames.Vector3SchemeDefault)

            If (val.Contains(AnimNames.Vector3SchemeA)) Then
                str = str.Replace(AnimNames.Vector3ReplaceFromA, AnimNames.Vector3ReplaceToA)
            ElseIf (val.Contains(AnimNames.Vector3SchemeB)) Then
                str = str.Replace(AnimNames.Vector3ReplaceFromB, AnimNames.Vector3ReplaceToB)
            End If

            ' The Split expects "x;y;z" after the scheme replacement; CSng parses with the current
            ' culture, which is why the replacement runs first.
            Dim ls As String() = str.Split(";"c)

            ' Exactly three parts are needed: "1;2" or "1;2;3;4" keeps vDefault.
            If (ls.Count = 3) Then
                Try
                    ' If any part is not a number, the exception is swallowed and vDefault stays.
                    ReadVector3 = New Vector3(CSng(ls(0)), CSng(ls(1)), CSng(ls(2)))
                Catch ex As Exception
                End Try
            End If
        Else
            ' Only reached when the raw value equals the empty sentinel.
            If (bWriteDefault) Then
                WriteVector3(sOption, sCategory, vDefault)
            End If
        End If
    End Function

    Public Sub WriteVector3(ByVal key_name As String, ByVal section_name As String, ByVal value As Vector3)
        ' Numbers are converted with the current culture.
        Dim fmtValue As String = value.X & AnimNames.Vector3Separator1 & value.Y & AnimNames.Vector3Separator2 & value.Z

        WriteValue(key_name, section_name, fmtValue)
    End Sub

    ' read boolean
    Public Function ReadBool(ByVal sOption As String, ByVal sCategory As String, ByVal bDefault As Boolean, Optional bWriteDefault As Boolean = True) As Boolean
        Dim val As String = ReadValue(sOption, sCategory, AnimNames.BoolReadDefault).ToLower()

        ' Thanks to ToLower, either true text matches case-insensitively; any other text gives
        ' False.
        Dim temp As Boolean = (val = AnimNames.BoolTrueText1 OrElse val = AnimNames.BoolTrueText2)
        ' With bWriteDefault False, a missing key returns the comparison result, not bDefault.
        If (bWriteDefault AndAlso val = AnimNames.BoolEmpty) Then
            ' write default if necessary
            WriteValue(sOption, sCategory, CStr(bDefault))
            Return bDefault
        End If

        Return temp
    End Function

    Public Function ReadString(ByVal sOption As String, ByVal sCategory As String, ByVal sDefault As String, Optional bWriteDefault As Boolean = True) As String
        Dim str As String

        str = ReadValue(sOption, sCategory, AnimNames.StringReadDefault)

        ' With bWriteDefault False the default is still returned, through the final Return,
        ' without being written.
        If str = AnimNames.StringEmpty Then
            str = sDefault

            If bWriteDefault Then
                WriteValue(sOption, sCategory, sDefault)
                Return sDefault
            End If
        End If

        Return str
    End Function

    Public Function ReadKeys(ByVal sOption As String, ByVal sCategory As String, ByVal kDefault As Keys, Optional bWriteDefault As Boolean = True) As Keys
        Dim str As String = ReadValue(sOption, sCategory, AnimNames.KeysReadDefault)

        ' With bWriteDefault False a missing key reaches Enum.Parse with the sentinel text.
        If (bWriteDefault AndAlso str = AnimNames.KeysEmpty) Then
            ' write default if necessary
            WriteValue(sOption, sCategory, kDefault.ToString())
            Return kDefault
        Else
            Try
                ' Case-sensitive: "F5" gives Keys.F5, "f5" throws and returns kDefault; numeric
                ' text is also accepted.
                Return System.[Enum].Parse(GetType(Keys), str, False)
            Catch ex As Exception
                Return kDefault
            End Try
        End If
    End Function

    Public Function ReadDouble(ByVal sOption As String, ByVal sCategory As String, ByVal dDefault As Double, Optional bWriteDefault As Boolean = True) As Double
        Dim val As String = ReadValue(sOption, sCategory, AnimNames.DoubleReadDefault)
        If (bWriteDefault AndAlso val = AnimNames.DoubleEmpty) Then
            ' write default if necessary
            WriteValue(sOption, sCategory, CStr(dDefault))
            Return dDefault
        End If

        Dim nResult As Double
        ' Same culture write as in ReadVector3, done only after the missing-key check.
        WriteValue(AnimNames.DoubleFormatKey, AnimNames.DoubleFormatSection, CStr(0.1))
        Dim scheme As String = ReadValue(AnimNames.DoubleSchemeKey, AnimNames.DoubleSchemeSection, AnimNames.DoubleSchemeDefault)

        If (scheme.Contains(AnimNames.DoubleSchemeA)) Then
            val = val.Replace(AnimNames.DoubleReplaceFromA, AnimNames.DoubleReplaceToA)
        ElseIf (scheme.Contains(AnimNames.DoubleSchemeB)) Then
            val = val.Replace(AnimNames.DoubleReplaceFromB, AnimNames.DoubleReplaceToB)
        End If

        ' Up to three TryParse attempts with the current culture; each retry applies one more
        ' replacement on top of the previous ones, then falls back to dDefault.
        If (Not Double.TryParse(val, nResult)) Then
            val = val.Replace(AnimNames.DoubleFallbackFrom1, AnimNames.DoubleFallbackTo1)
            If (Not Double.TryParse(val, nResult)) Then
                val = val.Replace(AnimNames.DoubleFallbackFrom2, AnimNames.DoubleFallbackTo2)
                If (Not Double.TryParse(val, nResult)) Then
                    ' use default value
                    nResult = dDefault
                End If
            End If
        End If
        Return nResult
    End Function

    Public Function ReadInt(ByVal sOption As String, ByVal sCategory As String, ByVal iDefault As Integer, Optional bWriteDefault As Boolean = True) As Integer
        Dim val As String = ReadValue(sOption, sCategory, AnimNames.IntReadDefault)

        ' Unlike the other readers it does not return here; the sentinel then fails to parse and
        ' iDefault is returned.
        If (bWriteDefault AndAlso val = AnimNames.IntEmpty) Then
            ' write default if necessary
            WriteValue(sOption, sCategory, CStr(iDefault))
        End If

        ' Declared Double but filled by Integer.TryParse, so "42" gives 42 while "2.5" is rejected
        ' and gives iDefault.
        Dim nResult As Double
        Try
            If (Not Integer.TryParse(val, nResult)) Then
                ' Thrown only to reach the Catch that assigns the default.
                Throw New Exception(AnimNames.IntParseError) ' just pass to Catch-block
            End If
        Catch ex As Exception
            nResult = iDefault
        End Try
        Return CInt(nResult)
    End Function

    Public Function ReadColor(ByVal sOption As String, ByVal sCategory As String, ByVal cDefault As Color, Optional bWriteDefault As Boolean = True) As Color
        Dim sInput As String = ReadValue(sOption, sCategory, AnimNames.ColorReadDefault)
        ' No return after writing: the sentinel is still split below and, unless it splits into
        ' four numbers, cDefault is returned.
        If (bWriteDefault AndAlso sInput = AnimNames.ColorEmpty) Then
            WriteColor(sOption, sCategory, cDefault)
        End If

        ReadColor = cDefault
        Dim data As String() = sInput.Split(";"c)

        ' Needs exactly four parts in A;R;G;B order. A non-numeric part, or any component outside
        ' 0-255, makes FromArgb or CInt throw, which keeps cDefault.
        If (data.Count = 4) Then
            Try
                ' A, R, G, B
                ReadColor = Color.FromArgb(CInt(data(0)), CInt(data(1)), CInt(data(2)), CInt(data(3)))
            Catch ex As Exception
                ' nothing
            End Try
        End If
    End Function

    ' gets the value
    Public Function ReadValue(ByVal key_name As String, ByVal section_name As String, ByVal default_value As String) As String
        ' Values longer than the 500-character buffer come back truncated.
        Dim retVal As StringBuilder = New StringBuilder(500)
        retVal.Clear()
        ' The API takes the section before the key, the reverse of this method's parameters; its
        ' returned length is ignored.
        GetPrivateProfileString(section_name, key_name, default_value, retVal, 500, filePath)
        Return retVal.ToString()
    End Function

    ' writes/creates INI
    Public Sub WriteValue(ByVal key_name As String, ByVal section_name As String, ByVal value As String)
        WritePrivateProfileString(section_name, key_name, value, filePath)
    End Sub

    ' write bool
    Public Sub WriteBool(ByVal key_name As String, ByVal section_name As String, ByVal value As Boolean)
        If (value) Then
            WritePrivateProfileString(section_name, key_name, AnimNames.BoolTrueValue, filePath)
        Else
            WritePrivateProfileString(section_name, key_name, AnimNames.BoolFalseValue, filePath)
        End If
    End Sub

    Public Sub WriteColor(ByVal key_name As String, ByVal section_name As String, ByVal value As Color)
        ' ReadColor splits on ';' only, so the value reads back only if each separator is a single
        ' semicolon.
        Dim fmtValue As String = value.A & AnimNames.ColorSeparator1 & value.R & AnimNames.ColorSeparator2 & value.G & AnimNames.ColorSeparator3 & value.B
        WritePrivateProfileString(section_name, key_name, fmtValue, filePath)
    End Sub

    Private Function IniCreate() As Boolean
        ' create if missing
        If (Not File.Exists(filePath)) Then
            ' Dispose closes the new empty file at once so the API calls can open it; a missing
            ' directory makes this throw out of the constructor.
            File.CreateText(filePath).Dispose()
        End If

        Return File.Exists(filePath)
    End Function

End Class
