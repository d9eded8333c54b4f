Imports GTA
Imports GTA.Math
Imports GTA.Native

''' <summary>
''' The mod's helper library: natives wrapped in functions, entity, math and file helpers. Its
''' other parts are THelper.*.vb. helpersTick must run first in every tick of the script: it takes
''' the hotkey states of the frame and keeps the helper objects (kept speeds, watched throws, temp
''' effects, info displays, 3D sounds) running.
''' </summary>
Partial Public Module THelper

    Public HUD_selectedPower As Integer

    ''' <summary>
    ''' A single generator for the whole script, handed out by TRandom, so that all callers draw
    ''' from one sequence instead of each creating its own Random.
    ''' </summary>
    Private ReadOnly randomGen As New Random()
    ' Per-tick work of the helper objects; each returns False once it is done.
    Private ReadOnly helperTicks As New List(Of Func(Of Boolean))
    ''' <summary>
    ''' Filled only by reloadEntitiesAround, which replaces it with a new list each time.
    ''' getEntitiesAround hands out copies, so callers can never change this cached list.
    ''' </summary>
    Private entitiesAround As New List(Of Entity)
    ''' <summary>
    ''' Starts at Date.MinValue, so the first reloadEntitiesAround always passes its interval check.
    ''' </summary>
    Private lastEntitiesReload As Date
    ''' <summary>
    ''' Keyed by entity handle: when allowRagdoll last ran for that ped. avoidRagdoll compares its
    ''' time window against this entry, and the entry is overwritten on each allow.
    ''' </summary>
    Private ReadOnly ragdollAllowedAt As New Dictionary(Of Integer, Date)
    ''' <summary>
    ''' Keyed by model hash: a 12 x 2 array per model, holding the drawable and texture of each
    ''' component. snapshotPlayer writes it and restoreUserClothes reads it.
    ''' </summary>
    Private ReadOnly savedClothes As New Dictionary(Of Integer, Integer(,))
    ''' <summary>
    ''' Keyed by model hash: a map from weapon hash to ammo count, written by snapshotPlayer and
    ''' read by restorePedWeapons.
    ''' </summary>
    Private ReadOnly savedWeapons As New Dictionary(Of Integer, Dictionary(Of Integer, Integer))
    ''' <summary>
    ''' Starts at Date.MinValue, so the first helpersTick takes a snapshot at once.
    ''' </summary>
    Private lastPlayerSnapshot As Date

    Public Sub helpersTick()
        hotkeysTick()
        ' Runs backwards so that RemoveAt does not shift entries still to be visited. A callback
        ' added during the loop goes to the end, so it first runs on the next tick.
        For i = helperTicks.Count - 1 To 0 Step -1
            Dim alive As Boolean = False
            Try
                ' If the callback throws, alive stays False. The exception is logged and the
                ' callback is dropped, rather than failing again on every tick.
                alive = helperTicks(i)()
            Catch ex As Exception
                logMsg(getExceptDetailedInfo(ex), True, True, False, "", 0)
            End Try
            If Not alive Then helperTicks.RemoveAt(i)
        Next
        ' The player's own clothes and weapons, kept by model for restoreUserClothes/restorePedWeapons.
        If Now.Subtract(lastPlayerSnapshot).TotalMilliseconds > 1000 Then
            lastPlayerSnapshot = Now
            snapshotPlayer(Game.Player.Character)
        End If
        sound3DTick()
    End Sub

    Public Function TRandom() As Random
        Return randomGen
    End Function

#Region "Entities"
    Public Function Exists(ByVal ent As Entity) As Boolean
        Return ent IsNot Nothing AndAlso ent.Exists()
    End Function

    Public Function isPed(ByVal ent As Entity) As Boolean
        Return TypeOf ent Is Ped AndAlso ent.Exists()
    End Function

    Public Function isVehicle(ByVal ent As Entity) As Boolean
        Return TypeOf ent Is Vehicle AndAlso ent.Exists()
    End Function

    Public Function isObject(ByVal ent As Entity) As Boolean
        Return TypeOf ent Is Prop AndAlso ent.Exists()
    End Function

    ''' <summary>
    ''' Compares handles, so two wrapper objects for the same game entity count as equal. Nothing on
    ''' either side gives False, even when both are Nothing.
    ''' </summary>
    Public Function entityIs(ByVal ent1 As Entity, ByVal ent2 As Entity) As Boolean
        Return ent1 IsNot Nothing AndAlso ent2 IsNot Nothing AndAlso ent1.Handle = ent2.Handle
    End Function

    Public Function entityListContains(ByVal list As List(Of Entity), ByVal handle As Integer) As Boolean
        ' A Nothing list gives False, and Nothing entries are skipped. pedListContains and
        ' propListContains below do the same for their element types.
        Return list IsNot Nothing AndAlso list.Exists(Function(e) e IsNot Nothing AndAlso e.Handle = handle)
    End Function

    Public Function pedListContains(ByVal list As List(Of Ped), ByVal handle As Integer) As Boolean
        Return list IsNot Nothing AndAlso list.Exists(Function(e) e IsNot Nothing AndAlso e.Handle = handle)
    End Function

    Public Function propListContains(ByVal list As List(Of Prop), ByVal handle As Integer) As Boolean
        Return list IsNot Nothing AndAlso list.Exists(Function(e) e IsNot Nothing AndAlso e.Handle = handle)
    End Function

    Public Function blipExists(ByVal blip As Blip) As Boolean
        Return blip IsNot Nothing AndAlso [Function].Call(Of Boolean)(Hash.DOES_BLIP_EXIST, blip.Handle)
    End Function

    ' Everyone in the vehicle, driver included.
    Public Function getVehPassengers(ByVal veh As Vehicle) As List(Of Ped)
        Dim list As New List(Of Ped)
        If Not Exists(veh) Then Return list
        ' Seat -1 is the driver's seat (VehicleSeat.Driver), and 0 to 15 are the passenger seats.
        ' The check for a handle already in the list keeps a ped from being counted twice.
        For seat = -1 To 15
            Dim p As Ped = veh.GetPedOnSeat(CType(seat, VehicleSeat))
            If Exists(p) AndAlso Not pedListContains(list, p.Handle) Then list.Add(p)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Refreshes the list getEntitiesAround returns: peds and/or vehicles within radius of ped, at
    ''' most every minInterval ms and at most maxCount of them, nearest first (-1: no limit).
    ''' </summary>
    Public Sub reloadEntitiesAround(ByVal ped As Ped, ByVal radius As Double, ByVal includePeds As Boolean, ByVal includeVehicles As Boolean, ByVal minInterval As Double, ByVal maxCount As Integer)
        ' If the ped does not exist, or less than minInterval ms have passed, the old list stays
        ' and lastEntitiesReload is not moved. A missing ped therefore never starts a new
        ' interval.
        If Not Exists(ped) OrElse Now.Subtract(lastEntitiesReload).TotalMilliseconds < minInterval Then Exit Sub
        lastEntitiesReload = Now
        Dim list As New List(Of Entity)
        For Each ent In World.GetNearbyEntities(ped.Position, CSng(radius))
            If (includePeds AndAlso isPed(ent)) OrElse (includeVehicles AndAlso isVehicle(ent)) Then list.Add(ent)
        Next
        orderListByDistance(list, ped.Position, True)
        ' A maxCount of 0 leaves an empty list, and a negative one means no limit. Example: 10
        ' entities found with maxCount 3 gives RemoveRange(3, 7), which keeps the three nearest.
        If maxCount >= 0 AndAlso list.Count > maxCount Then list.RemoveRange(maxCount, list.Count - maxCount)
        ' Assigns a fresh list rather than changing the old one, so copies handed out earlier are
        ' unaffected.
        entitiesAround = list
    End Sub

    Public Function getEntitiesAround() As List(Of Entity)
        Return New List(Of Entity)(entitiesAround)
    End Function

    ' Sorts the list in place by distance to pos and returns it.
    Public Function orderListByDistance(ByVal list As List(Of Entity), ByVal pos As Vector3, ByVal ascending As Boolean) As List(Of Entity)
        ' The distances are recomputed on every comparison. Multiplying the comparison by -1
        ' reverses it, giving farthest first. List.Sort is not stable, so entities at equal
        ' distance may come out in either order.
        list.Sort(Function(a, b) a.Position.DistanceTo(pos).CompareTo(b.Position.DistanceTo(pos)) * If(ascending, 1, -1))
        Return list
    End Function

    ''' <summary>
    ''' The entity closest to the line from origin along direction: within radius of the line and
    ''' maxDist along it, not ignored, not the player or what the player holds.
    ''' </summary>
    Public Function getTargetedEntity(ByVal ignore As Entity, ByVal radius As Double, ByVal peds As Boolean, ByVal vehicles As Boolean, ByVal props As Boolean, ByVal ignoredHandles As List(Of Integer), ByVal aliveOnly As Boolean, ByVal origin As Vector3, ByVal direction As Vector3, ByVal visibleOnly As Boolean, ByVal clearLineOnly As Boolean, ByVal skipAttached As Boolean, ByVal maxDist As Double) As Entity
        Dim player As Ped = Game.Player.Character
        Dim dir As Vector3 = Vector3.Normalize(direction)
        Dim best As Entity = Nothing
        ' Starts at radius, so only entities within radius of the line can win. Each accepted
        ' entity lowers the bound, so the result is the one with the smallest perpendicular
        ' offset.
        Dim bestDist As Double = radius
        For Each ent In World.GetNearbyEntities(origin, CSng(maxDist))
            If Not Exists(ent) OrElse entityIs(ent, ignore) OrElse entityIs(ent, player) OrElse ent.IsAttachedTo(player) Then Continue For
            If ignoredHandles IsNot Nothing AndAlso ignoredHandles.Contains(ent.Handle) Then Continue For
            If Not ((peds AndAlso isPed(ent)) OrElse (vehicles AndAlso isVehicle(ent)) OrElse (props AndAlso isObject(ent))) Then Continue For
            If (aliveOnly AndAlso Not ent.IsAlive) OrElse (visibleOnly AndAlso Not ent.IsVisible) OrElse (skipAttached AndAlso ent.IsAttached()) Then Continue For
            Dim toEnt As Vector3 = ent.Position - origin
            ' The projection of the entity's offset onto the unit direction. Zero or negative
            ' means the entity is at or behind the origin.
            Dim along As Double = Vector3.Dot(toEnt, dir)
            If along <= 0 OrElse along > maxDist Then Continue For
            ' The perpendicular distance from the line. Example: origin (0,0,0), direction
            ' (0,1,0), entity at (1,5,0) gives along 5 and off |(1,0,0)| = 1. With radius 2 this
            ' entity qualifies.
            Dim off As Double = (toEnt - dir * CSng(along)).Length()
            If off > bestDist Then Continue For
            ' The raycast runs last, so the costly test is only done for entities that already
            ' beat bestDist.
            If clearLineOnly Then
                Dim ray As RaycastResult = World.Raycast(origin, ent.Position, IntersectOptions.Everything, player)
                ' The ray ignores the player. A ray that hits nothing accepts the entity, and a
                ' ray that first hits anything other than the entity rejects it.
                If ray.DitHitAnything AndAlso Not entityIs(ray.HitEntity, ent) Then Continue For
            End If
            best = ent
            bestDist = off
        Next
        Return best
    End Function

    Public Function getGroundPos(ByVal pos As Vector3) As Vector3
        Dim groundZ As New OutputArgument()
        ' The native's ground height is tried first, keeping the given X and Y. When it fails, a
        ' 1000 m downward ray against the map is tried. If that ray also misses, pos comes back
        ' unchanged.
        If [Function].Call(Of Boolean)(Hash.GET_GROUND_Z_FOR_3D_COORD, pos.X, pos.Y, pos.Z, groundZ, False) Then
            Return New Vector3(pos.X, pos.Y, groundZ.GetResult(Of Single)())
        End If
        Dim ray As RaycastResult = World.Raycast(pos, pos + Vector3.WorldDown * 1000, IntersectOptions.Map)
        Return If(ray.DitHitAnything, ray.HitCoords, pos)
    End Function

    ' Nothing within dist below the entity's bottom (a capsule of the given radius).
    Public Function isEntInAir(ByVal ent As Entity, Optional ByVal dist As Double = 1, Optional ByVal options As IntersectOptions = IntersectOptions.Everything, Optional ByVal radius As Double = 0.5) As Boolean
        If Not Exists(ent) Then Return False
        ' A ped inside a vehicle always counts as not in the air.
        If isPed(ent) AndAlso DirectCast(ent, Ped).IsInVehicle() Then Return False
        Dim bottom As Vector3 = ent.Position + Vector3.WorldDown * (ent.Model.GetDimensions().Z * 0.5F)
        ' A capsule is cast from the entity's center to dist below its bottom, where the bottom is
        ' half the model height down, and the entity itself is excluded. Example: a 2 m tall model
        ' with dist 1 is tested 2 m down from the center.
        Return Not World.RaycastCapsule(ent.Position, bottom + Vector3.WorldDown * CSng(dist), CSng(radius), options, ent).DitHitAnything
    End Function

    ' True unless the velocity (the entity's own when Zero is given) points backwards.
    Public Function isEntMovingFwd(ByVal ent As Entity, ByVal velocity As Vector3) As Boolean
        ' Zero is the sign to use the entity's own velocity. If that is zero too, the dot product
        ' is 0 and the result is True.
        If velocity = Vector3.Zero Then velocity = ent.Velocity
        Dim fwd As Vector3 = HeadingToDirection(ent.Heading)
        ' Only the horizontal parts count. Example: heading 0 gives forward (0,1), and a velocity
        ' of (0,-3,5) gives -3, so the result is False.
        Return velocity.X * fwd.X + velocity.Y * fwd.Y >= 0
    End Function

    ' A spot out of the way to create entities at: dist behind the camera (ahead when not behind) and height up.
    Public Function getCreationPos(ByVal dist As Double, ByVal height As Double, ByVal behind As Boolean) As Vector3
        Dim dir As Vector3 = GameplayCamera.Direction
        ' Pitch is dropped, so the spot stays at the player's height plus height, however far up
        ' or down the camera looks. The distance is measured from the player, not from the camera.
        dir.Z = 0
        dir = Vector3.Normalize(dir)
        If behind Then dir = dir * -1.0F
        Return Game.Player.Character.Position + dir * CSng(dist) + Vector3.WorldUp * CSng(height)
    End Function

    Public Function getPlayerCamDir() As Vector3
        Return GameplayCamera.Direction
    End Function

    Public Function getPlayerCamPos() As Vector3
        Return GameplayCamera.Position
    End Function

    Public Function getEntityBoneCoord(ByVal ent As Entity, ByVal boneIndex As Integer) As Vector3
        Return [Function].Call(Of Vector3)(Hash.GET_WORLD_POSITION_OF_ENTITY_BONE, ent, boneIndex)
    End Function

    Public Function getEntityBoneIndexByName(ByVal ent As Entity, ByVal boneName As String) As Integer
        Return [Function].Call(Of Integer)(Hash.GET_ENTITY_BONE_INDEX_BY_NAME, ent, boneName)
    End Function

    Public Function getPedBoneIndex(ByVal ped As Entity, ByVal boneId As Integer) As Integer
        Return [Function].Call(Of Integer)(Hash.GET_PED_BONE_INDEX, ped, boneId)
    End Function

    Public Sub attachEntToEnt(ByVal ent1 As Entity, ByVal ent2 As Entity, ByVal vertexIndex As Integer, ByVal boneIndex As Integer, ByVal offset As Vector3, ByVal rotation As Vector3, ByVal p9 As Boolean, ByVal softPinning As Boolean, ByVal collision As Boolean, ByVal isPed As Boolean, ByVal fixedRot As Boolean)
        ' The native's argument order differs from this signature: vertexIndex goes after isPed,
        ' and boneIndex goes right after ent2.
        [Function].Call(Hash.ATTACH_ENTITY_TO_ENTITY, ent1, ent2, boneIndex, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, p9, softPinning, collision, isPed, vertexIndex, fixedRot)
    End Sub

    Public Sub attachEntToEntPhysically(ByVal ent1 As Entity, ByVal ent2 As Entity, ByVal bone1 As Integer, ByVal bone2 As Integer, ByVal offset1 As Vector3, ByVal offset2 As Vector3, ByVal rotation As Vector3, ByVal fixedRot As Boolean, ByVal breakForce As Double, ByVal p15 As Boolean, ByVal collision As Boolean, ByVal teleport As Boolean, ByVal p18 As Integer)
        ' Reordered for the native: breakForce goes before fixedRot, and fixedRot goes before p15.
        [Function].Call(Hash.ATTACH_ENTITY_TO_ENTITY_PHYSICALLY, ent1, ent2, bone1, bone2, offset1.X, offset1.Y, offset1.Z, offset2.X, offset2.Y, offset2.Z, rotation.X, rotation.Y, rotation.Z, breakForce, fixedRot, p15, collision, teleport, p18)
    End Sub

    Public Sub applyForceToEnt(ByVal ent As Entity, ByVal force As Vector3, ByVal offset As Vector3, ByVal boneIndex As Integer, ByVal isDirectionRel As Boolean, ByVal ignoreUpVec As Boolean, ByVal isForceRel As Boolean, ByVal p12 As Boolean, ByVal p13 As Boolean)
        ' The native's force-type argument is fixed at 1 here, so callers cannot choose it.
        [Function].Call(Hash.APPLY_FORCE_TO_ENTITY, ent, 1, force.X, force.Y, force.Z, offset.X, offset.Y, offset.Z, boneIndex, isDirectionRel, ignoreUpVec, isForceRel, p12, p13)
    End Sub

    Public Sub setCollision(ByVal ent As Entity, ByVal toggle As Boolean, ByVal keepPhysics As Boolean)
        [Function].Call(Hash.SET_ENTITY_COLLISION, ent, toggle, keepPhysics)
    End Sub

    Public Sub setEntityNoCollisionEntity(ByVal ent1 As Entity, ByVal ent2 As Entity, ByVal thisFrameOnly As Boolean)
        [Function].Call(Hash.SET_ENTITY_NO_COLLISION_ENTITY, ent1, ent2, thisFrameOnly)
    End Sub

    Public Sub setEntPos(ByVal ent As Entity, ByVal pos As Vector3, ByVal clearArea As Boolean)
        [Function].Call(Hash.SET_ENTITY_COORDS, ent, pos.X, pos.Y, pos.Z, False, False, False, clearArea)
    End Sub

    Public Sub setEntRotation(ByVal ent As Entity, ByVal rot As Vector3, ByVal order As Integer, ByVal p5 As Boolean)
        [Function].Call(Hash.SET_ENTITY_ROTATION, ent, rot.X, rot.Y, rot.Z, order, p5)
    End Sub

    Public Sub setEntMaxSpeed(ByVal ent As Entity, ByVal speed As Double)
        [Function].Call(Hash.SET_ENTITY_MAX_SPEED, ent, speed)
    End Sub

    Public Sub setEntityProofs(ByVal ent As Entity, ByVal bullet As Boolean, ByVal fire As Boolean, ByVal explosion As Boolean, ByVal collision As Boolean, ByVal melee As Boolean, ByVal p6 As Boolean, ByVal p7 As Boolean, ByVal drown As Boolean)
        [Function].Call(Hash.SET_ENTITY_PROOFS, ent, bullet, fire, explosion, collision, melee, p6, p7, drown)
    End Sub

    ' Releases the entity to the game after delay ms (deleted instead when deleteIt).
    Public Sub MarkAsNoLongerNeeded(ByVal ent As Entity, ByVal delay As Integer, ByVal deleteIt As Boolean)
        Dim due As Date = Now.AddMilliseconds(delay)
        ' The callback returns True to keep waiting until due. It then acts once, and only if the
        ' entity still exists, and returns False so that helpersTick removes it. A delay of 0 or
        ' less acts on the next helpersTick, not at once.
        helperTicks.Add(Function()
                            If Now < due Then Return True
                            If Exists(ent) Then
                                If deleteIt Then ent.Delete() Else [Function].Call(Hash.SET_ENTITY_AS_NO_LONGER_NEEDED, ent)
                            End If
                            Return False
                        End Function)
    End Sub
