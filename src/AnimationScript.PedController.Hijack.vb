' Runs a ped's staged crouch, wind-up, throw and recovery sequence, and its grab of a victim ped.
' UpdateStage advances ShootStage by at most one step per call. Animation checks and the shared
' LastShootStageTime timestamp decide each move. On the throw step it builds GrabRecord shots into
' the shared GrabRecords list and fires them. Every call then updates the records and drops any
' that stop or fail. ResetStages returns to stage 0 and, when asked, ClearTethers stops and
' empties the list. TryHijack picks a grab candidate, sets HijackStage to 1 and hands the ped to
' AttachVictim, which tethers it to DecoyVehicleB at a bone chosen by its IdlePose.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports THelper

Partial Public Class AnimationScript
    Inherits Script

    Partial Private Class PedController

        '######################################################

        Private Sub UpdateStage()
            ' Stage machine driven by ShootStage: 0 idle, 1 crouch and wind-up, 2 hold, 3 release
            ' and throw, 4 pause, 5 recover. Records in GrabRecords are updated below on every
            ' call, even at level 0.
            If ShootStage > 0 Then

                ' While ClampVerticalAim is False, the ped's whole velocity is replaced each call
                ' by a downward push of 2, not added to it.
                If Not ClampVerticalAim Then
                    Ped.Velocity = Vector3.WorldDown * 2
                End If
                ' Without a live ShootTarget the ped keeps its current facing, but the stages
                ' still advance.
                If Exists(ShootTarget) Then
                    ApplyDirection(Vector3.Normalize(ShootTarget.Position - Ped.Position), True)
                End If
                ' Watchdog: each stage change refreshes LastShootStageTime, so any stage that
                ' stalls for more than 2 s aborts the sequence without stopping records already
                ' fired.
                If Now.Subtract(LastShootStageTime).TotalMilliseconds > 2000 Then
                    ResetStages(False)
                    Exit Sub
                End If

                ' Stuck check: with horizontal speed above 0.5 on an unattached ped, the whole
                ' velocity, Z included, is halved and the stage logic is skipped for this call.
                ' For example, 1.2 becomes 0.6 and then 0.3 before stages resume. The watchdog
                ' above still counts during these skipped calls.
                If Not IgnoreStuckCheck Then
                    Dim coverDist As Vector3 = Ped.Velocity
                    coverDist.Z = 0
                    If coverDist.Length() > 0.5 AndAlso Not Ped.IsAttached() Then
                        Ped.Velocity = Ped.Velocity * 0.5
                        Exit Sub
                    End If
                End If

                ' Stage 1 needs several calls. The first starts the crouch clip, a later one slows
                ' it to half speed and starts the wind-up, and only when the wind-up check reports
                ' playing does the clip freeze at its set time, the sound play and the stage move
                ' to 2.
                If ShootStage = 1 Then
                    If Not anim_isPlayingPedAnim(Ped, AnimNames.CrouchCheckDict, AnimNames.CrouchCheckClip, 1) Then
                        anim_playPedAnim(Ped, AnimNames.CrouchPlayDict, AnimNames.CrouchPlayClip, 8, animFlags.FlagReuseLast, False, 1, 0.311103045940399, True)
                    Else
                        anim_setAnimSpeed(Ped, AnimNames.CrouchSpeedDict, AnimNames.CrouchSpeedClip, 0.5)
                        If Not anim_isPlayingPedAnim(Ped, AnimNames.WindUpCheckDict, AnimNames.WindUpCheckClip, 1) Then
                            anim_playPedAnim(Ped, AnimNames.WindUpPlayDict, AnimNames.WindUpPlayClip, 8, animFlags.unk2_air, False, 1, 0.865455687046051, True)
                        Else

                            ShootStage = 2
                            anim_setAnimSpeed(Ped, AnimNames.WindUpSpeedDict, AnimNames.WindUpSpeedClip, 0)
                            anim_setAnimTime(Ped, AnimNames.WindUpTimeDict, AnimNames.WindUpTimeClip, 0.865455687046051)
                            play3DSound(modFilesFolder() & AnimNames.WindUpSoundFile, Ped, False, 1, 75, False, False)
                            LastShootStageTime = Now
                        End If
                    End If
                ElseIf ShootStage = 2 Then
                    ' Stage 2 only waits, leaving as soon as the hold check returns False and
                    ' restarting the stage timer.
                    If Not anim_isPlayingPedAnim(Ped, AnimNames.HoldCheckDict, AnimNames.HoldCheckClip, 0.407103151082993) Then
                        ShootStage = 3
                        LastShootStageTime = Now
                    End If
                ElseIf ShootStage = 3 Then
                    ' The release clip is restarted only within the first 300 ms of stage 3 and
                    ' only while its check fails. After 300 ms the code goes on to freeze it and
                    ' start the throw even if it never played.
                    If Not anim_isPlayingPedAnim(Ped, AnimNames.ReleaseCheckDict, AnimNames.ReleaseCheckClip, 1) AndAlso Now.Subtract(LastShootStageTime).TotalMilliseconds < 300 Then
                        anim_stopPedAnim(Ped, AnimNames.ReleaseStopDict, AnimNames.ReleaseStopClip, 10)
                        anim_playPedAnim(Ped, AnimNames.ReleasePlayDict, AnimNames.ReleasePlayClip, 8, animFlags.FlagReuseLast, False, 1, 0.345790296792984, True)
                    Else
                        anim_setAnimSpeed(Ped, AnimNames.ReleaseSpeedDict, AnimNames.ReleaseSpeedClip, 0)
                        anim_setAnimTime(Ped, AnimNames.ReleaseTimeDict, AnimNames.ReleaseTimeClip, 0.345790296792984)
                        If Not anim_isPlayingPedAnim(Ped, AnimNames.ThrowCheckDict, AnimNames.ThrowCheckClip, 1) Then
                            anim_playPedAnim(Ped, AnimNames.ThrowPlayDict, AnimNames.ThrowPlayClip, 8, animFlags.unk2_air, False, 1, 0.221706628799438, True)
                        Else

                            ' The stage becomes 4 before the shots are built, so the firing below
                            ' happens in this same call.
                            ShootStage = 4
                            anim_setAnimSpeed(Ped, AnimNames.ThrowSpeedDict, AnimNames.ThrowSpeedClip, 0)
                            anim_setAnimTime(Ped, AnimNames.ThrowTimeDict, AnimNames.ThrowTimeClip, 0.221706628799438)
                            anim_setAnimSpeed(Ped, AnimNames.ThrowSlowDict, AnimNames.ThrowSlowClip, 0.1)
                            anim_setAnimTime(Ped, AnimNames.ThrowSlowTimeDict, AnimNames.ThrowSlowTimeClip, 0.407664716243744)
                            play3DSound(modFilesFolder() & AnimNames.ThrowSoundFile, Ped, False, 1, 75, False, False)

                            ' Random start heading from 0 to 360 inclusive, because Next excludes
                            ' its upper bound of 361. Only the no-target fan below uses it.
                            Dim h As Double = randomGenerator.Next(0, 361)
                            Dim projectiles As New List(Of Entity)
                            If Exists(ShootTarget) Then
                                Dim shotOrigin As Vector3 = Ped.GetBoneCoord(Bone.SKEL_Spine2)
                                Dim aimPoint As Vector3 = ShootTarget.Position
                                ' Only this first shot carries ShootTarget as its target. The
                                ' vehicle-bone shots pass Nothing.
                                Dim totproj As GrabRecord = New GrabRecord(shotOrigin, Ped, Vector3.Normalize(ShootTarget.Position - shotOrigin), ShootTarget) : If totproj.IsFiring Then GrabRecords.Add(totproj)
                                ' A vehicle target gets four more shots from the same origin, each
                                ' aimed at one of its named bones.
                                If isVehicle(ShootTarget) Then
                                    totproj = New GrabRecord(shotOrigin, Ped, Vector3.Normalize(CType(ShootTarget, Vehicle).GetBoneCoord(AnimNames.VehicleBoneA) - shotOrigin), Nothing) : If totproj.IsFiring Then GrabRecords.Add(totproj)
                                    totproj = New GrabRecord(shotOrigin, Ped, Vector3.Normalize(CType(ShootTarget, Vehicle).GetBoneCoord(AnimNames.VehicleBoneB) - shotOrigin), Nothing) : If totproj.IsFiring Then GrabRecords.Add(totproj)
                                    totproj = New GrabRecord(shotOrigin, Ped, Vector3.Normalize(CType(ShootTarget, Vehicle).GetBoneCoord(AnimNames.VehicleBoneC) - shotOrigin), Nothing) : If totproj.IsFiring Then GrabRecords.Add(totproj)
                                    totproj = New GrabRecord(shotOrigin, Ped, Vector3.Normalize(CType(ShootTarget, Vehicle).GetBoneCoord(AnimNames.VehicleBoneD) - shotOrigin), Nothing) : If totproj.IsFiring Then GrabRecords.Add(totproj)
                                End If
                                ' Extra shots are 15 times FallDamageScale clamped to 0.4..1. A
                                ' scale of 0.2 gives 6, a scale of 2 gives 15, and 0.7 gives 10.5,
                                ' which CShort rounds to even as 10.
                                Dim totThrows As Short = CShort(15 * System.Math.Max(0.4, System.Math.Min(1, FallDamageScale)))
                                For i As Integer = 1 To totThrows
                                    ' For a ped target the aim point follows its Spine2 bone on
                                    ' every shot. For any other target it stays at the position
                                    ' read before the loop.
                                    If isPed(ShootTarget) Then aimPoint = CType(ShootTarget, Ped).GetBoneCoord(Bone.SKEL_Spine2)
                                    ' Each start point is jittered around the origin by
                                    ' Around(0.2) and raised by up to 0.2.
                                    Dim starter As Vector3 = shotOrigin.Around(0.2F) + Vector3.WorldUp * CSng(randomGenerator.NextDouble()) * 0.2F
                                    ' The aim is scattered by Around(2), then shifted vertically
                                    ' by between -0.5 and +1 before the direction is normalized.
                                    Dim vel As Vector3 = Vector3.Normalize(aimPoint.Around(2) + Vector3.WorldUp * CSng(randomGenerator.NextDouble()) + Vector3.WorldDown * CSng(randomGenerator.NextDouble()) * 0.5F - starter)
                                    ' A record is kept only if it reports IsFiring once
                                    ' constructed.
                                    totproj = New GrabRecord(starter, Ped, vel, Nothing) : If totproj.IsFiring Then GrabRecords.Add(totproj)
                                Next
                            Else

                                ' With no target, each nearby ped within 40 gets one aimed shot if
                                ' it is in combat against this ped or is a cop. The ped itself is
                                ' excluded, and an exception on one ped is swallowed so the loop
                                ' goes on.
                                Dim nearbyPeds As Ped() = World.GetNearbyPeds(Ped.Position, 40) : For Each nearPed As Ped In nearbyPeds
                                    Try
                                        If Exists(nearPed) AndAlso Not entityIs(nearPed, Ped) AndAlso (nearPed.IsInCombatAgainst(Ped) OrElse isCop(nearPed)) Then
                                            Dim shotOrigin As Vector3 = Ped.GetBoneCoord(Bone.SKEL_Spine2)
                                            Dim totproj As GrabRecord = New GrabRecord(shotOrigin, Ped, Vector3.Normalize(nearPed.Position - shotOrigin), nearPed) : If totproj.IsFiring Then GrabRecords.Add(totproj)
                                        End If
                                    Catch
                                    End Try
                                Next

                                ' The upper bound of the height loop is 4 times the scale clamped
                                ' to 0.4..1.1, so 1.6 to 4.4. With the loop starting at -0.3 and
                                ' stepping 1.2, a bound of 1.6 gives heights -0.3 and 0.9, while 4
                                ' or 4.4 gives -0.3, 0.9, 2.1 and 3.3. Over five rows that makes
                                ' 10 to 20 shots.
                                Dim totThrows As Double = 4 * System.Math.Max(0.4, System.Math.Min(1.1, FallDamageScale))
                                For i As Integer = 1 To 5    ' 5 file di lanci
                                    For HeightMod As Double = -0.3 To totThrows Step 1.2
                                        Dim crnt = Ped.GetBoneCoord(Bone.SKEL_Spine2)
                                        ' The fan direction is normalize(10·u + HeightMod·up),
                                        ' where u is the normalized heading vector. Larger
                                        ' HeightMod values therefore tilt the shot further up, and
                                        ' -0.3 dips it slightly.
                                        Dim ultm = crnt + HeadingToDirection(h)
                                        Dim ultmv = Vector3.Normalize(ultm - crnt)
                                        ultmv = Vector3.Normalize(ultm + ultmv * 10 + Vector3.WorldUp * CSng(HeightMod) - ultm)
                                        ' The heading advances by 72 times a random factor of 0.65
                                        ' to 1.0, that is 46.8 to 72 degrees, and wraps once it
                                        ' passes 360.
                                        h += 72 * (0.65 + randomGenerator.NextDouble() * 0.35)
                                        If h > 360 Then h = h Mod 360

                                        Dim trgt As Entity = Nothing
                                        If Not Exists(trgt) AndAlso projectiles.Count > 0 Then
                                            trgt = projectiles(0)
                                            projectiles.RemoveAt(0)
                                        End If

                                        If Exists(trgt) Then
                                            Dim offs As Vector3 = Vector3.Zero
                                            Dim trgtp As Vector3 = trgt.Position
                                            If isPed(trgt) Then
                                                offs.Z = CSng(randomGenerator.NextDouble() * 0.15)    ' Tendiamo a renderlo più alto, perchè altrimenti rischiamo tiri quasi sempre a piedi
                                                offs.X = CSng(randomGenerator.NextDouble() * 0.05)
                                                offs.Y = CSng(randomGenerator.NextDouble() * 0.05)
                                                trgtp = CType(trgt, Ped).GetBoneCoord(Bone.SKEL_Spine1)
                                            Else
                                                offs.Z = CSng(randomGenerator.NextDouble() * 0.15)
                                                offs.X = CSng(randomGenerator.NextDouble() * 0.1)
                                                offs.Y = CSng(randomGenerator.NextDouble() * 0.1)
                                            End If
                                            ultmv = Vector3.Normalize(trgtp - ultm)
                                        End If

                                        ' The record starts at the spine point crnt, while its
                                        ' direction was worked out from the offset point ultm.
                                        Dim totproj As New GrabRecord(crnt, Ped, ultmv, trgt) : If totproj.IsFiring Then GrabRecords.Add(totproj)
                                    Next
                                Next

                            End If
                            ' Fire runs on every record still in the list. This includes records
                            ' left from earlier sequences that have not yet been removed, since
                            ' reaching stage 0 through ResetStages(False) does not clear the list.
                            For Each grab As GrabRecord In GrabRecords
                                grab.Fire()
                            Next
                            ' Restarting the timer makes stage 4's 500 ms pause count from the
                            ' moment of firing.
                            LastShootStageTime = Now
                        End If
                    End If
                ElseIf ShootStage = 4 Then
                    ' After a 500 ms pause, recovery starts by setting the recover clip to half
                    ' speed.
                    If Now.Subtract(LastShootStageTime).TotalMilliseconds > 500 Then
                        ShootStage = 5
                        LastShootStageTime = Now
                        anim_setAnimSpeed(Ped, AnimNames.RecoverSpeedDict, AnimNames.RecoverSpeedClip, 0.5)
                    End If
                ElseIf ShootStage = 5 Then
                    ' The sequence ends with ResetStages(False), so records already fired keep
                    ' updating below.
                    If Not anim_isPlayingPedAnim(Ped, AnimNames.RecoverCheckDict, AnimNames.RecoverCheckClip, 0.424870730638504) Then
                        ResetStages(False)
                    End If
                End If
            End If

            ' Iterating backwards keeps RemoveAt from skipping the next record. A stopped record
            ' is turned into an exception so that stopped records and records whose UpdateEffect
            ' throws are both removed by the same catch.
            For i As Integer = GrabRecords.Count - 1 To 0 Step -1
                Try
                    GrabRecords(i).UpdateEffect()
                    If GrabRecords(i).IsStopped Then Throw New Exception(AnimNames.StoppedMessage)
                Catch ex As Exception
                    GrabRecords.RemoveAt(i)
                End Try
            Next


        End Sub

        ''' <summary>
        ''' At stage 0 the method does nothing, so the tethers are cleared only when a sequence was
        ''' active and bByTarget is True. The four reset clips are stopped with the blend values
        ''' given.
        ''' </summary>
        Private Sub ResetStages(bByTarget As Boolean)
            If ShootStage > 0 Then
                ShootStage = 0
                anim_stopPedAnim(Ped, AnimNames.ResetDictA, AnimNames.ResetClipA, 2)
                anim_stopPedAnim(Ped, AnimNames.ResetDictB, AnimNames.ResetClipB, 3)
                anim_stopPedAnim(Ped, AnimNames.ResetDictC, AnimNames.ResetClipC, 2)
                anim_stopPedAnim(Ped, AnimNames.ResetDictD, AnimNames.ResetClipD, 2)
                If bByTarget Then ClearTethers()
            End If
        End Sub

        '''<summary>Rimuoviamo tutti questi disturbatori</summary>
        Private Sub ClearTethers()
            ' Each record is stopped before the list is cleared, so none is dropped while still
            ' running.
            For i As Integer = GrabRecords.Count - 1 To 0 Step -1
                GrabRecords(i).Stop()
            Next
            GrabRecords.Clear()
        End Sub

        ''' <summary>
        ''' Returns True only when a ped was grabbed. It acts only while HijackStage is 0 and
        ''' sets it to 1, so later calls return False until HijackStage is reset to 0.
        ''' </summary>
        Public Function TryHijack(bFromTrigger As Boolean) As Boolean
            If HijackStage = 0 Then
                Dim grabTarget As Entity = Hostage
                Dim isLookingForNewTargets As Boolean = True

                ' Candidate order: Hostage, then Captive, then Target. A ped Target is handed
                ' to TryCapture and the call returns False without grabbing.
                If Not Exists(grabTarget) Then
                    grabTarget = Captive

                    If Not Exists(grabTarget) AndAlso Exists(Target) AndAlso isPed(Target) Then
                        TryCapture(Target, True)
                        IsRetrying = True
                        Failed = False
                        HijackIntroStage = 0
                        Return False
                    End If

                    If Exists(grabTarget) Then ' Abbiamo già un nostro bersaglio attivato dai precedenti Return di queste funzioni
                        isLookingForNewTargets = False
                    End If
                End If

                ' A candidate that exists but is not a ped, such as a non-ped Hostage, falls
                ' through to Return False and leaves HijackStage at 0.
                If Exists(grabTarget) AndAlso isPed(grabTarget) Then

                    ' HijackStage is set before the attach steps, so a call made while
                    ' AttachVictim is waiting already returns False.
                    HijackStage = 1

                    ' Dati preliminari del bersaglio
                    Hostage = CType(grabTarget, Ped)
                    ' The victim's IdlePose drives both the intro stage here and the bone chosen
                    ' in AttachVictim.
                    Dim bInfo As CaptureRecord = GetOrCreateRecord(Hostage)
                    ' HijackIntroStage becomes 1 only for a non-trigger grab of a ped whose IdlePose is
                    ' 0.
                    If Not bFromTrigger AndAlso bInfo.IdlePose = 0 Then HijackIntroStage = 1

                    ' Procedura attacco bersaglio
                    ReleaseCaptive()
                    ResetCapture()

                    ' The native call runs only for a living hostage. A dead one skips it and goes
                    ' straight on to the sound and the attach.
                    If Not Hostage.IsAlive Then
                    Else
                        Native.Function.Call(CType(9201271453299690075L, Hash), Hostage, False)
                    End If

                    play3DSound(modFilesFolder() & AnimNames.GrabSoundFile, Hostage, False, 0.01, 150, False, False)
                    setEntityNoCollisionEntity(Hostage, Ped, False)

                    AttachVictim(Hostage)
                    LastVictim = Hostage
                    ' Any playing alarm is stopped and the reference cleared, so later grabs find
                    ' it Nothing.
                    If AlarmPlayer IsNot Nothing Then AlarmPlayer.stopPlay(True) : AlarmPlayer = Nothing

                    Return True

                End If

            End If
            Return False
        End Function

        ''' <summary>
        ''' IdlePose picks the victim bone tethered to DecoyVehicleB. Any value above 2 takes the
        ''' last branch. Only pose 0 ragdolls the victim for 1000 ms, and only the other poses call
        ''' TryAddBoneDraw before detaching.
        ''' </summary>
        Private Sub AttachVictim(victim As Ped)
            ' Every branch detaches the victim, then lets Wait(10) yield the script before the
            ' physical attach to DecoyVehicleB, each at its own bone offset.
            Dim nc As CaptureRecord = GetOrCreateRecord(victim)
            If nc.IdlePose = 0 Then
                victim.Detach()
                ' The ragdoll here is set up before the detach wait, so pose 0 is attached to
                ' DecoyVehicleB while ragdolled.
                setPedToRagdoll(victim, 1000, 1000, 0, True, True, False)
                Wait(10)
                attachEntToEntPhysically(victim, DecoyVehicleB, getPedBoneIndex(victim, Bone.SKEL_Spine3), 0, New Vector3(0.2, 0, 0), Vector3.Zero, Vector3.Zero, True, 0, False, False, False, 0)
            ElseIf nc.IdlePose = 1 Then
                _menuConfig.TryAddBoneDraw(victim.Handle, 39317, 20178)
                victim.Detach()
                Wait(10)
                attachEntToEntPhysically(victim, DecoyVehicleB, getPedBoneIndex(victim, Bone.SKEL_Spine0), 0, New Vector3(0.1, -0.1, 0.1), Vector3.Zero, Vector3.Zero, True, 0, False, False, False, 0)
            ElseIf nc.IdlePose = 2 Then
                _menuConfig.TryAddBoneDraw(victim.Handle, 24816, 20178)
                victim.Detach()
                Wait(10)
                attachEntToEntPhysically(victim, DecoyVehicleB, getPedBoneIndex(victim, Bone.SKEL_Pelvis), 0, New Vector3(0.15, 0.1, 0.1), Vector3.Zero, Vector3.Zero, True, 0, False, False, False, 0)
            Else
                _menuConfig.TryAddBoneDraw(victim.Handle, 36864, 20178)
                victim.Detach()
                Wait(10)
                attachEntToEntPhysically(victim, DecoyVehicleB, getPedBoneIndex(victim, Bone.SKEL_R_Thigh), 0, New Vector3(0, 0, 0), Vector3.Zero, Vector3.Zero, True, 0, False, False, False, 0)
            End If
        End Sub

    End Class

End Class
