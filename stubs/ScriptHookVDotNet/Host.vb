' Stand-in of the game's script host: loads the mod's assembly, creates its scripts, runs frames in real time,
' reads the host commands (stdin, or Run() in tests) and prints what the game would show.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math

Namespace ScriptHost
    Partial Public Class Host
        Public Shared Property Current As Host
        Public ReadOnly Property Scripts As New List(Of Script)
        Public ReadOnly Property Errors As New List(Of Exception)
        Public Property Echo As Boolean
        Public Property Screen As New List(Of String)
        Public Property Quitting As Boolean
        Private ReadOnly out As New Text.StringBuilder()
        Private ReadOnly commands As New ConcurrentQueue(Of String)
        Private ReadOnly typed As New Queue(Of String), keyEvents As New Queue(Of KeyValuePair(Of String, Keys))
        Private ReadOnly releaseKeys As New List(Of Keys), releaseControls As New List(Of Integer)
        Private frameStart As DateTime = Now, waitUntil As DateTime, ticksLeft, tickDepth As Integer, live, aborted As Boolean
        Private controlsEnum As Type

        Public Sub New(gameFolder As String)
            IO.Directory.CreateDirectory(gameFolder)
            Environment.CurrentDirectory = gameFolder
            Current = Me
            Create("ped", Joaat("player_zero"), New Vector3(0, 0, 1), 0)
        End Sub

        Friend Shared ReadOnly Property W As Host
            Get
                Return If(Current, New Host(Environment.CurrentDirectory))
            End Get
        End Property

        Public ReadOnly Property Output As String
            Get
                Return out.ToString()
            End Get
        End Property

        Public ReadOnly Property Player As EntityState
            Get
                Return Ent(PlayerHandle)
            End Get
        End Property

        Public Function Find(handle As Integer) As EntityState
            Return Ent(handle)
        End Function

        Public Sub Load(assembly As Assembly)
            Dim types As Type()
            Try
                types = assembly.GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
            End Try
            controlsEnum = types.FirstOrDefault(Function(t) t.IsEnum AndAlso t.Name = "controls")
            For Each t In types.Where(Function(x) x.IsClass AndAlso Not x.IsAbstract AndAlso x.IsSubclassOf(GetType(Script)) AndAlso x.GetConstructor(Type.EmptyTypes) IsNot Nothing)
                Try
                    Scripts.Add(DirectCast(Activator.CreateInstance(t), Script))
                Catch ex As TargetInvocationException
                    Report(ex.InnerException)
                End Try
            Next
        End Sub

        ' Runs the command lines in real time, frame by frame, until all are applied and their waits are over.
        Public Sub Run(ParamArray lines() As String)
            For Each l In lines
                commands.Enqueue(l)
            Next
            Do
                Frame()
            Loop While Not Quitting AndAlso (Not commands.IsEmpty OrElse ticksLeft > 0 OrElse Now < waitUntil OrElse releaseKeys.Count + releaseControls.Count > 0)
            If Quitting Then Quit() Else ShowScreen(False)
        End Sub

        Public Sub Quit()
            Quitting = True
            If aborted Then Return
            aborted = True
            For Each s In Scripts
                Try
                    s.Raise("aborted")
                Catch ex As Exception
                    Report(ex)
                End Try
            Next
            ShowScreen(True)
        End Sub

        Public Sub Print(line As String)
            out.AppendLine(line)
            If Echo Then Console.WriteLine(line)
        End Sub

        Private Sub Report(ex As Exception)
            Errors.Add(ex)
            Print("error: " & ex.GetType().Name & ": " & ex.Message)
        End Sub

        Private Sub Frame()
            NextFrame()
            tickDepth += 1
            Try
                While keyEvents.Count > 0
                    Dim ev = keyEvents.Dequeue()
                    For Each s In Scripts
                        Try
                            s.Raise(ev.Key, New KeyEventArgs(ev.Value Or Modifiers()))
                        Catch ex As Exception When Not TypeOf ex Is ScriptAbort
                            Report(ex)
                        End Try
                    Next
                End While
                For Each s In Scripts.ToList()
                    If (Now - s.LastTick).TotalMilliseconds < s.Interval Then Continue For
                    s.LastTick = Now
                    Try
                        s.Raise("tick")
                    Catch ex As Exception When Not TypeOf ex Is ScriptAbort
                        Report(ex)
                    End Try
                Next
            Catch ex As ScriptAbort
            Finally
                tickDepth -= 1
            End Try
        End Sub

        Private Function Modifiers() As Keys
            Dim m As Keys = Keys.None
            If HeldKeys.Overlaps({Keys.ShiftKey, Keys.LShiftKey, Keys.RShiftKey}) Then m = m Or Keys.Shift
            If HeldKeys.Overlaps({Keys.ControlKey, Keys.LControlKey, Keys.RControlKey}) Then m = m Or Keys.Control
            If HeldKeys.Overlaps({Keys.Menu, Keys.LMenu, Keys.RMenu}) Then m = m Or Keys.Alt
            Return m
        End Function

        Private Class ScriptAbort
            Inherits Exception
        End Class

        ' Script.Wait: frames pass (input applied, world moved, screen printed) without ticking the scripts.
        Friend Sub WaitFor(ms As Integer)
            Dim [until] = Now.AddMilliseconds(ms)
            Do
                NextFrame()
                If Quitting AndAlso tickDepth > 0 Then Throw New ScriptAbort()
            Loop While Now < [until]
        End Sub

        ' Ends the current frame (its screen printed if changed) and begins the next one.
        Private Sub NextFrame()
            ShowScreen(True)
            ' Each frame here lasts at least 20 ms, so frames are paced at a fixed rate of at most
            ' about 50 per second, while the game's frame time follows its rendering load; dt is
            ' the measured length of the frame, so motion still scales with real time.
            Dim pause = 20 - (Now - frameStart).TotalMilliseconds
            If pause > 0 Then Thread.Sleep(CInt(pause))
            Dim dt = CSng((Now - frameStart).TotalSeconds)
            frameStart = Now
            PrevControls = New HashSet(Of Integer)(Controls)
            Disabled.Clear()
            For Each k In releaseKeys
                HeldKeys.Remove(k)
                keyEvents.Enqueue(New KeyValuePair(Of String, Keys)("keyup", k))
            Next
            For Each c In releaseControls
                Controls.Remove(c)
            Next
            releaseKeys.Clear() : releaseControls.Clear()
            If ticksLeft > 0 Then ticksLeft -= 1
            Dim line As String = Nothing
            While ticksLeft = 0 AndAlso Now >= waitUntil AndAlso Not Quitting AndAlso commands.TryDequeue(line)
                If line Is Nothing Then
                    Quitting = True
                ElseIf Apply(line) Then
                    Exit While
                End If
            End While
            StepWorld(dt)
        End Sub

        ' Prints the frame's screen when it differs from the last one shown; a frame's end clears its items.
        Private Sub ShowScreen(frameEnd As Boolean)
            Notes.RemoveAll(Function(n) n.Until <= Now)
            Dim lines As New List(Of String)
            If Subtitle IsNot Nothing AndAlso Subtitle.Until > Now Then lines.Add(Subtitle.Text)
            lines.AddRange(Notes.Select(Function(n) n.Text))
            lines.AddRange(Help.Select(Function(h) "help: " & h))
            lines.AddRange(Texts.Select(Function(t) "text: " & t))
            If Not lines.SequenceEqual(Screen) Then lines.ForEach(AddressOf Print)
            Screen = lines
            If frameEnd Then Help.Clear() : Texts.Clear() : Drawn.Clear()
        End Sub

        ' Applies one command line; True when it pressed something for this frame (the next command waits a frame).
        Private Function Apply(line As String) As Boolean
            Dim p = line.Trim().Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If p.Length = 0 OrElse p(0).StartsWith("#") Then Return False
            Dim N = Function(i As Integer) Single.Parse(p(i), CultureInfo.InvariantCulture)
            Dim V = Function(i As Integer) New Vector3(N(i), N(i + 1), N(i + 2))
            Try
                Select Case p(0).ToLowerInvariant()
                    Case "key", "keydown"
                        Dim k = CType([Enum].Parse(GetType(Keys), p(1), True), Keys)
                        HeldKeys.Add(k)
                        keyEvents.Enqueue(New KeyValuePair(Of String, Keys)("keydown", k))
                        If p(0) = "key" Then releaseKeys.Add(k) : Return True
                    Case "keyup"
                        Dim k = CType([Enum].Parse(GetType(Keys), p(1), True), Keys)
                        HeldKeys.Remove(k)
                        keyEvents.Enqueue(New KeyValuePair(Of String, Keys)("keyup", k))
                    Case "control", "controldown"
                        Dim c = ControlId(p(1))
                        Controls.Add(c)
                        If p(0) = "control" Then releaseControls.Add(c) : Return True
                    Case "controlup"
                        Controls.Remove(ControlId(p(1)))
                    Case "wait" : waitUntil = Now.AddMilliseconds(N(1))
                    Case "ticks" : ticksLeft = CInt(N(1))
                    Case "spawn"
                        Dim model = If(p.Length > 5, If(Integer.TryParse(p(5), Nothing), CInt(p(5)), Joaat(p(5))), Joaat(p(1)))
                        Print("spawned " & p(1) & " " & Create(p(1), model, V(2), 0).Handle)
                    Case "wall"
                        Dim s = Create("prop", Joaat("wall" & nextHandle), V(1), 0)
                        s.Size = V(4) : ModelSizes(s.Model) = s.Size
                        Print("spawned wall " & s.Handle)
                    Case "player" : Player.Position = V(1) : Player.Velocity = Vector3.Zero
                    Case "aim" : Aim = V(1)
                    Case "type" : typed.Enqueue(line.Trim().Substring(4).Trim())
                    Case "ini" : WriteIni(p(1), p(2), p(3), String.Join(" ", p.Skip(4)))
                    Case "state" : PrintState()
                    Case "quit" : Quitting = True
                    Case Else : Print("error: unknown command: " & line)
                End Select
            Catch ex As Exception
                Print("error: bad command: " & line & " (" & ex.Message & ")")
            End Try
            Return False
        End Function

        Private Function ControlId(name As String) As Integer
            Dim c As Integer
            If Integer.TryParse(name, c) Then Return c
            If controlsEnum Is Nothing Then Throw New ArgumentException("the mod has no controls enum")
            Return CInt([Enum].Parse(controlsEnum, name, True))
        End Function

        ' Game.GetUserInput: the on-screen keyboard is modal, so it waits for the next command; a `type` line answers it.
        Friend Function TypedAnswer() As String
            If typed.Count > 0 Then Return typed.Dequeue()
            Dim l As String = Nothing
            While Not commands.TryPeek(l) AndAlso live
                Thread.Sleep(10)
            End While
            If l IsNot Nothing AndAlso (l.Trim() & " ").StartsWith("type ", StringComparison.OrdinalIgnoreCase) AndAlso commands.TryDequeue(l) Then Return l.Trim().Substring(4).Trim()
            Return ""
        End Function

        Private Sub WriteIni(file As String, section As String, key As String, value As String)
            Dim path = IO.Path.Combine(Environment.CurrentDirectory, file)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            Dim lines = If(IO.File.Exists(path), IO.File.ReadAllLines(path).ToList(), New List(Of String))
            Dim inSec = False, found = -1, i = 0
            For i = 0 To lines.Count - 1
                Dim t = lines(i).Trim()
                If t.StartsWith("[") Then
                    If inSec Then Exit For
                    inSec = String.Equals(t.Trim("["c, "]"c).Trim(), section, StringComparison.OrdinalIgnoreCase)
                    If inSec Then found = i
                ElseIf inSec AndAlso t.Contains("=") AndAlso String.Equals(t.Split("="c)(0).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    lines(i) = key & "=" & value
                    IO.File.WriteAllLines(path, lines)
                    Return
                End If
            Next
            If found < 0 Then lines.Add("[" & section & "]") : i = lines.Count
            lines.Insert(i, key & "=" & value)
            IO.File.WriteAllLines(path, lines)
        End Sub

        Private Sub PrintState()
            For Each e In Entities
                Dim parts As New List(Of String) From {"state:", If(e.Size <> Vector3.Zero, "wall", e.Kind), e.Handle.ToString()}
                If e.Handle = PlayerHandle Then parts.Add("player")
                parts.Add("model=" & e.Model)
                parts.Add("pos=" & e.Position.ToString().Replace(" ", ","))
                parts.Add("health=" & e.Health & "/" & e.MaxHealth)
                parts.Add(If(e.Health > 0, "alive", "dead"))
                If e.AttachedTo <> 0 Then parts.Add("attached=" & e.AttachedTo)
                If e.Vehicle <> 0 Then parts.Add("vehicle=" & e.Vehicle)
                If e.RagdollUntil > Now Then parts.Add("ragdoll")
                If Not e.Visible Then parts.Add("invisible")
                If e.Clipset IsNot Nothing Then parts.Add("clipset=" & e.Clipset)
                For Each c In e.Anims
                    parts.Add("clip=" & c.Key & "@" & c.Value.Phase.ToString("0.00", CultureInfo.InvariantCulture))
                Next
                Print(String.Join(" ", parts))
            Next
            For Each r In Ropes
                Print("state: rope " & r.Key & " tied=" & String.Join(",", r.Value))
            Next
            If ScriptCam.HasValue Then Print("state: script camera pos=" & ScriptCam.Value.ToString().Replace(" ", ","))
        End Sub

        Public Shared Function Main(args As String()) As Integer
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(s, e) If(New AssemblyName(e.Name).Name = "ScriptHookVDotNet2", GetType(Host).Assembly, Nothing)
            Dim dll = If(args.Length > 0, Path.GetFullPath(args(0)), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.dll"))
            Dim h As New Host(Environment.CurrentDirectory) With {.Echo = True, .live = True}
            Try
                h.Load(Assembly.LoadFrom(dll))
            Catch ex As Exception
                h.Report(ex)
                Return 1
            End Try
            Dim reader As New Thread(Sub()
                                         Dim l As String
                                         Do
                                             l = Console.ReadLine()
                                             h.commands.Enqueue(l)
                                         Loop While l IsNot Nothing
                                     End Sub) With {.IsBackground = True}
            reader.Start()
            Do Until h.Quitting
                h.Frame()
            Loop
            h.Quit()
            Return 0
        End Function
    End Class
End Namespace