#End Region

#Region "Peds"
    ' The ragdoll is allowed (and recorded, see avoidRagdoll) before it is started.
    Public Sub setPedToRagdoll(ByVal ped As Entity, ByVal time1 As Integer, ByVal time2 As Integer, ByVal ragdollType As Integer, ByVal abortIfInjured As Boolean, ByVal abortIfDead As Boolean, ByVal forceScriptControl As Boolean)
        If Not Exists(ped) Then Exit Sub
        ' Recorded first, so that an avoidRagdoll call within its time window does not switch the
        ' ragdoll back off.
        allowRagdoll(ped)
        [Function].Call(Hash.SET_PED_TO_RAGDOLL, ped, time1, time2, ragdollType, abortIfInjured, abortIfDead, forceScriptControl)
    End Sub

    Public Sub allowRagdoll(ByVal ped As Entity)
        ragdollAllowedAt(ped.Handle) = Now
        [Function].Call(Hash.SET_PED_CAN_RAGDOLL, ped, True)
    End Sub

    ''' <summary>
    ''' Called every tick: the ped cannot ragdoll unless a ragdoll was allowed or started through
    ''' these helpers within the last time ms. Dead peds are left alone when skipDead.
    ''' </summary>
    Public Sub avoidRagdoll(ByVal ped As Ped, ByVal time As Integer, ByVal cancelRunning As Boolean, ByVal skipDead As Boolean)
        If Not Exists(ped) OrElse (skipDead AndAlso ped.IsDead) Then Exit Sub
        Dim allowed As Date
        ' Example: with time 2000, a ragdoll allowed 1500 ms ago keeps ragdoll permitted, while
        ' one allowed 2500 ms ago (or never) disables it.
        If ragdollAllowedAt.TryGetValue(ped.Handle, allowed) AndAlso Now.Subtract(allowed).TotalMilliseconds < time Then Exit Sub
        [Function].Call(Hash.SET_PED_CAN_RAGDOLL, ped, False)
        ' Clearing the tasks at once is what ends a ragdoll that is already running. Without
        ' cancelRunning, only new ragdolls are blocked.
        If cancelRunning AndAlso ped.IsRagdoll Then [Function].Call(Hash.CLEAR_PED_TASKS_IMMEDIATELY, ped)
    End Sub

    ' Called every tick: keeps the ped out of the game's free-fall (skydive) state.
    Public Sub avoidFallAnimsTick(ByVal ped As Ped)
        If Exists(ped) AndAlso [Function].Call(Of Boolean)(Hash.IS_PED_IN_PARACHUTE_FREE_FALL, ped) Then [Function].Call(Hash.CLEAR_PED_TASKS, ped)
    End Sub

    Public Sub applyDamageToPed(ByVal ped As Entity, ByVal damage As Integer, ByVal armorFirst As Integer)
        ' Any nonzero armorFirst becomes True for the native.
        [Function].Call(Hash.APPLY_DAMAGE_TO_PED, ped, damage, armorFirst <> 0)
    End Sub

    ' Damage dealt by attacker (never to itself).
    Public Sub damagePedAux(ByVal ped As Entity, ByVal amount As Integer, ByVal attacker As Entity)
        ' Amounts of 0 or less are ignored. attacker serves only the self-damage check; it is not
        ' passed to applyDamageToPed.
        If Not Exists(ped) OrElse amount <= 0 OrElse entityIs(ped, attacker) Then Exit Sub
        applyDamageToPed(ped, amount, 0)
    End Sub

    ' Damage scale by the target's toughness: 1 for an ordinary ped (200 health).
    Public Function targetDamCoef(ByVal ped As Entity) As Double
        If Not Exists(ped) Then Return 1.0
        ' Example: MaxHealth 400 gives 2, while 100 or 50 both give the floor of 0.5. A missing
        ' ped gives 1.
        Return System.Math.Max(0.5, ped.MaxHealth / 200.0)
    End Function

    ' Force scale by size: 1 for a car-sized entity, more for smaller ones, less for bigger ones.
    Public Function getMassCoef(ByVal ent As Entity) As Double
        Dim d As Vector3 = ent.Model.GetDimensions()
        Dim volume As Double = System.Math.Abs(d.X * d.Y * d.Z)
        If volume <= 0 Then Return 1.0
        ' The reference is 13.5 cubic units, so 4.5 x 2 x 1.5 gives 1. A 0.6 x 0.6 x 1.8 ped gives
        ' about 20.8, clamped to 2. A 12 x 3 x 3.5 model gives about 0.107. The result always lies
        ' in 0.1 to 2, and a zero volume gives 1.
        Return System.Math.Min(2.0, System.Math.Max(0.1, 13.5 / volume))
    End Function

    Public Function isCop(ByVal ped As Entity) As Boolean
        Dim pedType As Integer = [Function].Call(Of Integer)(Hash.GET_PED_TYPE, ped)
        Return pedType = 6 OrElse pedType = 27
    End Function

    Public Sub clearEntityLastDamageEntity(ByVal ent As Entity)
        [Function].Call(Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, ent)
    End Sub

    Public Function hasEntityBeenDamagedByEnt(ByVal ent As Entity, ByVal attacker As Entity, ByVal p2 As Integer) As Boolean
        ' Any nonzero p2 becomes True for the native.
        Return [Function].Call(Of Boolean)(Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY, ent, attacker, p2 <> 0)
    End Function

    Public Function hasEntClearLOSToEnt(ByVal ent1 As Entity, ByVal ent2 As Entity, ByVal traceType As Integer) As Boolean
        Return [Function].Call(Of Boolean)(Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY, ent1, ent2, traceType)
    End Function

    Public Sub clearPedProps(ByVal ped As Ped)
        [Function].Call(Hash.CLEAR_ALL_PED_PROPS, ped)
    End Sub

    ' Clothes (drawable, texture of the 12 components) and weapons of the player, kept by model.
    Private Sub snapshotPlayer(ByVal ped As Ped)
        If Not Exists(ped) Then Exit Sub
        Dim clothes(11, 1) As Integer
        For c = 0 To 11
            clothes(c, 0) = [Function].Call(Of Integer)(Hash.GET_PED_DRAWABLE_VARIATION, ped, c)
            clothes(c, 1) = [Function].Call(Of Integer)(Hash.GET_PED_TEXTURE_VARIATION, ped, c)
        Next
        ' Keyed by model, so each character model keeps its own latest snapshot. It is overwritten
        ' on every snapshot of that model.
        savedClothes(ped.Model.Hash) = clothes
        Dim weapons As New Dictionary(Of Integer, Integer)
        ' Every WeaponHash value is queried. Only the weapons the ped has are stored, each with
        ' its ammo.
        For Each w As WeaponHash In [Enum].GetValues(GetType(WeaponHash))
            ' The hash as the signed 32-bit value natives take.
            Dim id As Integer = CInt(If(CLng(w) > Integer.MaxValue, CLng(w) - 4294967296L, CLng(w)))
            If [Function].Call(Of Boolean)(Hash.HAS_PED_GOT_WEAPON, ped, id, False) Then weapons(id) = [Function].Call(Of Integer)(Hash.GET_AMMO_IN_PED_WEAPON, ped, id)
        Next
        savedWeapons(ped.Model.Hash) = weapons
    End Sub

    Public Sub restoreUserClothes(ByVal ped As Ped, ByVal modelHash As Integer)
        Dim clothes As Integer(,) = Nothing
        If Not savedClothes.TryGetValue(modelHash, clothes) Then
            ' With no snapshot for this model, the ped gets the default components instead.
            [Function].Call(Hash.SET_PED_DEFAULT_COMPONENT_VARIATION, ped)
            Exit Sub
        End If
        For c = 0 To 11
            ' Each of the 12 components is set from the saved drawable and texture, with palette
            ' 0.
            [Function].Call(Hash.SET_PED_COMPONENT_VARIATION, ped, c, clothes(c, 0), clothes(c, 1), 0)
        Next
    End Sub

    Public Sub restorePedWeapons(ByVal ped As Ped, ByVal modelHash As Integer)
        Dim weapons As Dictionary(Of Integer, Integer) = Nothing
        If Not savedWeapons.TryGetValue(modelHash, weapons) Then Exit Sub
        For Each w In weapons
            ' Gives back each saved weapon with its saved ammo. Weapons the ped has that are not
            ' in the snapshot are left as they are.
            [Function].Call(Hash.GIVE_WEAPON_TO_PED, ped, w.Key, w.Value, False, False)
        Next
    End Sub
