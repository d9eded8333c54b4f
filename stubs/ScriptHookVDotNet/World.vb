' Stand-in of the game: a plain world (no physics, no rendering) and the natives it models, by name.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace ScriptHost
    Public Class Clip
        Public Phase As Single, Speed As Single = 1, Looped As Boolean, Flags As Integer, EndAt As DateTime = DateTime.MaxValue
    End Class

    Public Class ScreenItem
        Public Text As String, [Until] As DateTime
    End Class

    Public Class EntityState
        Public Handle, Model As Integer, Kind As String
        Public Position, Rotation, Velocity, Size As Vector3
        Public Health, MaxHealth As Integer, MaxSpeed As Single
        Public AttachedTo, AttachBone As Integer, AttachOffset, AttachRotation As Vector3
        Public Visible As Boolean = True, Alpha As Integer = 255, Frozen As Boolean, Collision As Boolean = True, Gravity As Boolean = True
        Public CanRagdoll As Boolean = True, RagdollUntil As DateTime
        ' Driven: a script set or pushed the velocity this frame (the ped's own motion waits). Falling: the ped
        ' dropped by gravity in its last frame, as in the game's fall (a ped the script drives is not falling).
        Public Driven, Falling As Boolean
        Public Vehicle, Seat, LastDamager As Integer
        Public Weapon As WeaponHash = WeaponHash.Unarmed
        Public Clipset As String, RunTarget, LookAt As Vector3?
        Public Components As New Dictionary(Of Integer, Integer())
        Public Anims As New Dictionary(Of String, Clip)(StringComparer.OrdinalIgnoreCase)
        Public Broken As New HashSet(Of String)
        Public Shared Function Key(dict As String, clip As String) As String
            Return dict & "/" & clip
        End Function
        Public Function IsPlaying(dict As String, clip As String) As Boolean
            Return Anims.ContainsKey(Key(dict, clip))
        End Function
        Public Function Phase(dict As String, clip As String) As Single
            Dim c As Clip = Nothing
            Return If(Anims.TryGetValue(Key(dict, clip), c), c.Phase, 0)
        End Function
    End Class

    Partial Public Class Host
        Public Const PlayerHandle As Integer = 1
        Friend Shared ReadOnly Rnd As New Random()
        Friend Shared ReadOnly ModelSizes As New Dictionary(Of Integer, Vector3)
        Public ReadOnly Property Entities As New List(Of EntityState)
        ' Ropes by handle: the entities tied to each.
        Public ReadOnly Ropes As New Dictionary(Of Integer, List(Of Integer))
        ' Handles are never reused, not even by a later host in the same process.
        Private Shared nextHandle As Integer = PlayerHandle + 1
        Private nextRope As Integer
        Friend WantedLevel As Integer, FadedOut As Boolean, CamShake As String, CamRelativeHeading As Single, Aim As Vector3?
        Friend Subtitle As ScreenItem, Notes As New List(Of ScreenItem), Help As New List(Of String), Texts As New List(Of String)
        Public ReadOnly Property Drawn As New List(Of String)
        Private textBuf As String = ""
        Friend HeldKeys As New HashSet(Of Keys), Controls As New HashSet(Of Integer), PrevControls As New HashSet(Of Integer), Disabled As New HashSet(Of Integer)
        Friend ReadOnly Started As DateTime = Now

        Friend Function Ent(handle As Integer) As EntityState
            If handle = 0 Then Return Nothing
            Return Entities.Find(Function(e) e.Handle = handle)
        End Function

        Friend Function Wrap(s As EntityState) As Entity
            If s Is Nothing Then Return Nothing
            Select Case s.Kind
                Case "ped" : Return New Ped(s.Handle)
                Case "vehicle" : Return New Vehicle(s.Handle)
                Case Else : Return New Prop(s.Handle)
            End Select
        End Function

        Friend Function Create(kind As String, model As Integer, pos As Vector3, heading As Single) As EntityState
            Dim hp = If(kind = "ped", 200, 1000)
            Dim s As New EntityState With {.Handle = If(Entities.Count = 0, PlayerHandle, nextHandle), .Kind = kind, .Model = model, .Position = pos, .Rotation = New Vector3(0, 0, heading), .Health = hp, .MaxHealth = hp}
            If s.Handle <> PlayerHandle Then nextHandle += 1
            If Not ModelSizes.ContainsKey(model) Then ModelSizes(model) = If(kind = "ped", New Vector3(0.6, 0.6, 1.8), If(kind = "vehicle", New Vector3(2, 4.5, 1.5), New Vector3(1, 1, 1)))
            Entities.Add(s)
            Return s
        End Function

        Friend Sub Remove(handle As Integer)
            Entities.RemoveAll(Function(e) e.Handle = handle)
        End Sub

        Friend Function AddRope() As Integer
            nextRope += 1
            Ropes(nextRope) = New List(Of Integer)
            Return nextRope
        End Function

        Friend Sub Attach(s As EntityState, parent As Integer, bone As Integer, offset As Vector3, rotation As Vector3)
            If parent = s.Handle OrElse Ent(parent) Is Nothing Then Return
            s.AttachedTo = parent : s.AttachBone = bone : s.AttachOffset = offset : s.AttachRotation = rotation : s.RunTarget = Nothing
            Follow(s, 0)
        End Sub

        Friend Sub LeaveVehicle(s As EntityState)
            Dim v = Ent(s.Vehicle)
            s.Vehicle = 0
            If v IsNot Nothing Then s.Position = ToWorld(v, New Vector3(-2, 0, 0.5))
        End Sub

        ' One frame of the world: clips advance, free entities move by their velocity, attached ones follow.
        Friend Sub StepWorld(dt As Single)
            For Each e In Entities.ToList()
                For Each k In e.Anims.Keys.ToList()
                    Dim c = e.Anims(k)
                    If Now >= c.EndAt OrElse (Not c.Looped AndAlso c.Phase >= 1 AndAlso (c.Flags And 2) = 0) Then
                        e.Anims.Remove(k)
                    ElseIf c.Looped Then
                        c.Phase = (c.Phase + dt * c.Speed) Mod 1
                        If c.Phase < 0 Then c.Phase += 1
                    Else
                        c.Phase = System.Math.Min(1, System.Math.Max(0, c.Phase + dt * c.Speed))
                    End If
                Next
                If e.AttachedTo <> 0 OrElse e.Vehicle <> 0 OrElse e.Frozen Then Continue For
                If e.RunTarget.HasValue Then
                    Dim d = e.RunTarget.Value - e.Position
                    d.Z = 0
                    If d.Length() < 1 Then
                        e.RunTarget = Nothing : e.Velocity = Vector3.Zero
                    Else
                        e.Velocity = Vector3.Normalize(d) * 5 : e.Rotation = New Vector3(0, 0, DirectionHeading(d))
                    End If
                ElseIf e.Kind = "ped" Then
                    ' A ped's own motion: in the air it falls, on the ground it stands (the player walks by the move controls).
                    Dim air = HeightAboveGround(e) > 0.01
                    e.Falling = air AndAlso e.Gravity AndAlso Not e.Driven
                    If e.Falling Then
                        e.Velocity -= New Vector3(0, 0, 9.8F * dt)
                    ElseIf Not air AndAlso Not e.Driven AndAlso e.RagdollUntil <= Now Then
                        e.Velocity = If(e.Handle = PlayerHandle, Walk(), Vector3.Zero)
                    End If
                End If
                e.Driven = False
                If e.MaxSpeed > 0 AndAlso e.Velocity.Length() > e.MaxSpeed Then e.Velocity = Vector3.Normalize(e.Velocity) * e.MaxSpeed
                Dim before = e.Position
                e.Position += e.Velocity * dt
                ' A ped does not walk into a wall: a step that takes it into a box from outside keeps only its height change.
                If e.Kind = "ped" AndAlso Not InBox(before) AndAlso InBox(New Vector3(e.Position.X, e.Position.Y, before.Z)) Then
                    e.Position = New Vector3(before.X, before.Y, e.Position.Z) : e.Velocity = New Vector3(0, 0, e.Velocity.Z)
                End If
                Dim floor = GroundZ(e.Position) + If(e.Kind = "ped", 1, 0)
                If e.Velocity.Z < 0 AndAlso e.Position.Z < floor Then e.Position = New Vector3(e.Position.X, e.Position.Y, floor) : e.Velocity = New Vector3(e.Velocity.X, e.Velocity.Y, 0)
            Next
            For Each e In Entities.ToList()
                If e.AttachedTo <> 0 OrElse e.Vehicle <> 0 Then Follow(e, 0)
            Next
        End Sub

        Private Sub Follow(e As EntityState, depth As Integer)
            If e.Vehicle <> 0 Then
                Dim v = Ent(e.Vehicle)
                If v Is Nothing Then e.Vehicle = 0 Else e.Position = v.Position : e.Rotation = v.Rotation : e.Velocity = v.Velocity
                Return
            End If
            Dim p = Ent(e.AttachedTo)
            If p Is Nothing Then e.AttachedTo = 0 : Return
            If depth < 8 AndAlso (p.AttachedTo <> 0 OrElse p.Vehicle <> 0) Then Follow(p, depth + 1)
            e.Position = BonePos(p, e.AttachBone, e.AttachOffset)
            e.Rotation = p.Rotation + e.AttachRotation
            e.Velocity = p.Velocity
        End Sub

        ' The player's walk (1.5 m/s) by the held move controls (32-35: up, down, left, right), relative to the camera.
        Private Function Walk() As Vector3
            Dim f = CamDirection()
            f.Z = 0
            f = Vector3.Normalize(f)
            Dim K = Function(id As Integer) If(Controls.Contains(id), 1.0F, 0F)
            Return Vector3.Normalize(f * (K(32) - K(33)) + New Vector3(f.Y, -f.X, 0) * (K(35) - K(34))) * 1.5F
        End Function

        ' Ground: the plane z = 0 and the tops of the box props (walls) under a point.
        Friend Function GroundZ(pos As Vector3) As Single
            Dim z As Single = 0
            For Each b In Entities
                Dim top = b.Position.Z + b.Size.Z / 2
                If b.Size <> Vector3.Zero AndAlso top <= pos.Z + 0.01 AndAlso top > z AndAlso System.Math.Abs(pos.X - b.Position.X) <= b.Size.X / 2 AndAlso System.Math.Abs(pos.Y - b.Position.Y) <= b.Size.Y / 2 Then z = top
            Next
            Return z
        End Function

        ' A ped's centre over a box's footprint with its body (feet 1 below, head 0.8 above) across the box's height.
        Private Function InBox(p As Vector3) As Boolean
            Return Entities.Any(Function(b) b.Size <> Vector3.Zero AndAlso b.Collision AndAlso System.Math.Abs(p.X - b.Position.X) < b.Size.X / 2 AndAlso System.Math.Abs(p.Y - b.Position.Y) < b.Size.Y / 2 AndAlso p.Z - 1 < b.Position.Z + b.Size.Z / 2 - 0.01 AndAlso p.Z + 0.8 > b.Position.Z - b.Size.Z / 2)
        End Function

        Friend Function HeightAboveGround(s As EntityState) As Single
            Return s.Position.Z - GroundZ(s.Position) - If(s.Kind = "ped", 1, 0)
        End Function

        Friend Function Nearby(Of T As Entity)(pos As Vector3, radius As Single, kind As String) As T()
            Return Entities.Where(Function(e) (kind = "" OrElse e.Kind = kind) AndAlso e.Position.DistanceTo(pos) <= radius).OrderBy(Function(e) e.Position.DistanceTo(pos)).Select(Function(e) DirectCast(Wrap(e), T)).ToArray()
        End Function

        ' Segment (swept by radius) against the ground plane, the boxes (map and objects) and entity spheres of radius 0.5.
        Friend Function Raycast(a As Vector3, b As Vector3, r As Single, opts As IntersectOptions, ignore As Entity) As RaycastResult
            Dim d = b - a, best As Single = 2, n As Vector3, hit As EntityState = Nothing
            Dim map = (opts And IntersectOptions.Map) <> 0, boxes = (opts And 17) <> 0, ents = (opts And 30) <> 0
            Dim ign = If(ignore Is Nothing, -1, ignore.Handle)
            If map AndAlso d.Z < 0 AndAlso a.Z - r >= 0 AndAlso (a.Z - r) / -d.Z <= 1 Then best = (a.Z - r) / -d.Z : n = Vector3.WorldUp
            For Each e In Entities
                If e.Handle = ign OrElse e.AttachedTo = ign OrElse Not e.Collision Then Continue For
                If e.Size <> Vector3.Zero Then
                    If Not boxes Then Continue For
                    Dim tmin As Single = 0, tmax As Single = 1, nb As Vector3, ok = True
                    For i = 0 To 2
                        Dim ai = Comp(a, i), di = Comp(d, i), lo = Comp(e.Position, i) - Comp(e.Size, i) / 2 - r, hi = lo + Comp(e.Size, i) + 2 * r
                        If di = 0 Then
                            If ai < lo OrElse ai > hi Then ok = False
                            Continue For
                        End If
                        Dim t1 = (lo - ai) / di, t2 = (hi - ai) / di
                        If t1 > t2 Then Dim tt = t1 : t1 = t2 : t2 = tt
                        If t1 > tmin Then tmin = t1 : nb = Axis(i, -System.Math.Sign(di))
                        tmax = System.Math.Min(tmax, t2)
                        If tmin > tmax Then ok = False
                    Next
                    If ok AndAlso tmin > 0 AndAlso tmin < best Then best = tmin : n = nb : hit = e
                ElseIf ents Then
                    Dim m = a - e.Position, rr = 0.5F + r, qa = Vector3.Dot(d, d), qb = 2 * Vector3.Dot(m, d), qc = Vector3.Dot(m, m) - rr * rr
                    ' Peds, vehicles and props without a box size are hit here as spheres of
                    ' radius 0.5 around their position, not by the collision models the game uses.
                    Dim disc = qb * qb - 4 * qa * qc
                    If qa = 0 OrElse disc < 0 Then Continue For
                    Dim t = CSng((-qb - System.Math.Sqrt(disc)) / (2 * qa))
                    If t >= 0 AndAlso t < best Then best = t : n = Vector3.Normalize(a + d * t - e.Position) : hit = e
                End If
            Next
            If best > 1 Then Return New RaycastResult()
            Return New RaycastResult With {.DitHitAnything = True, .HitCoords = a + d * best - n * r, .SurfaceNormal = n, .HitEntity = Wrap(hit)}
        End Function

        Private Shared Function Comp(v As Vector3, i As Integer) As Single
            Return If(i = 0, v.X, If(i = 1, v.Y, v.Z))
        End Function

        Private Shared Function Axis(i As Integer, sign As Integer) As Vector3
            Return New Vector3(If(i = 0, sign, 0), If(i = 1, sign, 0), If(i = 2, sign, 0))
        End Function

        ' Rotation in degrees: X pitch, Y roll, Z yaw (heading; 0 faces +Y).
        Friend Shared Function Rotate(v As Vector3, rot As Vector3, Optional inverse As Boolean = False) As Vector3
            Dim k = If(inverse, -System.Math.PI / 180, System.Math.PI / 180)
            Dim Rx = Function(u As Vector3, a As Double) New Vector3(u.X, CSng(u.Y * System.Math.Cos(a) - u.Z * System.Math.Sin(a)), CSng(u.Y * System.Math.Sin(a) + u.Z * System.Math.Cos(a)))
            Dim Ry = Function(u As Vector3, a As Double) New Vector3(CSng(u.X * System.Math.Cos(a) + u.Z * System.Math.Sin(a)), u.Y, CSng(-u.X * System.Math.Sin(a) + u.Z * System.Math.Cos(a)))
            Dim Rz = Function(u As Vector3, a As Double) New Vector3(CSng(u.X * System.Math.Cos(a) - u.Y * System.Math.Sin(a)), CSng(u.X * System.Math.Sin(a) + u.Y * System.Math.Cos(a)), u.Z)
            If inverse Then Return Ry(Rx(Rz(v, rot.Z * k), rot.X * k), rot.Y * k)
            Return Rz(Rx(Ry(v, rot.Y * k), rot.X * k), rot.Z * k)
        End Function

        Friend Shared Function ToWorld(s As EntityState, offset As Vector3) As Vector3
            Return s.Position + Rotate(offset, s.Rotation)
        End Function

        Friend Shared Function ToLocal(s As EntityState, world As Vector3) As Vector3
            Return Rotate(world - s.Position, s.Rotation, True)
        End Function

        Friend Shared Function DirectionHeading(d As Vector3) As Single
            Dim h = System.Math.Atan2(-d.X, d.Y) * 180 / System.Math.PI
            Return CSng(If(h < 0, h + 360, h))
        End Function

        Friend Shared Function DirectionRotation(d As Vector3) As Vector3
            Dim l = d.Length()
            Return New Vector3(CSng(If(l = 0, 0, System.Math.Asin(d.Z / l) * 180 / System.Math.PI)), 0, DirectionHeading(d))
        End Function

        ' Bone positions: a fixed offset from the entity by bone (head up, feet down, hands to the sides).
        Friend Shared Function BonePos(s As EntityState, id As Integer, offset As Vector3) As Vector3
            ' Only the listed head, foot and hand bones have offsets, and they are fixed offsets
            ' from the entity; any other bone id resolves to the entity's own origin, while the
            ' game takes bone positions from the animated skeleton.
            Dim o As Vector3
            Select Case CType(id, Bone)
                Case Bone.SKEL_Head, Bone.IK_Head, Bone.SKEL_Neck_1 : o = New Vector3(0, 0, 0.7)
                Case Bone.SKEL_L_Foot, Bone.IK_L_Foot, Bone.SKEL_R_Foot, Bone.IK_R_Foot : o = New Vector3(0, 0, -0.9)
                Case Bone.SKEL_L_Hand, Bone.IK_L_Hand : o = New Vector3(-0.3, 0, 0)
                Case Bone.SKEL_R_Hand, Bone.IK_R_Hand : o = New Vector3(0.3, 0, 0)
            End Select
            Return ToWorld(s, o + offset)
        End Function

        Friend Shared Function BoneByName(name As String) As Integer
            Dim b As Bone
            Return If([Enum].TryParse(name, True, b), CInt(b), -1)
        End Function

        Friend Shared Function Joaat(name As String) As Integer
            Dim h As ULong = 0
            For Each c In If(name, "").ToLowerInvariant()
                h = (h + AscW(c)) And &HFFFFFFFFUL
                h = (h + (h << 10)) And &HFFFFFFFFUL
                h = h Xor (h >> 6)
            Next
            h = (h + (h << 3)) And &HFFFFFFFFUL
            h = h Xor (h >> 11)
            h = (h + (h << 15)) And &HFFFFFFFFUL
            Return BitConverter.ToInt32(BitConverter.GetBytes(h), 0)
        End Function

        ' Camera: behind and above the player, looking at the point set by `aim` (else the player's forward).
        Friend Function CamPosition() As Vector3
            Dim p = Ent(PlayerHandle), pivot = p.Position + New Vector3(0, 0, 0.7)
            Dim dir = If(Aim.HasValue, Aim.Value - pivot, Rotate(Vector3.RelativeFront, p.Rotation))
            dir.Z = 0
            If dir.Length() = 0 Then dir = Rotate(Vector3.RelativeFront, p.Rotation)
            Return pivot - Vector3.Normalize(dir) * 3 + New Vector3(0, 0, 0.3)
        End Function

        ' Script cameras by handle (their positions); RENDER_SCRIPT_CAMS shows the last one created instead of the gameplay camera.
        Friend ScriptCams As New Dictionary(Of Integer, Vector3), nextCam As Integer, RenderScriptCams As Boolean

        ' The shown script camera's position, Nothing while the gameplay camera is shown.
        Public ReadOnly Property ScriptCam As Vector3?
            Get
                If RenderScriptCams AndAlso ScriptCams.Count > 0 Then Return ScriptCams(ScriptCams.Keys.Max())
                Return Nothing
            End Get
        End Property

        Friend Function CamDirection() As Vector3
            Return If(Aim.HasValue, Vector3.Normalize(Aim.Value - CamPosition()), Rotate(Vector3.RelativeFront, Ent(PlayerHandle).Rotation))
        End Function

        Private Function ControlOn(id As Integer, disabledToo As Boolean, just As Integer) As Boolean
            If Not disabledToo AndAlso Disabled.Contains(id) Then Return False
            If just > 0 Then Return Controls.Contains(id) AndAlso Not PrevControls.Contains(id)
            If just < 0 Then Return PrevControls.Contains(id) AndAlso Not Controls.Contains(id)
            Return Controls.Contains(id)
        End Function

        Friend Function CallNative(hash As Hash, args As InputArgument()) As Object
            Dim Arg = Function(x As Integer) If(x < args.Length AndAlso args(x) IsNot Nothing, args(x).Value, Nothing)
            Dim I = Function(n As Integer) As Integer
                        Dim o = Arg(n)
                        If TypeOf o Is Entity Then Return DirectCast(o, Entity).Handle
                        If o Is Nothing OrElse TypeOf o Is Player OrElse TypeOf o Is String Then Return 0
                        Return CInt(o)
                    End Function
            Dim F = Function(n As Integer) If(TypeOf Arg(n) Is Single OrElse TypeOf Arg(n) Is Integer, CSng(Arg(n)), 0F)
            Dim S = Function(n As Integer) CStr(Arg(n))
            Dim V = Function(n As Integer) New Vector3(F(n), F(n + 1), F(n + 2))
            Dim e = If(Ent(I(0)), New EntityState With {.Health = 0})
            Dim Out = Sub(n As Integer, value As Object)
                          If n < args.Length AndAlso TypeOf args(n) Is OutputArgument Then DirectCast(args(n), OutputArgument).Result = value
                      End Sub
            If hash = Hash.SET_PLAYER_MODEL Then e = Ent(PlayerHandle)
            Select Case hash
                Case Hash._SET_TEXT_ENTRY, Hash._SET_TEXT_COMPONENT_FORMAT : textBuf = ""
                Case Hash._ADD_TEXT_COMPONENT_STRING : textBuf &= S(0)
                Case Hash._DRAW_TEXT : Texts.Add(textBuf) : textBuf = ""
                Case Hash._DISPLAY_HELP_TEXT_FROM_STRING_LABEL : Help.Add(textBuf) : textBuf = ""
                Case Hash.DISPLAY_HELP_TEXT_THIS_FRAME : Help.Add(S(0))
                Case Hash.DRAW_RECT : Drawn.Add(String.Format("rect {0} {1} {2} {3}", F(0), F(1), F(2), F(3)))
                Case Hash.DRAW_SPRITE : Drawn.Add(String.Format("sprite {0}/{1} {2} {3}", S(0), S(1), F(2), F(3)))
                ' In this stub, anim dictionaries and anim sets always count as loaded without any
                ' request, and every component variation counts as valid; in the game,
                ' HAS_ANIM_DICT_LOADED stays false until the dictionary has been requested and
                ' streamed in.
                Case Hash._IS_INPUT_DISABLED, Hash.HAS_ANIM_DICT_LOADED, Hash.HAS_ANIM_SET_LOADED, Hash.IS_PED_COMPONENT_VARIATION_VALID : Return True
                Case Hash.IS_CONTROL_PRESSED : Return ControlOn(I(1), False, 0)
                Case Hash.IS_CONTROL_JUST_PRESSED : Return ControlOn(I(1), False, 1)
                Case Hash.IS_CONTROL_JUST_RELEASED : Return ControlOn(I(1), False, -1)
                Case Hash.IS_DISABLED_CONTROL_PRESSED : Return ControlOn(I(1), True, 0)
                Case Hash.IS_DISABLED_CONTROL_JUST_PRESSED : Return ControlOn(I(1), True, 1)
                Case Hash.IS_DISABLED_CONTROL_JUST_RELEASED : Return ControlOn(I(1), True, -1)
                Case Hash.GET_CONTROL_NORMAL : Return If(ControlOn(I(1), False, 0), 1.0F, 0F)
                Case Hash.GET_DISABLED_CONTROL_NORMAL : Return If(ControlOn(I(1), True, 0), 1.0F, 0F)
                Case Hash.DISABLE_CONTROL_ACTION : Disabled.Add(I(1))
                Case Hash.ENABLE_CONTROL_ACTION : Disabled.Remove(I(1))
                Case Hash.TASK_PLAY_ANIM : e.Anims(EntityState.Key(S(1), S(2))) = New Clip With {.Phase = F(7), .Looped = (I(6) And 1) <> 0, .Flags = I(6), .EndAt = If(I(5) > 0, Now.AddMilliseconds(I(5)), DateTime.MaxValue)}
                Case Hash.IS_ENTITY_PLAYING_ANIM : Return e.IsPlaying(S(1), S(2))
                Case Hash.GET_ENTITY_ANIM_CURRENT_TIME : Return e.Phase(S(1), S(2))
                Case Hash.SET_ENTITY_ANIM_CURRENT_TIME : If e.IsPlaying(S(1), S(2)) Then e.Anims(EntityState.Key(S(1), S(2))).Phase = F(3)
                Case Hash.SET_ENTITY_ANIM_SPEED : If e.IsPlaying(S(1), S(2)) Then e.Anims(EntityState.Key(S(1), S(2))).Speed = F(3)
                Case Hash.STOP_ANIM_TASK : e.Anims.Remove(EntityState.Key(S(1), S(2)))
                Case Hash.CLEAR_PED_TASKS, Hash.CLEAR_PED_TASKS_IMMEDIATELY : e.Anims.Clear() : e.RunTarget = Nothing
                Case Hash.CLEAR_PED_SECONDARY_TASK
                    For Each k In e.Anims.Where(Function(c) (c.Value.Flags And 32) <> 0).Select(Function(c) c.Key).ToList()
                        e.Anims.Remove(k)
                    Next
                Case Hash.SET_PED_MOVEMENT_CLIPSET : e.Clipset = S(1)
                Case Hash.RESET_PED_MOVEMENT_CLIPSET : e.Clipset = Nothing
                Case Hash.SET_PED_TO_RAGDOLL
                    If e.CanRagdoll Then e.RagdollUntil = Now.AddMilliseconds(I(1))
                    Return e.CanRagdoll
                Case Hash.IS_PED_RAGDOLL, Hash.IS_PED_RUNNING_RAGDOLL_TASK : Return e.RagdollUntil > Now
                Case Hash.SET_PED_CAN_RAGDOLL : e.CanRagdoll = I(1) <> 0
                Case Hash.DOES_ENTITY_EXIST : Return Ent(I(0)) IsNot Nothing
                Case Hash.IS_ENTITY_A_PED : Return e.Kind = "ped"
                Case Hash.IS_ENTITY_A_VEHICLE : Return e.Kind = "vehicle"
                Case Hash.IS_ENTITY_AN_OBJECT : Return e.Kind = "prop"
                Case Hash.PLAYER_PED_ID : Return PlayerHandle
                Case Hash.DELETE_ENTITY : Remove(I(0))
                Case Hash.GET_ENTITY_COORDS : Return e.Position
                Case Hash.GET_ENTITY_ROTATION : Return e.Rotation
                Case Hash.GET_ENTITY_VELOCITY : Return e.Velocity
                Case Hash.GET_ENTITY_HEADING : Return e.Rotation.Z
                Case Hash.SET_ENTITY_COORDS, Hash.SET_ENTITY_COORDS_NO_OFFSET : e.Position = V(1)
                Case Hash.SET_ENTITY_ROTATION : e.Rotation = V(1)
                Case Hash.SET_ENTITY_HEADING : e.Rotation = New Vector3(e.Rotation.X, e.Rotation.Y, F(1))
                Case Hash.SET_ENTITY_VELOCITY : e.Velocity = V(1) : e.Driven = True
                ' The force is added straight to the velocity, with no regard for the force type
                ' in the first argument or for the entity's mass, both of which the game takes
                ' into account.
                Case Hash.APPLY_FORCE_TO_ENTITY : e.Velocity += If(I(9) <> 0, Rotate(V(2), e.Rotation), V(2)) : e.Driven = True
                Case Hash.SET_ENTITY_MAX_SPEED : e.MaxSpeed = F(1)
                Case Hash.SET_ENTITY_VISIBLE : e.Visible = I(1) <> 0
                Case Hash.SET_ENTITY_ALPHA : e.Alpha = I(1)
                Case Hash.FREEZE_ENTITY_POSITION : e.Frozen = I(1) <> 0
                Case Hash.SET_ENTITY_COLLISION : e.Collision = I(1) <> 0
                Case Hash.SET_ENTITY_HAS_GRAVITY : e.Gravity = I(1) <> 0
                Case Hash.ATTACH_ENTITY_TO_ENTITY : Attach(e, I(1), I(2), V(3), V(6))
                Case Hash.ATTACH_ENTITY_TO_ENTITY_PHYSICALLY : Attach(e, I(1), I(3), V(7) - V(4), V(10))
                Case Hash.DETACH_ENTITY : e.AttachedTo = 0
                Case Hash.IS_ENTITY_ATTACHED : Return Ent(e.AttachedTo) IsNot Nothing
                Case Hash.IS_ENTITY_ATTACHED_TO_ENTITY : Return e.AttachedTo <> 0 AndAlso e.AttachedTo = I(1) AndAlso Ent(I(1)) IsNot Nothing
                Case Hash.GET_ENTITY_HEALTH : Return e.Health
                Case Hash.GET_ENTITY_MAX_HEALTH : Return e.MaxHealth
                Case Hash.SET_ENTITY_HEALTH : e.Health = I(1)
                Case Hash.APPLY_DAMAGE_TO_PED : e.Health -= I(1)
                Case Hash.REVIVE_INJURED_PED : e.Health = e.MaxHealth
                Case Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY : Return e.LastDamager <> 0 AndAlso e.LastDamager = I(1)
                Case Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY : e.LastDamager = 0
                ' A ped never reports a last damaged bone here; the out value is always 0 and the
                ' call always returns false.
                Case Hash._GET_PED_LAST_DAMAGE_BONE : Out(1, 0) : Return False
                ' The bone id passed in is returned unchanged, whereas the game maps a ped bone id
                ' to a separate skeleton index.
                Case Hash.GET_PED_BONE_INDEX : Return I(1)
                Case Hash.GET_ENTITY_BONE_INDEX_BY_NAME : Return BoneByName(S(1))
                Case Hash.GET_PED_BONE_COORDS : Return BonePos(e, I(1), V(2))
                Case Hash.GET_WORLD_POSITION_OF_ENTITY_BONE : Return BonePos(e, I(1), Vector3.Zero)
                Case Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS : Return ToWorld(e, V(1))
                Case Hash.GET_ENTITY_HEIGHT_ABOVE_GROUND : Return HeightAboveGround(e)
                Case Hash.GET_GROUND_Z_FOR_3D_COORD
                    Out(3, GroundZ(V(0)))
                    ' This always reports success, even where only the z = 0 plane lies below the
                    ' point; in the game the call can return false when no ground is found or
                    ' loaded there.
                    Return True
                Case Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY
                    Dim t = Ent(I(1))
                    Return t IsNot Nothing AndAlso Not Raycast(e.Position, t.Position, 0, IntersectOptions.Map, Wrap(e)).DitHitAnything
                ' No fires exist in this stub, so the call always returns false and never writes a
                ' position.
                Case Hash.GET_CLOSEST_FIRE_POS : Return False
                Case Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS
                    Dim r = Raycast(V(0), V(3), 0, IntersectOptions.Everything, Wrap(Ent(I(9))))
                    Dim t = If(r.DitHitEntity, Ent(r.HitEntity.Handle), Nothing)
                    If t IsNot Nothing Then t.Health -= I(6) : t.LastDamager = I(9)
                Case Hash.SET_PED_COMPONENT_VARIATION : e.Components(I(1)) = {I(2), I(3), I(4)}
                Case Hash.GET_PED_DRAWABLE_VARIATION, Hash.GET_PED_TEXTURE_VARIATION
                    Dim c As Integer() = Nothing
                    Return If(e.Components.TryGetValue(I(1), c), c(If(hash = Hash.GET_PED_DRAWABLE_VARIATION, 0, 1)), 0)
                Case Hash.SET_PED_DEFAULT_COMPONENT_VARIATION : e.Components.Clear()
                Case Hash.SET_PLAYER_MODEL : e.Model = I(1) : e.Components.Clear() : e.Anims.Clear() : e.Clipset = Nothing
                Case Hash.SET_PED_INTO_VEHICLE : e.Vehicle = I(1) : e.Seat = I(2) : e.AttachedTo = 0
                Case Hash.TASK_LEAVE_VEHICLE : LeaveVehicle(e)
                Case Hash.IS_PED_IN_ANY_VEHICLE : Return Ent(e.Vehicle) IsNot Nothing
                Case Hash.GET_VEHICLE_PED_IS_IN : Return If(Ent(e.Vehicle) Is Nothing, 0, e.Vehicle)
                Case Hash.ATTACH_ENTITIES_TO_ROPE, Hash.ATTACH_ROPE_TO_ENTITY
                    If Ropes.ContainsKey(I(0)) Then Ropes(I(0)).Add(I(1)) : If hash = Hash.ATTACH_ENTITIES_TO_ROPE Then Ropes(I(0)).Add(I(2))
                Case Hash.GET_HASH_KEY : Return Joaat(S(0))
                Case Hash.GET_GAMEPLAY_CAM_COORD : Return CamPosition()
                Case Hash.CREATE_CAM
                    nextCam += 1 : ScriptCams(nextCam) = CamPosition()
                    Return nextCam
                Case Hash.SET_CAM_COORD : If ScriptCams.ContainsKey(I(0)) Then ScriptCams(I(0)) = V(1)
                Case Hash.DESTROY_CAM : ScriptCams.Remove(I(0))
                Case Hash.RENDER_SCRIPT_CAMS : RenderScriptCams = CBool(Arg(0))
                Case Hash.GET_GAMEPLAY_CAM_ROT : Return DirectionRotation(CamDirection())
            End Select
            Return Nothing
        End Function
    End Class
End Namespace
