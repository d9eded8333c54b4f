' Adds two hold-and-release actions to PedController, spike and eat, and the timed sequences they
' start. BeginSpike or BeginEat records when a hold started. UpdateSpike or UpdateEat consumes
' that flag, turns the held time into a 0..1 value and chooses an action. Actions are push,
' capture, a strike sequence keyed by AnimPhase and CompanionState, hijack, shoot spikes, or a
' ground-spike sequence keyed by AlertLevel. RunSpikeSequence and UpdateEatSequence advance their
' stage by one step per call and use timestamps for delays and timeouts; ApplyEatForce delivers
' the strike's hits. CanAct is the shared busy test that gates new actions.
Imports GTA
Imports GTA.Math

Partial Public Class AnimationScript
    Inherits Script

    Partial Private Class PedController

        Private Sub ResetAnims()
            ' Blend-out speed 10.0 for each named reset clip, then a general StopAnimations with
            ' the slower 2.0 blend.
            THelper.anim_stopPedAnim(Ped, AnimNames.ResetDictA, AnimNames.ResetAnimA, 10.0)
            THelper.anim_stopPedAnim(Ped, AnimNames.ResetDictB, AnimNames.ResetAnimB, 10.0)
            THelper.anim_stopPedAnim(Ped, AnimNames.ResetDictC, AnimNames.ResetAnimC, 10.0)
            THelper.anim_stopPedAnim(Ped, ExplosionName, ExplosionDict, 10.0)
            StopAnimations(2.0)
        End Sub

        ''' <summary>
        ''' True when any action is still active. That covers a target seen in the last 200 ms, any
        ''' nonzero stage, phase or level field, or the Controller reporting push, stage or
        ''' animation activity. Begin* methods refuse to start while this is true, and Update*
        ''' methods return it so callers learn whether the ped is still occupied.
        ''' </summary>
        Public Function CanAct() As Boolean
            Return Now.Subtract(LastTargetTime).TotalMilliseconds < 200.0 OrElse ActionCode > 0 OrElse HijackStage > 0 OrElse CaptureStage > 0 OrElse AttackStage > 0 OrElse AnimationMode > 0 OrElse VoiceLevel > 0 OrElse Controller.IsPushOrLaunchActive() OrElse Controller.HasValidStage() OrElse Controller.IsAnimating() OrElse ShootStage > 0 OrElse AttackStage > 0 OrElse AnimPhase > 0 OrElse AlertLevel > 0
        End Function

        Public Sub SetDirection(ByVal pDir As Vector3)
            LastDirection = pDir
        End Sub

        ''' <summary>
        ''' Held time since BeginSpike, scaled so 1000 ms maps to 1.0 and capped there; for example
        ''' 450 ms gives 0.45 and 1500 ms gives 1.0.
        ''' </summary>
        Public Function GetSpikeProgress() As Double
            Return System.Math.Min(1.0, Now.Subtract(LastTargetSwitch).TotalMilliseconds / 1000.0)
        End Function

        Public Sub BeginSpike()
            ' A hold can only begin while the ped is idle. Repeat calls during the hold keep the
            ' first timestamp, so progress measures the whole hold.
            If CanAct() Then Return
            If Not IsTargeted Then
                IsTargeted = True
                LastTargetSwitch = Now
            End If
        End Sub

        ''' <summary>
        ''' Acts once per hold. The IsTargeted flag is cleared immediately, so later calls fall
        ''' through to the Else branch until BeginSpike runs again.
        ''' </summary>
        Public Function UpdateSpike() As Boolean
            If IsTargeted Then
                IsTargeted = False
                If CanAct() Then Return False
                If CheckRecoveryNeeded() Then Return False
                StopLoopAnims()
                ' Hold strength is frozen into TargetDistance before the branch that uses it.
                TargetDistance = GetSpikeProgress()
                PoseTimer.isPlayerAlive = True
                If Not Controller.IsTargetFree() Then
                    ' Default push goal is 50 units along the last facing direction. A separate
                    ' existing Target overrides it.
                    Dim destination As Vector3 = Ped.Position + LastDirection * 50.0F
                    If THelper.Exists(Target) AndAlso Not THelper.entityIs(Target, Controller.TargetEntity) Then destination = Target.Position
                    ' Push strength has a floor, for example FallDamageScale 0.5 gives 0.85 * 0.65
                    ' = 0.5525, while 2.0 gives 1.7.
                    Controller.PushTarget(destination, 0.85 * System.Math.Max(0.65, FallDamageScale))
                    PlayPainSound(0.85)
                Else
                    If THelper.Exists(Captive) OrElse THelper.Exists(Hostage) Then
                        ' With a Captive or Hostage held, a hold longer than 450 ms tries a
                        ' capture. A shorter hold starts the strike sequence on a grounded third
                        ' entity, and anything else re-acquires a target.
                        If TargetDistance > 0.45 Then
                            TryStartCapture()
                        ElseIf THelper.Exists(Target) AndAlso Not THelper.entityIs(Target, Captive) AndAlso Not THelper.entityIs(Target, Hostage) AndAlso Not THelper.isEntInAir(Target) Then
                            PickEatTarget()
                            RetryCount = 1
                        Else
                            AcquireTarget()
                        End If
                    Else
                        AcquireTarget()
                    End If
                End If
            Else
                ' Without a new hold, records which running action was active so later code can
                ' react. IsScared is what lets UpdateEatSequence chain another strike.
                If AttackStage > 0 OrElse AnimPhase > 0 Then
                    IsRestartPending = AttackStage > 0
                    IsScared = AnimPhase > 0
                End If
            End If
            Return CanAct()
        End Function

        ''' <summary>
        ''' Same 0..1 scaling as GetSpikeProgress, measured from LastSightTime set by BeginEat.
        ''' </summary>
        Public Function GetEatProgress() As Double
            Return System.Math.Min(1.0, Now.Subtract(LastSightTime).TotalMilliseconds / 1000.0)
        End Function

        Public Sub BeginEat()
            If CanAct() Then Return
            If Not HasLineOfSight Then
                HasLineOfSight = True
                LastSightTime = Now
            End If
        End Sub

        ''' <summary>
        ''' Mirrors UpdateSpike but only acts when Controller.IsTargetFree returns True. The
        ''' recovery check blocks only the eatHead kind. AttackKind selects the action; any other
        ''' kind consumes the hold without acting.
        ''' </summary>
        Public Function UpdateEat() As Boolean
            If HasLineOfSight Then
                HasLineOfSight = False
                If CanAct() Then Return False
                If Not Controller.IsTargetFree() Then Return False
                If CheckRecoveryNeeded() AndAlso AttackKind = AnimationScript.AttackKind.eatHead Then Return False
                StopLoopAnims()
                ' Stored hold strength, 0..1, taken before the chosen action starts.
                SightRange = GetEatProgress()
                PoseTimer.isPlayerAlive = True
                If AttackKind = AnimationScript.AttackKind.eatHead Then
                    TryHijack(False)
                ElseIf AttackKind = AnimationScript.AttackKind.shootSpikes Then
                    StartShootSpikes()
                ElseIf AttackKind = AnimationScript.AttackKind.groundSpikes Then
                    StartGroundSpikes()
                End If
            End If
            Return CanAct()
        End Function

        Private Sub StartGroundSpikes()
            ' The ground-spike effects are attached to THelper's auxiliary prop, so the sequence
            ' does not start without it.
            If Not THelper.checkPTFXPropAux() Then Return
            If Not THelper.Exists(Target) Then Return
            ' The hidden Barrier prop is created lazily once and reused. Script.Wait(0) yields a
            ' frame after creation, and the check below abandons the start if the prop still does
            ' not exist.
            If Not THelper.Exists(Barrier) Then
                Dim barrierModel As New Model(AnimNames.BarrierModel)
                barrierModel.Request()
                Barrier = World.CreateProp(barrierModel, THelper.getCreationPos(15.0, 15.0, True), False, False)
                Script.Wait(0)
            End If
            If Not THelper.Exists(Barrier) Then Return
            ' Only starts from idle, so repeated presses during a running sequence do nothing. Any
            ' Captive or Hostage is released and the current Target becomes the Attacker the
            ' spikes aim at.
            If AlertLevel = 0 Then
                AlertLevel = 1
                ReleaseCaptive()
                ReleaseHostage()
                Attacker = Target
                PositionSpikeProp()
                NearbyEntities.Clear()
                LastAlertTime = Now
            End If
        End Sub

        Private Sub PositionSpikeProp()
            ' Probes ground from 0.75 above the Attacker and adds one unit up. Called at start and
            ' again at the impact stage, so the spikes land where the Attacker stands at that
            ' moment.
            AlertPosition = THelper.getGroundPos(Attacker.Position + Vector3.WorldUp * 0.75F) + Vector3.WorldUp
            If THelper.Exists(Barrier) Then
                ' The prop is made invisible, non-colliding and frozen, so it only serves as a
                ' position marker.
                If Barrier.IsVisible Then Barrier.IsVisible = False
                Barrier.Alpha = 0
                THelper.setCollision(Barrier, False, True)
                THelper.setEntPos(Barrier, AlertPosition, False)
                Barrier.FreezePosition = True
            End If
        End Sub

        ''' <summary>
        ''' Stage machine on AlertLevel: 1 start clip, 2 windup/slam, 3 hand impact, 4 spike burst
        ''' and slowdown, 5 resume until the end clip finishes. Debris records are pulsed first on
        ''' every call, even when no sequence is running.
        ''' </summary>
        Private Sub RunSpikeSequence()
            DisposeDebris()
            If AlertLevel > 0 Then
                ' Global timeout of 2000 ms since LastAlertTime. That is measured from the start
                ' through stage 2, and from the hand impact afterwards.
                If Now.Subtract(LastAlertTime).TotalMilliseconds > 2000.0 Then
                    StopSpikeSequence()
                    Return
                End If
                If Not IgnoreStuckCheck Then
                    ' While the ped is still moving the stage does not advance. Velocity is halved
                    ' each call until it drops to 0.5 or below, unless IgnoreStuckCheck is set or
                    ' the ped is attached.
                    If Ped.Velocity.Length() > 0.5 AndAlso Not Ped.IsAttached() Then
                        Ped.Velocity = Ped.Velocity * 0.5F
                        Return
                    End If
                End If
                ' Only the windup and slam stages keep turning toward the Attacker; from the
                ' impact onward the facing is fixed.
                If AlertLevel < 3 Then
                    LastDirection = Vector3.Normalize(Attacker.Position - Ped.Position)
                    ApplyDirection(LastDirection, False)
                End If
                If AlertLevel = 1 Then
                    If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SpikeWindupDict, AnimNames.SpikeWindupAnim, 1.0) Then
                        THelper.anim_playPedAnim(Ped, AnimNames.SpikeStartDict, AnimNames.SpikeStartAnim, 8.0, THelper.animFlags.unk2_air, False, 1.0, 0.113629437983036, True)
                    Else
                        AlertLevel = 2
                        PlayPainSound(0.85)
                    End If
                ElseIf AlertLevel = 2 Then
                    ' When the slam clip stops reporting as playing, the freeze clip is slowed to
                    ' 0.05 to hold the pose. The impact effects, decals and explosion are placed
                    ' at the right hand, and the timer restarts.
                    If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SpikeSlamDict, AnimNames.SpikeSlamAnim, 0.318) Then
                        THelper.anim_setAnimSpeed(Ped, AnimNames.SpikeFreezeDict, AnimNames.SpikeFreezeAnim, 0.05)
                        AlertLevel = 3
                        Dim handPos As Vector3 = Ped.GetBoneCoord(Bone.IK_R_Hand)
                        If THelper.checkPTFXPropAux() Then
                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, AnimNames.SpikeImpactAsset, AnimNames.SpikeImpactEffect, THelper.ptfxPropAuxGetOffset(handPos), New Vector3(0.0F, 0.0F, 0.0F), 10.0, 10.0)
                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, AnimNames.SpikeDustAsset, AnimNames.SpikeDustEffect, THelper.ptfxPropAuxGetOffset(handPos), New Vector3(0.0F, 0.0F, 0.0F), 1.0, 1.0)
                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, AnimNames.SpikeDebrisAsset, AnimNames.SpikeDebrisEffect, THelper.ptfxPropAuxGetOffset(handPos), New Vector3(0.0F, 0.0F, 0.0F), 1.0, 1.0)
                        End If
                        THelper.addDecal(THelper.getGroundPos(handPos + Vector3.WorldUp * 0.5F), THelper.TDecalTypes.bang_concrete_bang, 1.0, 1.0, 10.0, 1.0, 0.1, 0.1, 0.1)
                        THelper.addDecal(THelper.getGroundPos(handPos.Around(0.1F) + Vector3.WorldUp * 0.5F), THelper.TDecalTypes.bang_concrete_bang2, 1.0, 1.0, 10.0, 1.0, 0.1, 0.1, 0.1)
                        THelper.addDecal(THelper.getGroundPos(handPos.Around(0.1F) + Vector3.WorldUp * 0.5F), THelper.TDecalTypes.weapImpact_melee_concrete, 1.0, 1.0, 10.0, 1.0, 0.1, 0.1, 0.1)
                        ' Explosion placed 50 units below the hand position.
                        THelper.addExplosion(handPos + Vector3.WorldDown * 50.0F, THelper.TExplosionType.Car, 1.0, 0.25, True, False, Ped)
                        LastAlertTime = Now
                    End If
                ElseIf AlertLevel = 3 Then
                    ' After 10 ms the burst fires. LastAlertTime is not reset here, so stage 4's
                    ' 350 ms wait also counts from the hand impact.
                    If Now.Subtract(LastAlertTime).TotalMilliseconds > 10.0 Then
                        AlertLevel = 4
                        PositionSpikeProp()
                        THelper.addExplosion(AlertPosition + Vector3.WorldDown * 35.0F, THelper.TExplosionType.Car, 1.0, 0.25, True, False, Ped)
                        For i As Integer = 1 To 10
                            ' Ten debris records around the marker, each at radius 0.31 to 0.41,
                            ' with intensity floored at 0.5.
                            Dim debris As New DebrisSpawn(AlertPosition.Around(CSng(0.31 + AnimationScript.randomGenerator.NextDouble() * 0.1)), Me)
                            debris._intensity = System.Math.Max(0.5, FallDamageScale)
                            ImpactRecords.Add(debris)
                        Next
                        THelper.play3DSound(THelper.modFilesFolder() & AnimNames.SpikeSoundFile, AlertPosition, False, 1.0, 75.0, False, False)
                        THelper.anim_setAnimSpeed(Ped, AnimNames.SpikeSlowDict, AnimNames.SpikeSlowAnim, 0.1)
                    End If
                ElseIf AlertLevel = 4 Then
                    If Now.Subtract(LastAlertTime).TotalMilliseconds > 350.0 Then
                        AlertLevel = 5
                        THelper.anim_setAnimSpeed(Ped, AnimNames.SpikeResumeDict, AnimNames.SpikeResumeAnim, 1.0)
                    End If
                ElseIf AlertLevel = 5 Then
                    ' Once the end clip stops reporting as playing, the sequence stops and the
                    ' timestamp is refreshed.
                    If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SpikeEndDict, AnimNames.SpikeEndAnim, 0.465629547834396) Then
                        StopSpikeSequence()
                        LastAlertTime = Now
                    End If
                End If
                If Now.Subtract(LastAlertTime).TotalMilliseconds > 2000.0 Then StopSpikeSequence()
            End If
        End Sub

        ''' <summary>
        ''' Safe to call repeatedly; only an active sequence is reset and its clip blended out.
        ''' </summary>
        Private Sub StopSpikeSequence()
            If AlertLevel > 0 Then
                AlertLevel = 0
                THelper.anim_stopPedAnim(Ped, AnimNames.SpikeStopDict, AnimNames.SpikeStopAnim, 2.0)
            End If
        End Sub

        Private Sub DisposeDebris()
            ' Iterates from the end so indices stay valid if a Pulse call removes its own record
            ' from ImpactRecords.
            For i As Integer = ImpactRecords.Count - 1 To 0 Step -1
                ImpactRecords(i).Pulse()
            Next
        End Sub

        Private Sub PickEatTarget()
            ' Only starts when no strike sequence is running and a Target exists; the Target
            ' becomes the Companion to strike.
            If AnimPhase = 0 Then
                If THelper.Exists(Target) Then
                    AnimPhase = 1
                    Companion = Target
                    If THelper.isPed(Companion) OrElse THelper.isVehicle(Companion) Then
                        ' Picks a strike variant 1..6, since the upper bound of Next is exclusive.
                        ' A repeat of the previous MoodLevel is bumped by one with wraparound, so
                        ' a last 6 rolled again becomes 1, never the same twice in a row.
                        CompanionState = CByte(AnimationScript.randomGenerator.Next(1, 7))
                        If CompanionState = MoodLevel Then
                            CompanionState = CByte(CompanionState + 1)
                            If CompanionState > 6 Then CompanionState = 1
                        End If
                        MoodLevel = CompanionState
                    Else
                        AnimPhase = 0
                        Companion = Nothing
                        Return
                    End If
                    StopAnims()
                    LastDirection = Vector3.Normalize(Companion.Position - Ped.Position)
                    ApplyDirection(LastDirection, True)
                    ' Clears per-sequence hit bookkeeping, so each entity can be hit once per
                    ' sequence in ApplyEatForce.
                    ThreatList.Clear()
                    IsThreatened = False
                    AnimLocked = 0
                    ' These two values shape the vertical push in ApplyEatForce as Z * ThreatRange
                    ' + ThreatScore. Variant 3 flips and damps the direction's own Z; the others
                    ' replace it with a flat 0.35 lift.
                    If CompanionState = 3 Then
                        ThreatRange = -0.35
                        ThreatScore = 0.0
                    Else
                        ThreatRange = 0.0
                        ThreatScore = 0.35
                    End If
                    IsHidden = CompanionState = 4 OrElse CompanionState = 5 OrElse CompanionState = 6
                    LastGuardTime = Now
                End If
            End If
        End Sub

        ''' <summary>
        ''' Phase 1 decides between striking now and chasing, phase 2 chases, and phases above 100
        ''' perform the strike. Leaving the Captive/Hostage check or melee combat ends or interrupts
        ''' it.
        ''' </summary>
        Private Sub UpdateEatSequence()
            If AnimPhase > 0 Then
                If Ped.IsInMeleeCombat Then
                    Ped.Task.ClearAllImmediately()
                    Return
                End If
                ' Without a Captive or Hostage victim, the whole sequence ends.
                If Not THelper.Exists(Captive) AndAlso Not THelper.Exists(Hostage) Then
                    StopAllAnimations()
                    Return
                End If
                If AnimPhase = 1 Then
                    ' Close enough means in clear sight and under 3 units away, or reported near
                    ' within 1.5; otherwise the chase phase begins.
                    If HasClearLineOfSight(Companion) AndAlso (Ped.Position.DistanceTo(Companion.Position) < 3.0F OrElse IsNearTarget(Companion, 1.5)) Then
                        AnimPhase = 101
                        PlayPainSound(0.85)
                        LastGuardTime = Now
                    Else
                        AnimPhase = 2
                    End If
                ElseIf AnimPhase = 2 Then
                    ' A failed move attempt aborts the sequence and resets the chase.
                    If Not TryMoveTowardTarget(Companion.Position) Then
                        StopAllAnimations()
                        ResetChase()
                        Return
                    End If
                    If Companion.Position.DistanceTo(Ped.Position) < 3.0F OrElse IsNearTarget(Companion, 1.5) Then
                        AnimPhase = 101
                        PlayPainSound(0.85)
                        ResetChase()
                        Ped.Velocity = Companion.Velocity + Vector3.WorldDown
                        StopAnims()
                        LastGuardTime = Now
                    End If
                End If
                If AnimPhase > 100 Then
                    ' The strike phase lasts at most 2000 ms from reaching the Companion.
                    If Now.Subtract(LastGuardTime).TotalMilliseconds > 2000.0 Then
                        StopAllAnimations()
                        Return
                    End If
                    ' With IsScared set, the strike ends 100 ms after the first hit landed, the
                    ' hit that set AnimLocked to 2 in ApplyEatForce.
                    If IsScared AndAlso AnimLocked = 2 AndAlso Now.Subtract(LastThreatTime).TotalMilliseconds > 100.0 Then
                        StopAllAnimations()
                        Return
                    End If
                    StopRunAnimation()
                    UpdateCaptive()
                    LastDirection = Vector3.Normalize(Companion.Position - Ped.Position)
                    ' Steering stops once any hit landed. Before that it closes in at speed 10
                    ' beyond the keep distance and matches the Companion's velocity within it. The
                    ' keep distance widens from 1 to 2 when the Companion moves under 2 units/s.
                    If Not IsThreatened Then
                        Dim keepDistance As Double = 1.0
                        If Companion.Velocity.Length() < 2.0F Then keepDistance = 2.0
                        If Ped.Position.DistanceTo(Companion.Position) > keepDistance Then
                            Ped.Velocity = LastDirection * 10.0F + Vector3.WorldDown
                        Else
                            Ped.Velocity = Companion.Velocity + Vector3.WorldDown
                        End If
                    End If
                    Try
                        ' Variants 4 and 5 share the sweep clip; any exception from a clip call
                        ' ends the sequence.
                        If CompanionState = 1 Then
                            PlayLightStrikeAnim()
                        ElseIf CompanionState = 2 Then
                            PlayHeavyStrikeAnim()
                        ElseIf CompanionState = 3 Then
                            PlayCounterStrikeAnim()
                        ElseIf CompanionState = 4 Then
                            PlaySweepAnim()
                        ElseIf CompanionState = 5 Then
                            PlaySweepAnim()
                        ElseIf CompanionState = 6 Then
                            PlayLungeAnim()
                        End If
                    Catch ex As Exception
                        StopAllAnimations()
                        Return
                    End Try
                End If
            Else
                ' With no sequence running, a leftover IsScared flag chains one new strike if a
                ' victim is still held, and is cleared.
                If IsScared Then
                    IsScared = False
                    If THelper.Exists(Captive) OrElse THelper.Exists(Hostage) Then PickEatTarget()
                End If
            End If
        End Sub

        Private Sub ApplyEatForce()
            Dim forceOffset As Vector3
            ' Strike direction runs from the left upper arm to the right hand. forceDir keeps its
            ' full 3D value while direction is flattened to horizontal for reach tests.
            Dim direction As Vector3 = Vector3.Normalize(Ped.GetBoneCoord(Bone.IK_R_Hand) - Ped.GetBoneCoord(Bone.SKEL_L_UpperArm))
            Dim forceDir As Vector3 = direction
            direction.Z = 0.0F
            If CompanionState = 3 Then direction.Z = CSng(System.Math.Max(-0.1, direction.Z))
            ' Captive is used when it exists, otherwise Hostage.
            Dim victim As GTA.Ped = CType(Captive, GTA.Ped)
            ' Falls back to Hostage when Captive does not exist.
            If Not THelper.Exists(victim) Then victim = Hostage
            ' Hits are gathered only while AnimLocked is nonzero. The call that finds it at 1 is
            ' the first hit: it damages the victim, adds the Companion if within 3 units and
            ' doubles the reach radius from 1 to 2.
            If AnimLocked > 0 Then
                Dim reachPos As Vector3 = Ped.Position + direction * 2.0F
                Dim hits As New List(Of Entity)
                ' Capsule of radius 1 centred 2 units ahead of the ped, excluding the victim.
                Dim capsule As RaycastResult = World.RaycastCapsule(reachPos, reachPos, 1.0F, IntersectOptions.Everything, victim)
                If capsule.DitHitEntity AndAlso Not capsule.HitEntity.IsAttached() AndAlso Not THelper.entityIs(capsule.HitEntity, Ped) AndAlso Not THelper.entityListContains(ThreatList, capsule.HitEntity.Handle) Then hits.Add(capsule.HitEntity)
                Dim reach As Double = 1.0
                If AnimLocked = 1 Then
                    AnimLocked = 2
                    LastThreatTime = Now
                    ApplyDamage(victim, 200)
                    If Companion.Position.DistanceTo(Ped.Position) < 3.0F Then
                        If Not THelper.entityListContains(hits, Companion.Handle) Then hits.Add(Companion)
                    End If
                    reach = 2.0
                End If
                ' Also collects visible, unattached entities within 12 units that touch the victim
                ' or lie within the reach radius of the reach point. Entities already in
                ' ThreatList are skipped.
                For Each nearby As Entity In World.GetNearbyEntities(reachPos, 12.0F)
                    Try
                        If THelper.Exists(nearby) AndAlso Not THelper.entityIs(nearby, Ped) AndAlso Not THelper.entityIs(nearby, victim) AndAlso nearby.IsVisible AndAlso Not nearby.IsAttached() AndAlso Not THelper.entityListContains(ThreatList, nearby.Handle) AndAlso (nearby.IsTouching(victim) OrElse nearby.Position.DistanceTo(reachPos) < reach) Then hits.Add(nearby)
                    Catch ex As Exception
                    End Try
                Next
                Dim strength As Double = 1.0
                ' Strength drops to 0.2 when IsScared is set.
                If IsScared Then strength = 0.2
                For Each hitEntity As Entity In hits
                    Try
                        If THelper.Exists(hitEntity) Then
                            ThreatList.Add(hitEntity)
                            THelper.playSoundFromEntity(-1, AnimNames.HitSoundName, hitEntity, AnimNames.HitSoundSet)
                            ' Default variants push away from the victim; variant 3 pushes along
                            ' the ped's facing tilted down. For example, a normalized (0.6, 0,
                            ' 0.8) with variant 1 gets Z = 0.8*0 + 0.35 = 0.35, then *25 = (15, 0,
                            ' 8.75). Vehicles take 85% of it.
                            Dim push As Vector3 = Vector3.Normalize(hitEntity.Position - victim.Position)
                            If CompanionState = 3 Then push = THelper.RotationToDirection(Ped.Rotation) + Vector3.WorldDown * 0.3F
                            push.Z = CSng(push.Z * ThreatRange)
                            push.Z = CSng(push.Z + ThreatScore)
                            push *= CSng(25.0 * System.Math.Max(1.0, FallDamageScale))
                            If THelper.isPed(hitEntity) Then
                                THelper.setPedToRagdoll(CType(hitEntity, GTA.Ped), 1000, 1000, 0, True, True, False)
                                ApplyDamage(CType(hitEntity, GTA.Ped), 200)
                            ElseIf THelper.isVehicle(hitEntity) Then
                                THelper.damageVehicleVisual(CType(hitEntity, Vehicle), reachPos, 150.0, 150.0, 0.0, 1.0, 0.2)
                                push *= 0.85F
                                THelper.playSoundFromEntity(-1, AnimNames.CrashSoundName, hitEntity, "")
                                THelper.playSoundFromEntity(-1, AnimNames.ImpactSoundName, hitEntity, AnimNames.ImpactSoundSet)
                            End If
                            ' The final push, scaled by strength, goes to THelper.TKeepSpeed with
                            ' 250 and the root bone. Setting IsThreatened stops the steering in
                            ' UpdateEatSequence.
                            Dim keepSpeed As New THelper.TKeepSpeed(hitEntity, push * CSng(strength), 250, Bone.SKEL_ROOT, "")
                            IsThreatened = True
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
            ' Runs on every call, even with no hits. The victim is pushed 100x along the arm
            ' direction at its left-foot bone; variant 3 limits the downward Z to -0.1 first.
            If CompanionState = 3 Then forceDir.Z = CSng(System.Math.Max(-0.1, forceDir.Z))
            THelper.applyForceToEnt(victim, forceDir * 100.0F, forceOffset, victim.GetBoneIndex(Bone.IK_L_Foot), False, False, False, False, False)
        End Sub
    End Class

End Class