#End Region

#Region "Vehicles and world"
    Public Sub setVehOutOfControl(ByVal veh As Entity, ByVal killDriver As Boolean, ByVal explodeOnImpact As Boolean)
        [Function].Call(Hash.SET_VEHICLE_OUT_OF_CONTROL, veh, killDriver, explodeOnImpact)
    End Sub

    ' Dents the vehicle at the world position pos.
    Public Sub damageVehicleVisual(ByVal veh As Entity, ByVal pos As Vector3, ByVal damage As Double, ByVal radius As Double, ByVal p4 As Double, ByVal focusOnModel As Double, ByVal p6 As Double)
        If Not isVehicle(veh) Then Exit Sub
        ' The native takes a position relative to the vehicle, so the world position is converted
        ' first. Any nonzero focusOnModel becomes True.
        Dim offset As Vector3 = veh.GetOffsetFromWorldCoords(pos)
        [Function].Call(Hash.SET_VEHICLE_DAMAGE, veh, offset.X, offset.Y, offset.Z, damage, radius, focusOnModel <> 0)
    End Sub

    ' A rope between two points (see RopeManager.CreateRopeBetween).
    Public Function createRope(ByVal pos1 As Vector3, ByVal pos2 As Vector3, ByVal distanceCoef As Double, ByVal forcedDist As Double, ByVal bActivatePhysics As Boolean) As Rope
        Return New RopeManager().CreateRopeBetween(pos1, pos2, distanceCoef, forcedDist, bActivatePhysics)
    End Function

    Public Function fireSingleBullet(ByVal origin As Vector3, ByVal target As Vector3, ByVal owner As Entity, ByVal p3 As Integer, ByVal speed As Integer, ByVal damage As Integer, ByVal pureAccuracy As Boolean, ByVal audible As Boolean, ByVal invisible As Boolean, ByVal p9 As Boolean) As Boolean
        Const WEAPON_PISTOL As Integer = 453432689
        ' The weapon is always the constant above, and speed goes last in the native's order. The
        ' function returns True whatever the native does.
        [Function].Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, origin.X, origin.Y, origin.Z, target.X, target.Y, target.Z, damage, pureAccuracy, WEAPON_PISTOL, owner, audible, invisible, speed)
        Return True
    End Function
