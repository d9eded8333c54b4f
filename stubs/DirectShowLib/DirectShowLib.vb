' Stand-in of DirectShowLib (the DirectShow media renderer) for MediaPlayer: no COM and no sound output.
' FilterGraph renders a WAV file (duration read by NAudio.Core), runs its position on the clock at
' its rate and keeps volume (hundredths of dB, -10000..0) and balance (-10000..10000).
Imports System.Runtime.InteropServices
Imports NAudio.Wave

Namespace DirectShowLib

    <Flags>
    Public Enum AMSeekingSeekingFlags
        NoPositioning = 0
        AbsolutePositioning = 1
        RelativePositioning = 2
        IncrementalPositioning = 3
        PositioningBitsMask = 3
        SeekToKeyFrame = 4
        ReturnTime = 8
        Segment = 16
        NoFlush = 32
    End Enum

    Public Class DsLong
        Private ReadOnly Value As Long

        Public Sub New(ByVal Value As Long)
            Me.Value = Value
        End Sub

        Public Function ToInt64() As Long
            Return Value
        End Function

        Public Shared Widening Operator CType(ByVal l As Long) As DsLong
            Return New DsLong(l)
        End Operator
    End Class

    Public NotInheritable Class DsError
        Public Shared Sub ThrowExceptionForHR(ByVal hr As Integer)
            If hr < 0 Then Marshal.ThrowExceptionForHR(hr)
        End Sub
    End Class

    Public Interface IGraphBuilder
        Function RenderFile(ByVal lpcwstrFile As String, ByVal lpcwstrPlayList As String) As Integer
    End Interface

    Public Interface IMediaControl
        Function Run() As Integer
        Function Pause() As Integer
        Function [Stop]() As Integer
    End Interface

    Public Interface IBasicAudio
        Function put_Volume(ByVal lVolume As Integer) As Integer
        Function get_Volume(ByRef plVolume As Integer) As Integer
        Function put_Balance(ByVal lBalance As Integer) As Integer
        Function get_Balance(ByRef plBalance As Integer) As Integer
    End Interface

    Public Interface IMediaSeeking
        Function SetPositions(ByVal pCurrent As DsLong, ByVal dwCurrentFlags As AMSeekingSeekingFlags, ByVal pStop As DsLong, ByVal dwStopFlags As AMSeekingSeekingFlags) As Integer
    End Interface

    Public Interface IMediaPosition
        Function get_Duration(ByRef plength As Double) As Integer
        Function get_CurrentPosition(ByRef pllTime As Double) As Integer
        Function put_Rate(ByVal dRate As Double) As Integer
    End Interface

    Public Class FilterGraph
        Implements IGraphBuilder, IMediaControl, IBasicAudio, IMediaSeeking, IMediaPosition

        Private Const E_INVALIDARG As Integer = &H80070057
        Private Const E_FILENOTFOUND As Integer = &H80070002
        Private Const VFW_E_UNSUPPORTED_STREAM As Integer = &H8004022B

        Private duration As Double
        Private stopTime As Double
        Private basePosition As Double
        Private runStart As Date
        Private running As Boolean
        Private rate As Double = 1
        Private volume As Integer
        Private balance As Integer

        ' Seconds played: the position held at the last run, pause, seek or rate change plus the time run since.
        Private Function Position() As Double
            If Not running Then Return basePosition
            Return System.Math.Min(stopTime, basePosition + (Now - runStart).TotalSeconds * rate)
        End Function

        Private Sub HoldPosition()
            basePosition = Position()
            runStart = Now
        End Sub

        ''' <summary>
        ''' A file that exists but is not WAV gives VFW_E_UNSUPPORTED_STREAM and keeps the duration
        ''' of any earlier file, whereas DirectShow would build a graph for any format it has
        ''' filters for.
        ''' </summary>
        Public Function RenderFile(ByVal lpcwstrFile As String, ByVal lpcwstrPlayList As String) As Integer Implements IGraphBuilder.RenderFile
            If Not IO.File.Exists(lpcwstrFile) Then Return E_FILENOTFOUND
            Try
                Using reader As New WaveFileReader(lpcwstrFile)
                    duration = reader.TotalTime.TotalSeconds
                End Using
            Catch ex As Exception
                Return VFW_E_UNSUPPORTED_STREAM
            End Try
            stopTime = duration
            Return 0
        End Function

        Public Function Run() As Integer Implements IMediaControl.Run
            If Not running Then runStart = Now
            running = True
            Return 0
        End Function

        Public Function Pause() As Integer Implements IMediaControl.Pause
            basePosition = Position()
            running = False
            Return 0
        End Function

        Public Function [Stop]() As Integer Implements IMediaControl.Stop
            Return Pause()
        End Function

        Public Function put_Volume(ByVal lVolume As Integer) As Integer Implements IBasicAudio.put_Volume
            If lVolume < -10000 OrElse lVolume > 0 Then Return E_INVALIDARG
            volume = lVolume
            Return 0
        End Function

        Public Function get_Volume(ByRef plVolume As Integer) As Integer Implements IBasicAudio.get_Volume
            plVolume = volume
            Return 0
        End Function

        Public Function put_Balance(ByVal lBalance As Integer) As Integer Implements IBasicAudio.put_Balance
            If lBalance < -10000 OrElse lBalance > 10000 Then Return E_INVALIDARG
            balance = lBalance
            Return 0
        End Function

        Public Function get_Balance(ByRef plBalance As Integer) As Integer Implements IBasicAudio.get_Balance
            plBalance = balance
            Return 0
        End Function

        ' Positions in 100 ns units, as DirectShow's media time.
        Private Shared Function Seek(ByVal time As Double, ByVal value As DsLong, ByVal flags As AMSeekingSeekingFlags) As Double
            ' Only the positioning bits are read. IncrementalPositioning keeps the old time here,
            ' whereas DirectShow reads it as a stop time relative to the current position. The
            ' ReturnTime flag is ignored and nothing is written back, unlike DirectShow.
            Select Case flags And AMSeekingSeekingFlags.PositioningBitsMask
                Case AMSeekingSeekingFlags.AbsolutePositioning : Return value.ToInt64() / 10000000.0
                Case AMSeekingSeekingFlags.RelativePositioning : Return time + value.ToInt64() / 10000000.0
            End Select
            Return time
        End Function

        Public Function SetPositions(ByVal pCurrent As DsLong, ByVal dwCurrentFlags As AMSeekingSeekingFlags, ByVal pStop As DsLong, ByVal dwStopFlags As AMSeekingSeekingFlags) As Integer Implements IMediaSeeking.SetPositions
            HoldPosition()
            basePosition = System.Math.Max(0, System.Math.Min(duration, Seek(basePosition, pCurrent, dwCurrentFlags)))
            stopTime = System.Math.Max(0, System.Math.Min(duration, Seek(stopTime, pStop, dwStopFlags)))
            Return 0
        End Function

        Public Function get_Duration(ByRef plength As Double) As Integer Implements IMediaPosition.get_Duration
            plength = duration
            Return 0
        End Function

        Public Function get_CurrentPosition(ByRef pllTime As Double) As Integer Implements IMediaPosition.get_CurrentPosition
            pllTime = Position()
            Return 0
        End Function

        Public Function put_Rate(ByVal dRate As Double) As Integer Implements IMediaPosition.put_Rate
            If dRate <= 0 Then Return E_INVALIDARG
            HoldPosition()
            rate = dRate
            Return 0
        End Function
    End Class

End Namespace
