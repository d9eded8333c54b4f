' Runs a staged capture in which the controlled Ped pulls a target toward DecoyVehicleB and then
' holds it as Captive, and later releases it. TryCapture chooses the target, using a vehicle's
' driver when there is one, calls SpawnDecoys and sets CaptureStage to 1. Each UpdateCaptureState
' call then sends a ped target to UpdateApproach and any other entity to UpdateGrappling, and
' calls UpdateCaptive whenever a Captive exists. CaptureStage is the shared step counter: 0 when
' idle, 1 to 4 during the pull, and 101 once PushVictim has made the target the Captive.
' ResetCapture and ReleaseCaptive undo the capture, and CaptureRopes and CaptureRecords keep state
' between calls.
Partial Public Class AnimationScript
    Inherits GTA.Script

    Partial Private Class PedController
        Public Ped As GTA.Ped
        Public Controller As RagdollController
        Public Target As GTA.Entity

        Private AnimPhase As Byte
        Private IsHidden As Boolean

        Private AltVehicle, DecoyVehicleB As GTA.Vehicle
        ''' <summary>
        ''' 0 means no capture. UpdateApproach uses 1 to 4 and 101, and UpdateGrappling uses 1 and
        ''' 2. PushVictim sets 101, and ResetCapture returns it to 0.
        ''' </summary>
        Public CaptureStage As Byte
        ''' <summary>
        ''' The entity being pulled. TryCapture replaces a vehicle with its driver when one exists,
        ''' so isPed on this field chooses between the approach path and the grappling path.
        ''' </summary>
        Private LastKnownTarget As GTA.Entity
        ''' <summary>
        ''' True only when the entity passed to TryCapture exists, is a ped and is not alive.
        ''' ResetCapture and PushVictim then call Kill on the target.
        ''' </summary>
        Private IsRoping As Boolean
        Public Captive As GTA.Entity
        Private LastPartnerTime As Date
        Private CaptureRopes As List(Of GTA.Rope)
        ''' <summary>
        ''' UpdateApproach refreshes this whenever the target's speed is 1 or more.
        ''' </summary>
        Private IdleSince As Date
        ''' <summary>
        ''' When set, the next unforced TryCapture only clears this flag and returns.
        ''' </summary>
        Private IsReleasePending As Boolean
        Private AnimPlayer As THelper.TAnimPlayer
        ''' <summary>
        ''' When set, PushVictim clears it and calls TryHijack(True) once the captive has been
        ''' taken.
        ''' </summary>
        Private IsRetrying As Boolean
        ''' <summary>
        ''' Holds one record per ped as long as records are added only through GetOrCreateRecord.
        ''' Peds are matched with entityIs.
        ''' </summary>
        Private CaptureRecords As List(Of CaptureRecord)
        ''' <summary>
        ''' 0 is the only value that lets StartShootSpikes start.
        ''' </summary>
        Private ShootStage As Byte
        Private LastShootStageTime As Date
        Private ShootTarget As GTA.Entity
        Public Hostage As GTA.Ped

#Region "Handle Cuffing"

        ''' <summary>
        ''' Checks run in a fixed order, and each one ends the call. A target held by Controller is
        ''' released first. Otherwise an existing captive is released. A new capture starts only
        ''' when CaptureStage is 0.
        ''' </summary>
        Public Sub TryCapture(pEnt As GTA.Entity, Optional pForced As Boolean = False)

            If Not Controller.IsTargetFree() Then Controller.ReleaseTarget(False) : Exit Sub

            If THelper.Exists(Captive) Then ReleaseCaptive() : Exit Sub

            ' When CanAct returns True, an unforced call stops here. pForced skips both this check
            ' and the pending-release check.
            If CanAct() AndAlso Not pForced Then Exit Sub
            If IsReleasePending AndAlso Not pForced Then IsReleasePending = False : Exit Sub

            If CaptureStage = 0 Then

                ' A held hostage is released in place of a new capture, and the call ends there.
                If THelper.Exists(Hostage) Then
                    ReleaseHostage()
                    Exit Sub
                End If

                ' Example: a dead ped sets IsRoping to True, while a live ped or any vehicle sets
                ' it to False.
                IsRoping = THelper.Exists(pEnt) AndAlso Not pEnt.IsAlive AndAlso THelper.isPed(pEnt)

                ' Nothing is set up unless SpawnDecoys returns True. If pEnt does not exist,
                ' CaptureStage stays 0 even after the decoys are spawned.
                If SpawnDecoys() Then

                    If THelper.Exists(pEnt) Then

                        LastKnownTarget = pEnt

                        Dim pedCheck As GTA.Ped

                        ' When a vehicle has a driver, the driver becomes the target and takes the
                        ' ped path. An empty vehicle stays the target and is handled by
                        ' UpdateGrappling.
                        If THelper.isVehicle(LastKnownTarget) Then

                            pedCheck = DirectCast(LastKnownTarget, GTA.Vehicle).GetPedOnSeat(GTA.VehicleSeat.Driver)

                            If THelper.Exists(pedCheck) Then LastKnownTarget = pedCheck

                        End If

                        If THelper.isPed(LastKnownTarget) Then

                            AttachDecoysToPed()

                            If LastKnownTarget.IsAlive Then
                                ' The same native call is made with False here, and with True in
                                ' ReleaseCaptive and ResetCapture.
                                GTA.Native.Function.Call(CType(9201271453299690075UL, GTA.Native.Hash), LastKnownTarget, False)
                                THelper.playPainSound(DirectCast(LastKnownTarget, GTA.Ped), THelper.TPainType.pain_long)
                            End If

                        End If

                        CaptureStage = 1

                        ' Both timestamps start here. They drive the 2000 ms limit in UpdateCaptureState
                        ' and the 500 ms idle limit in UpdateApproach.
                        IdleSince = Now
                        LastPartnerTime = Now

                    End If

                End If
            End If
        End Sub

        Private Sub UpdateCaptureState()
            Dim plyDist As Double

            If CaptureStage > 0 Then

                ' Despite its name, plyDist holds milliseconds here. Example: 2100 ms after
                ' TryCapture, the capture is reset before any step runs.
                plyDist = Now.Subtract(LastPartnerTime).TotalMilliseconds
                If plyDist > 2000 Then
                    ResetCapture()
                    Exit Sub
                End If

                If THelper.isPed(LastKnownTarget) Then
                    UpdateApproach()
                Else
                    UpdateGrappling()
                End If

            End If

            ' This check sits outside the CaptureStage test, so a Captive is still updated after
            ' ResetCapture has set the stage back to 0.
            If THelper.Exists(Captive) Then
                UpdateCaptive()
            End If

        End Sub

        ''' <summary>
        ''' Pulls a ped target toward DecoyVehicleB. Stage 1 poses Ped, opens any vehicle the target
        ''' is in and ropes the target. Stages 2 to 4 drive the manacles clip while PushVictim
        ''' pulls. Stage 101 waits for the var_1 clip to end.
        ''' </summary>
        Private Sub UpdateApproach()

            Dim pVel As GTA.Math.Vector3
            Dim plyDist As Double

            Dim psDiff As TimeSpan
            Dim plyDir As GTA.Math.Vector3

            Dim rp As GTA.Rope
            Dim ropeOffset As GTA.Math.Vector3

            Dim iVeh As GTA.Vehicle
            Dim ivCop As GTA.Ped

            pVel = LastKnownTarget.Velocity
            ' If the speed stays under 1 for more than 500 ms after IdleSince, the capture ends.
            ' Any faster movement restarts that clock.
            If pVel.Length() < 1 Then

                psDiff = Now.Subtract(IdleSince)
                plyDist = psDiff.TotalMilliseconds
                If plyDist > 500 Then
                    ResetCapture()
                    Exit Sub
                End If

            Else
                IdleSince = Now

            End If

            ' The direction runs from the decoy to the target. pVel is then reused to hold the
            ' target's position.
            plyDir = GTA.Math.Vector3.Normalize(LastKnownTarget.Position - DecoyVehicleB.Position)
            pVel = LastKnownTarget.Position

            ' ApplyDirection runs only while the target is more than 2 units from the decoy in the
            ' horizontal plane.
            If pVel.DistanceTo2D(DecoyVehicleB.Position) > 2 Then ApplyDirection(plyDir, False)

            If CaptureStage = 1 Then

                ' The first call starts the shove clip. A later call freezes it at speed 1/100 and
                ' time 0.1563 and starts the arm-against-wall clip. The call after that finds both
                ' clips playing and moves to stage 2.
                If Not THelper.anim_isPlayingPedAnim(Ped, eAnimDictionaries._ig.pb2_cations, eAnimClips._ig.pb2_shove, 1) Then
                    THelper.anim_playPedAnim(Ped, eAnimDictionaries._ig.pb2_cations, eAnimClips._ig.pb2_shove, 8, THelper.animFlags.unk2_air, False, 1, 0.156357526779175, True)
                Else

                    THelper.anim_setAnimSpeed(Ped, eAnimDictionaries._ig.pb2_cations, eAnimClips._ig.pb2_shove, 1 / 100)
                    THelper.anim_setAnimTime(Ped, eAnimDictionaries._ig.pb2_cations, eAnimClips._ig.pb2_shove, 0.156357526779175)

                    If Not THelper.anim_isPlayingPedAnim(Ped, eAnimDictionaries._mp_character.dom_arm_against_wall, eAnimClips._mp_character.dom_arm_against_wall, 1) Then
                        THelper.anim_playPedAnim(Ped, eAnimDictionaries._mp_character.dom_arm_against_wall, eAnimClips._mp_character.dom_arm_against_wall, 8, THelper.animFlags.unk5_cuffing, False, 1, 0.111148923635483, True)
                    Else
                        CaptureStage = 2

                        iVeh = DirectCast(LastKnownTarget, GTA.Ped).CurrentVehicle
                        If THelper.Exists(iVeh) Then

                            iVeh.SmashWindow(GTA.VehicleWindow.FrontLeftWindow)
                            iVeh.SmashWindow(GTA.VehicleWindow.FrontRightWindow)
                            ' Windows 6 and 7 are cast from plain integers and wrapped in Try, so
                            ' a failure on them does not stop the pull-out that follows.
                            Try
                                iVeh.SmashWindow(CType(6, GTA.VehicleWindow))
                            Catch
                            End Try
                            Try
                                iVeh.SmashWindow(CType(7, GTA.VehicleWindow))
                            Catch
                            End Try

                            iVeh.BreakDoor(GTA.VehicleDoor.FrontLeftDoor)

                            THelper.playSoundFromEntity(-1, eSounds.cuffing_Veh_pullOut, iVeh, "")

                            ivCop = DirectCast(LastKnownTarget, GTA.Ped)

                            ' Collision calls here pass False, while ResetCapture and
                            ' ReleaseCaptive pass True for their pairs.
                            THelper.setEntityNoCollisionEntity(ivCop, iVeh, False)

                            ' Wait(0) gives up the rest of this frame after the tasks are cleared
                            ' and before the sounds and the effect start.
                            ivCop.Task.ClearAllImmediately()
                            Wait(0)

                            THelper.playPainSound(ivCop, THelper.TPainType.pain_long)

                            THelper.playSoundFromEntity(-1, eSounds.cuffing_pulled_Out, ivCop, game_sound.cuffing_pulled_Out_setname)
                            THelper.ptfx_triggerOnEntity(ivCop, game_VFX.trevor3_out_car_window_impact.asset, game_VFX.trevor3_out_car_window_impact.fx_name, New GTA.Math.Vector3, New GTA.Math.Vector3, 3, 1)

                            With iVeh.Model
                                ' Only helicopters also get setVehOutOfControl.
                                If .IsHelicopter Then
                                    THelper.setVehOutOfControl(iVeh, False, True)
                                End If
                            End With

                        End If

                        THelper.setPedToRagdoll(DirectCast(LastKnownTarget, GTA.Ped), 1000, 1000, 0, True, True, False)
                        PlayCueSound()

                        ' Each end of the rope is placed at a random point around its entity,
                        ' within 0.25 for the decoy and 0.3 for the target, and lifted by up to
                        ' 0.1. ropeOffset is never assigned, so both attach offsets are the zero
                        ' vector.
                        rp = THelper.createRope(DecoyVehicleB.Position.Around(0.25F) + GTA.Math.Vector3.WorldUp * CSng(randomGenerator.NextDouble()) * 0.1F, LastKnownTarget.Position.Around(0.3F) + GTA.Math.Vector3.WorldUp * CSng(randomGenerator.NextDouble()) * 0.1F, 1.3, 0, False)
                        GetChaseState().AttachRope(rp, DecoyVehicleB, LastKnownTarget, 1, 0, ropeOffset, ropeOffset, Nothing, Nothing)
                        ' Tracked so that ClearCaptureRopes can detach and delete it.
                        CaptureRopes.Add(rp)

                    End If
                End If

            ElseIf CaptureStage = 2 Then

                PushVictim(plyDir)

                ' Once the var_4 manacles clip is no longer reported playing, it is set to run
                ' backwards at half speed and stage 3 begins.
                If Not THelper.anim_isPlayingPedAnim(Ped, eAnimDictionaries._ig.pb2_manacles, eAnimClips._ig.pb2_manacles_var_4, 0.175148814916611) Then
                    THelper.anim_setAnimSpeed(Ped, eAnimDictionaries._ig.pb2_manacles, eAnimClips._ig.pb2_manacles_var_4, -1 * 0.5)
                    CaptureStage = 3
                End If

            ElseIf CaptureStage = 3 Then

                ' Stage 3 waits for the reversed clip to pass below time 0.126. It then freezes
                ' the clip there and hands it to a TAnimPlayer for stage 4.
                If THelper.anim_getAnimTime(Ped, eAnimDictionaries._ig.pb2_manacles, eAnimClips._ig.pb2_manacles_var_4) < 0.126 Then

                    CaptureStage = 4
                    THelper.anim_setAnimSpeed(Ped, eAnimDictionaries._ig.pb2_manacles, eAnimClips._ig.pb2_manacles_var_4, 1 / 100)

                    THelper.anim_setAnimTime(Ped, eAnimDictionaries._ig.pb2_manacles, eAnimClips._ig.pb2_manacles_var_4, 0.126)
                    AnimPlayer = New THelper.TAnimPlayer(Ped, eAnimDictionaries._ig.pb2_manacles, eAnimClips._ig.pb2_manacles_var_4, THelper.animFlags.unk5_cuffing, 8, 0.126, "")

                End If

                PushVictim(plyDir)

            ElseIf CaptureStage = 4 Then
                ' Stage 4 loops the clip between times 0.126 and 0.14. It ends only when
                ' PushVictim sets 101 or when a timeout resets the capture.
                AnimPlayer.anim_playRange(Ped, 0.126, 0.14, 0.00025, 0.01)

                PushVictim(plyDir)

            ElseIf CaptureStage = 101 Then

                If Not THelper.anim_isPlayingPedAnim(Ped, eAnimDictionaries._ig.pb2_manacles, eAnimClips._ig.pb2_manacles_var_1, 0.251148670911789) Then
                    ResetCapture()
                End If

            End If

        End Sub

        ''' <summary>
        ''' Handles targets that are not peds. Stage 1 moves Ped until it is within 1.5 of the
        ''' target or touching it. Stage 2 passes the target to Controller.BeginRagdollOn and ends
        ''' the capture at once.
        ''' </summary>
        Private Sub UpdateGrappling()

            Dim plyDist As Double

            Dim plyDir As GTA.Math.Vector3

            plyDir = GTA.Math.Vector3.Normalize(LastKnownTarget.Position - DecoyVehicleB.Position)
            plyDist = LastKnownTarget.Position.DistanceTo2D(DecoyVehicleB.Position)

            If plyDist > 2 Then ApplyDirection(plyDir, False)

            If CaptureStage = 1 Then
                If Ped.Position.DistanceTo(LastKnownTarget.Position) > 1.5 AndAlso Not Ped.IsTouching(LastKnownTarget) Then

                    ' If TryMoveTowardTarget fails, the capture is abandoned.
                    If Not TryMoveTowardTarget(LastKnownTarget.Position) Then
                        ResetCapture()
                    End If

                Else
                    ResetChase()
                    CaptureStage = 2

                End If

            ElseIf CaptureStage = 2 Then

                Controller.BeginRagdollOn(LastKnownTarget, False)
                ResetCapture()

            End If

        End Sub

        ''' <summary>
        ''' direction points from DecoyVehicleB to the target, so -50 times it pulls the target back
        ''' at speed 50. Within 1 m the target becomes Captive and the step becomes 101.
        ''' </summary>
        Private Sub PushVictim(direction As GTA.Math.Vector3)

            Dim forceOffset As GTA.Math.Vector3

            ' The force is applied at the target's Spine2 bone, and its velocity is also set
            ' directly. Example: a direction of (1,0,0) gives a velocity of (-50,0,0).
            THelper.applyForceToEnt(LastKnownTarget, direction * -50, forceOffset, DirectCast(LastKnownTarget, GTA.Ped).GetBoneIndex(GTA.Bone.SKEL_Spine2), False, False, False, False, False)

            LastKnownTarget.Velocity = direction * -50

            If LastKnownTarget.Position.DistanceTo(DecoyVehicleB.Position) < 1 Then
                CaptureStage = 101

                THelper.anim_setAnimSpeed(Ped, eAnimDictionaries._ig.pb2_manacles, eAnimClips._ig.pb2_manacles_var_1, 1)

                ' The velocity is zeroed so the target stops at the decoy and does not overshoot
                ' it.
                LastKnownTarget.Velocity = GTA.Math.Vector3.Zero

                Captive = LastKnownTarget
                ' A roped target is killed here, so the IsAlive check below skips the task clear
                ' and the sound.
                If IsRoping AndAlso THelper.isPed(LastKnownTarget) Then DirectCast(LastKnownTarget, GTA.Ped).Kill()

                If Captive.IsAlive Then
                    DirectCast(Captive, GTA.Ped).Task.ClearAllImmediately()
                    THelper.playPainSound(DirectCast(Captive, GTA.Ped), THelper.TPainType.pain_long)
                End If

                ' The ropes are removed once the target is held as Captive.
                ClearCaptureRopes()

                If IsRetrying Then
                    IsRetrying = False
                    TryHijack(True)
                End If

            End If

        End Sub

        ''' <summary>
        ''' Keeps the captive in place on each call. Dead or heavy captives, or any nonzero
        ''' AnimPhase, go through detach, then ragdoll, then attach to the anchor over successive
        ''' calls. Other captives are held at Ped's left hand in a bind idle.
        ''' </summary>
        Private Sub UpdateCaptive()
            Dim anchor As GTA.Entity

            If THelper.Exists(Captive) Then

                THelper.setEntityNoCollisionEntity(Captive, Ped, False)

                If THelper.isPed(Captive) Then

                    ' The anchor is DecoyVehicleB unless AnimPhase is above 0 and IsHidden is set,
                    ' in which case it is AltVehicle.
                    anchor = DecoyVehicleB
                    If AnimPhase > 0 AndAlso IsHidden Then anchor = AltVehicle

                    ' Example: a living captive with MaxHealth 400 and AnimPhase 0 still takes
                    ' this ragdoll branch.
                    If Not Captive.IsAlive OrElse AnimPhase > 0 OrElse Captive.MaxHealth > 300 Then

                        If Not DirectCast(Captive, GTA.Ped).IsRagdoll Then
                            If Captive.IsAttached() Then
                                Captive.Detach()
                            Else
                                THelper.setPedToRagdoll(DirectCast(Captive, GTA.Ped), 1000, 1000, 0, True, True, False)
                            End If

                        Else
                            If Not Captive.IsAttachedTo(anchor) Then

                                ' While AnimPhase is above 0, the captive is attached physically
                                ' by its Spine3 bone with a 0.2 offset. Otherwise AttachVictim
                                ' attaches it.
                                If AnimPhase > 0 Then
                                    THelper.attachEntToEntPhysically(Captive, anchor, THelper.getPedBoneIndex(DirectCast(Captive, GTA.Ped), GTA.Bone.SKEL_Spine3), 0, New GTA.Math.Vector3(0.2F, 0, 0), GTA.Math.Vector3.Zero, GTA.Math.Vector3.Zero, True, 0, False, False, False, 0)
                                Else
                                    AttachVictim(DirectCast(Captive, GTA.Ped))
                                End If

                            End If

                        End If

                    ElseIf DirectCast(Captive, GTA.Ped).IsRagdoll Then
                        ' Clearing the tasks of a living ragdolled captive lets a later call take
                        ' the hand-attach branch below.
                        DirectCast(Captive, GTA.Ped).Task.ClearAllImmediately()

                    Else
                        If Not Captive.IsAttachedTo(Ped) Then

                            Captive.Detach()
                            ' The captive is attached at Ped's left-hand IK bone with a fixed
                            ' offset and a fixed rotation.
                            THelper.attachEntToEnt(Captive, Ped, 0, Ped.GetBoneIndex(GTA.Bone.IK_L_Hand), New GTA.Math.Vector3(-0.115F, -0.122F, 0.123F), New GTA.Math.Vector3(-90, 90, -15), False, False, False, True, True)

                        End If

                        If Not THelper.anim_isPlayingPedAnim(Captive, eAnimDictionaries._mec_armoured, eAnimClips._mec_armoured_death, 1) Then
                            THelper.anim_playPedAnim(DirectCast(Captive, GTA.Ped), eAnimDictionaries._bfu, eAnimClips._mov_ped_bind.idle, 8, THelper.animFlags.unk2_walking, False, 1, 0, True)
                        End If

                    End If

                End If
            End If

        End Sub

        Public Sub ReleaseCaptive()

            ' Does nothing when there is no captive. Captive is cleared last, so the checks above
            ' still see the captive.
            If THelper.Exists(Captive) Then
                THelper.anim_stopPedAnim(DirectCast(Captive, GTA.Ped), eAnimDictionaries.mp_arresting, eAnimClips.mp_arresting.idle, 2)

                THelper.playPainSound(DirectCast(Captive, GTA.Ped), THelper.TPainType.pain_punch_1)

                ' The captive is detached before it is ragdolled, so it falls free of whatever
                ' held it.
                Captive.Detach()

                THelper.setPedToRagdoll(DirectCast(Captive, GTA.Ped), 1000, 1000, 0, True, True, False)
                GTA.Native.Function.Call(CType(9201271453299690075UL, GTA.Native.Hash), Captive, True)

                THelper.setEntityNoCollisionEntity(Captive, Ped, True)

                Captive = Nothing
            End If
        End Sub

        Private Sub ResetCapture()

            ' Guarded by CaptureStage, so repeated calls do nothing.
            If CaptureStage > 0 Then
                CaptureStage = 0

                ClearCaptureRopes()

                THelper.anim_stopPedAnim(Ped, eAnimDictionaries._mp_character.pb_cop0, eAnimClips._mp_character.pb_cop0_on_loop, 2)
                THelper.anim_stopPedAnim(Ped, eAnimDictionaries._mp_character.pb_cop0_2, eAnimClips._mp_character.pb_cop0_2_on_loop, 2)

                ' Collision between the target and Ped is restored even when the capture is
                ' abandoned early.
                THelper.setEntityNoCollisionEntity(LastKnownTarget, Ped, True)

                ' Only a target that is still alive is killed or given the native call. A dead
                ' target is left untouched.
                If LastKnownTarget.IsAlive Then
                    If IsRoping Then DirectCast(LastKnownTarget, GTA.Ped).Kill()
                    GTA.Native.Function.Call(CType(9201271453299690075UL, GTA.Native.Hash), LastKnownTarget, True)
                End If

            End If
        End Sub

        Private Sub PlayCueSound()

            ' The file name is built from a prefix, a random index from 1 to 3 (the upper bound of
            ' Next is exclusive) and a suffix.
            THelper.play3DSound(THelper.modFilesFolder() & game_sound.grab_attach_pullout_pref & randomGenerator.Next(1, 4) & game_sound.grab_attach_pullout_suff, Ped, False, 1, 150, False, False)

        End Sub

        Private Sub ClearCaptureRopes()

            ' All ropes are detached from both entities before any rope is deleted. Because the
            ' list is cleared at the end, a second call does nothing.
            For Each r As GTA.Rope In CaptureRopes

                r.DetachEntity(LastKnownTarget)
                r.DetachEntity(DecoyVehicleB)

            Next

            For Each r As GTA.Rope In CaptureRopes

                r.Delete()

            Next
            CaptureRopes.Clear()

        End Sub

        ''' <summary>
        ''' Searches the list in order and returns the first record whose ped matches, or Nothing
        ''' when no record matches.
        ''' </summary>
        Private Function FindRecord(pedToFind As GTA.Ped) As CaptureRecord

            For Each record As CaptureRecord In CaptureRecords

                If THelper.entityIs(record.Ped, pedToFind) Then
                    Return record
                End If

            Next

            Return Nothing

        End Function

        ''' <summary>
        ''' A new record starts with IdlePose set to 0 and is added to CaptureRecords, so later
        ''' lookups for the same ped return that record.
        ''' </summary>
        Private Function GetOrCreateRecord(pedToFind As GTA.Ped) As CaptureRecord

            Dim record As CaptureRecord = FindRecord(pedToFind)

            If record Is Nothing Then
                record = New CaptureRecord
                record.Ped = pedToFind
                record.IdlePose = 0

                CaptureRecords.Add(record)

            End If

            Return record
        End Function

#End Region

#Region "forcedUnCuff"

        Private Sub StartShootSpikes()

            ' Runs only while ShootStage is 0, and sets it to 1 first, so repeated calls do nothing
            ' until it returns to 0.
            If ShootStage = 0 Then

                ShootStage = 1

                ReleaseCaptive()
                ReleaseHostage()

                ' ShootTarget stores Target as it was when stage 1 began, and LastShootStageTime
                ' marks when that stage started.
                ShootTarget = Target
                LastShootStageTime = Now

            End If

        End Sub

#End Region

    End Class

End Class