#End Region

#Region "Math"
    ' Heading in degrees: 0 faces north (+Y), 90 west.
    Public Function directionToHeading(ByVal direction As Vector3) As Double
        ' Example: (0,1) gives 0, (-1,0) gives 90, and (1,0) gives atan2(-1,0) = -90, which the
        ' next line wraps to 270.
        Dim h As Double = System.Math.Atan2(-direction.X, direction.Y) * 180.0 / System.Math.PI
        Return If(h < 0, h + 360.0, h)
    End Function

    Public Function HeadingToDirection(ByVal heading As Double) As Vector3
        Dim rad As Double = heading * System.Math.PI / 180.0
        ' The inverse of directionToHeading on the ground plane. Example: heading 90 gives (-1, 0,
        ' 0).
        Return New Vector3(CSng(-System.Math.Sin(rad)), CSng(System.Math.Cos(rad)), 0)
    End Function

    ' Rotation (X pitch, Y roll, Z yaw, degrees) to a unit direction.
    Public Function RotationToDirection(ByVal rotation As Vector3) As Vector3
        Dim pitch As Double = rotation.X * System.Math.PI / 180.0
        Dim yaw As Double = rotation.Z * System.Math.PI / 180.0
        ' Roll (Y) is ignored. Abs keeps the horizontal part pointing along the yaw even for a
        ' pitch beyond ±90. Example: rotation (30,0,0) gives (0, 0.866, 0.5).
        Dim flat As Double = System.Math.Abs(System.Math.Cos(pitch))
        Return New Vector3(CSng(-System.Math.Sin(yaw) * flat), CSng(System.Math.Cos(yaw) * flat), CSng(System.Math.Sin(pitch)))
    End Function

    Public Function directionToRotation(ByVal direction As Vector3, ByVal roll As Double) As Vector3
        ' Pitch comes from the vertical part against the horizontal length, roll is passed
        ' through, and yaw comes from directionToHeading. Example: (0,1,1) gives pitch 45 and yaw
        ' 0.
        Dim pitch As Double = System.Math.Atan2(direction.Z, System.Math.Sqrt(direction.X * direction.X + direction.Y * direction.Y)) * 180.0 / System.Math.PI
        Return New Vector3(CSng(pitch), CSng(roll), CSng(directionToHeading(direction)))
    End Function
#End Region

#Region "Files"
    ' The mod assembly's name.
    Public Function getScriptname() As String
        Return Reflection.Assembly.GetExecutingAssembly().GetName().Name
    End Function

    ' The mod's folder, relative to the game folder.
    Public Function modFilesFolder() As String
        ' A relative path, so it resolves against the process's current directory.
        Return "scripts/" & getScriptname() & "/"
    End Function

    Public Sub createModsFolder()
        IO.Directory.CreateDirectory(modFilesFolder())
    End Sub

    ''' <summary>
    ''' Writes msg to a log file in the mod's folder (fileName, or the script name with .log):
    ''' appended or replacing the file, with the time first when stamped, also notified on screen
    ''' when shown. maxLines > 0 keeps only the last maxLines lines. A failing log is ignored.
    ''' </summary>
    Public Sub logMsg(ByVal msg As String, ByVal stamped As Boolean, ByVal append As Boolean, ByVal shown As Boolean, ByVal fileName As String, ByVal maxLines As Integer)
        Try
            ' Runs on every call. CreateDirectory does nothing when the folder already exists.
            createModsFolder()
            Dim path As String = modFilesFolder() & If(fileName <> "", fileName, getScriptname() & ".log")
            ' A message that contains line breaks writes several lines, and each of them counts
            ' toward maxLines.
            Dim line As String = If(stamped, Now.ToString("yyyy-MM-dd HH:mm:ss") & " ", "") & msg & Environment.NewLine
            If append Then IO.File.AppendAllText(path, line) Else IO.File.WriteAllText(path, line)
            If maxLines > 0 Then
                Dim lines As String() = IO.File.ReadAllLines(path)
                ' After each write, the whole file is read back. Example: maxLines 100 with 103
                ' lines skips the first 3 and rewrites the last 100.
                If lines.Length > maxLines Then IO.File.WriteAllLines(path, lines.Skip(lines.Length - maxLines))
            End If
        Catch
        End Try
        ' Outside the Try, so the notification still appears when writing the file failed.
        If shown Then UI.Notify(msg)
    End Sub

    Public Function getExceptDetailedInfo(ByVal ex As Exception) As String
        Dim info As New Text.StringBuilder()
        ' Walks the InnerException chain, outermost first, giving the type, the message and any
        ' stack trace of each.
        While ex IsNot Nothing
            info.AppendLine(ex.GetType().FullName & ": " & ex.Message)
            If ex.StackTrace IsNot Nothing Then info.AppendLine(ex.StackTrace)
            ex = ex.InnerException
        End While
        Return info.ToString()
    End Function

    ' Lowercase hex MD5 of the text's UTF-8 bytes.
    Public Function GetMD5Hashs1(ByVal text As String) As String
        Using md5 = Security.Cryptography.MD5.Create()
            ' "x2" gives two lowercase hex digits per byte, so the result is always 32 characters
            ' long.
            Return String.Concat(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function
#End Region

End Module
