' Runs per-call combat state machines for one controlled ped. AcquireTarget copies Target into
' AttackTarget and picks an AttackVariant. UpdateCombat then moves AttackStage through sight
' checks, capture, direct moves or arc chases, and dispatches a strike once the stage passes 100.
' Each Play*Anim method steps AnimPhase from 101 (start clip) to 102 (brief slow window, then
' faster playback with force) and ends through StopAllAnimations, which zeroes AnimPhase.
' BeginChase and UpdateChase use ActiveAnimCount as a separate phase counter for a leap toward a
' raised point. Progress depends on repeated calls sharing fields such as LastGuardTime,
' LastHideTime and LastDirection.
Imports GTA
Imports GTA.Math

Partial Public Class AnimationScript
    Inherits GTA.Script

    Partial Private Class PedController

        ''' <summary>
        ''' Phase 101 reissues the play call on every call until the clip reports playing, then
        ''' moves to 102 and timestamps LastGuardTime. Phase 102 slows the clip to 0.1 for the first
        ''' 200 ms and then runs it at 1.25. Any other AnimPhase value does nothing.
        ''' </summary>
        Private Sub PlayLightStrikeAnim()
            If AnimPhase = 101 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.LightStrikeDict1, AnimNames.LightStrikeAnim1, 1) Then
                    ' Retried on every call while the check fails, so the clip starts on whichever
                    ' call the game first accepts it.
                    THelper.anim_playPedAnim(Ped, AnimNames.LightStrikeDict2, AnimNames.LightStrikeAnim2, 8, THelper.animFlags.unk2_air, False, 1, 0.117379143834114, True)
                Else
                    AnimPhase = 102
                    LastGuardTime = Now
                End If
            ElseIf AnimPhase = 102 Then
                ' The window is measured from the moment phase 102 began. For example, a call 150
                ' ms in still gets speed 0.1, and one at 250 ms gets 1.25.
                If Now.Subtract(LastGuardTime).TotalMilliseconds < 200 Then
                    THelper.anim_setAnimSpeed(Ped, AnimNames.LightStrikeDict3, AnimNames.LightStrikeAnim3, 0.1)
                Else
                    THelper.anim_setAnimSpeed(Ped, AnimNames.LightStrikeDict4, AnimNames.LightStrikeAnim4, 1.25)
                End If
                ' AnimLocked only goes from 0 to 1 here, so this check runs each call until it
                ' first fails and is skipped afterwards.
                If AnimLocked = 0 AndAlso Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.LightStrikeDict5, AnimNames.LightStrikeAnim5, 0.193704903125763) Then
                    AnimLocked = 1
                End If
                ' The end check uses a later threshold than the lock check above. Until it fails,
                ' force is applied on every call.
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.LightStrikeDict6, AnimNames.LightStrikeAnim6, 0.295128047466278) Then
                    StopAllAnimations()
                Else
                    ApplyEatForce()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same shape as the light strike: a 200 ms slow window, then 1.25, with its own lock and
        ''' end thresholds and its own start value.
        ''' </summary>
        Private Sub PlayHeavyStrikeAnim()
            If AnimPhase = 101 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.HeavyStrikeDict1, AnimNames.HeavyStrikeAnim1, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.HeavyStrikeDict2, AnimNames.HeavyStrikeAnim2, 8, THelper.animFlags.unk2_air, False, 1, 0.15, True)
                Else
                    AnimPhase = 102
                    LastGuardTime = Now
                End If
            ElseIf AnimPhase = 102 Then
                If Now.Subtract(LastGuardTime).TotalMilliseconds < 200 Then
                    THelper.anim_setAnimSpeed(Ped, AnimNames.HeavyStrikeDict3, AnimNames.HeavyStrikeAnim3, 0.1)
                Else
                    THelper.anim_setAnimSpeed(Ped, AnimNames.HeavyStrikeDict4, AnimNames.HeavyStrikeAnim4, 1.25)
                End If
                If AnimLocked = 0 AndAlso Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.HeavyStrikeDict5, AnimNames.HeavyStrikeAnim5, 0.265638679265976) Then
                    AnimLocked = 1
                End If
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.HeavyStrikeDict6, AnimNames.HeavyStrikeAnim6, 0.37) Then
                    StopAllAnimations()
                Else
                    ApplyEatForce()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Unlike the other strikes, phase 102 applies force on every call before the end check.
        ''' When the end check fails, phase 103 freezes the clip at speed 0.1 for a short hold
        ''' before stopping.
        ''' </summary>
        Private Sub PlayCounterStrikeAnim()
            If AnimPhase = 101 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.CounterStrikeDict1, AnimNames.CounterStrikeAnim1, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.CounterStrikeDict2, AnimNames.CounterStrikeAnim2, 8, THelper.animFlags.unk2_air, False, 1, 0.237258896231651, True)
                Else
                    AnimPhase = 102
                    LastGuardTime = Now
                End If
            ElseIf AnimPhase = 102 Then
                If Now.Subtract(LastGuardTime).TotalMilliseconds < 200 Then
                    THelper.anim_setAnimSpeed(Ped, AnimNames.CounterStrikeDict3, AnimNames.CounterStrikeAnim3, 0.1)
                Else
                    THelper.anim_setAnimSpeed(Ped, AnimNames.CounterStrikeDict4, AnimNames.CounterStrikeAnim4, 1.25)
                End If
                If AnimLocked = 0 AndAlso Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.CounterStrikeDict5, AnimNames.CounterStrikeAnim5, 0.329259008169174) Then
                    AnimLocked = 1
                End If
                ApplyEatForce()
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.CounterStrikeDict6, AnimNames.CounterStrikeAnim6, 0.401259154081345) Then
                    AnimPhase = 103
                    ' Speed drops here and the timer restarts, so the 100 ms hold in phase 103
                    ' counts from this call.
                    THelper.anim_setAnimSpeed(Ped, AnimNames.CounterStrikeDict7, AnimNames.CounterStrikeAnim7, 0.1)
                    LastGuardTime = Now
                End If
            ElseIf AnimPhase = 103 Then
                ' Example: entering 103 at time t, a call at t+80 ms only applies force, while a
                ' call at t+120 ms restores speed 1 and stops everything.
                If Now.Subtract(LastGuardTime).TotalMilliseconds > 100 Then
                    THelper.anim_setAnimSpeed(Ped, AnimNames.CounterStrikeDict8, AnimNames.CounterStrikeAnim8, 1)
                    StopAllAnimations()
                Else
                    ApplyEatForce()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Sweep variant: the slow window is 100 ms instead of 200, then playback runs at 1.25.
        ''' </summary>
        Private Sub PlaySweepAnim()
            If AnimPhase = 101 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SweepDict1, AnimNames.SweepAnim1, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.SweepDict2, AnimNames.SweepAnim2, 8, THelper.animFlags.unk2_air, False, 1, 0.0684000998735428, True)
                Else
                    AnimPhase = 102
                    LastGuardTime = Now
                End If
            ElseIf AnimPhase = 102 Then
                If Now.Subtract(LastGuardTime).TotalMilliseconds < 100 Then
                    THelper.anim_setAnimSpeed(Ped, AnimNames.SweepDict3, AnimNames.SweepAnim3, 0.1)
                Else
                    THelper.anim_setAnimSpeed(Ped, AnimNames.SweepDict4, AnimNames.SweepAnim4, 1.25)
                End If
                If AnimLocked = 0 AndAlso Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SweepDict5, AnimNames.SweepAnim5, 0.152800366282463) Then
                    AnimLocked = 1
                End If
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SweepDict6, AnimNames.SweepAnim6, 0.3178750872612) Then
                    StopAllAnimations()
                Else
                    ApplyEatForce()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Kick variant: 100 ms slow window, then 0.8, which keeps the rest of the kick slower than
        ''' the other strikes.
        ''' </summary>
        Private Sub PlayKickAnim()
            If AnimPhase = 101 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.KickDict1, AnimNames.KickAnim1, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.KickDict2, AnimNames.KickAnim2, 8, THelper.animFlags.unk2_air, False, 1, 0.147999987006187, True)
                Else
                    AnimPhase = 102
                    LastGuardTime = Now
                End If
            ElseIf AnimPhase = 102 Then
                If Now.Subtract(LastGuardTime).TotalMilliseconds < 100 Then
                    THelper.anim_setAnimSpeed(Ped, AnimNames.KickDict3, AnimNames.KickAnim3, 0.1)
                Else
                    THelper.anim_setAnimSpeed(Ped, AnimNames.KickDict4, AnimNames.KickAnim4, 0.8)
                End If
                If AnimLocked = 0 AndAlso Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.KickDict5, AnimNames.KickAnim5, 0.220121562480927) Then
                    AnimLocked = 1
                End If
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.KickDict6, AnimNames.KickAnim6, 0.296121567487717) Then
                    StopAllAnimations()
                Else
                    ApplyEatForce()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Lunge variant: 0.25 for 150 ms, then 1.7. After the end check fails, phase 103 keeps the
        ''' clip at 0.5 with force for another 150 ms before stopping.
        ''' </summary>
        Private Sub PlayLungeAnim()
            If AnimPhase = 101 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.LungeDict1, AnimNames.LungeAnim1, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.LungeDict2, AnimNames.LungeAnim2, 8, THelper.animFlags.unk2_air, False, 1, 0.186732187867165, True)
                Else
                    AnimPhase = 102
                    LastGuardTime = Now
                End If
            ElseIf AnimPhase = 102 Then
                If Now.Subtract(LastGuardTime).TotalMilliseconds < 150 Then
                    THelper.anim_setAnimSpeed(Ped, AnimNames.LungeDict3, AnimNames.LungeAnim3, 0.25)
                Else
                    THelper.anim_setAnimSpeed(Ped, AnimNames.LungeDict4, AnimNames.LungeAnim4, 1.7)
                End If
                If AnimLocked = 0 AndAlso Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.LungeDict5, AnimNames.LungeAnim5, 0.241124212741852) Then
                    AnimLocked = 1
                End If
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.LungeDict6, AnimNames.LungeAnim6, 0.329124331474304) Then
                    ' The timer is reset before switching phase so the 150 ms tail in phase 103
                    ' starts from this call.
                    LastGuardTime = Now
                    AnimPhase = 103
                Else
                    ApplyEatForce()
                End If
            ElseIf AnimPhase = 103 Then
                If Now.Subtract(LastGuardTime).TotalMilliseconds > 150 Then
                    StopAllAnimations()
                Else
                    THelper.anim_setAnimSpeed(Ped, AnimNames.LungeDict7, AnimNames.LungeAnim7, 0.5)
                    ApplyEatForce()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Guarded by AnimPhase &gt; 0, so after the first call later calls do nothing until some
        ''' phase is set again. Ends by resetting the chase.
        ''' </summary>
        Private Sub StopAllAnimations()
            If AnimPhase > 0 Then
                ' Cleared first so the Play*Anim methods match no branch on their next call.
                AnimPhase = 0
                THelper.anim_stopPedAnim(Ped, AnimNames.StopAllDict1, AnimNames.StopAllAnim1, 2)
                THelper.anim_stopPedAnim(Ped, AnimNames.StopAllDict2, AnimNames.StopAllAnim2, 2)
                THelper.anim_stopPedAnim(Ped, AnimNames.StopAllDict3, AnimNames.StopAllAnim3, 2)
                ' Captive must be a Ped here; CType throws for any other entity.
                If THelper.Exists(Captive) Then THelper.anim_stopPedAnim(CType(Captive, GTA.Ped), AnimNames.StopAllDict4, AnimNames.StopAllAnim4, 2)
                ' The hostage clip is stopped only when that entity exists, mirroring the captive
                ' check above.
                If THelper.Exists(Hostage) Then THelper.anim_stopPedAnim(Hostage, AnimNames.StopAllDict5, AnimNames.StopAllAnim5, 2)
                ResetChase()
            End If
        End Sub

        ''' <summary>
        ''' Acts only when Target exists while idle. Non-ped, non-vehicle targets are rejected and
        ''' the stage returns to 0. The variant comes from RetryCount; a value outside 1 to 3 leaves
        ''' AttackVariant unchanged.
        ''' </summary>
        Private Sub AcquireTarget()
            ' AttackStage 0 means idle; a target is taken only while idle.
            If AttackStage = 0 Then
                If THelper.Exists(Target) Then
                    AttackStage = 1
                    AttackTarget = Target
                    ReleaseCaptive()
                    If THelper.isPed(AttackTarget) OrElse THelper.isVehicle(AttackTarget) Then
                        ' With RetryCount 1, a pending restart in UpdateCombat bumps it to 2 and
                        ' yields variant 7. A second consecutive restart bumps it to 3, yields a
                        ' random variant and sets it back to 1.
                        If RetryCount = 3 Then
                            ' Random.Next excludes its upper bound, so this yields 2, 3, 4 or 5.
                            AttackVariant = CByte(AnimationScript.randomGenerator.Next(2, 6))
                            RetryCount = 1
                        ElseIf RetryCount = 1 Then
                            AttackVariant = 6
                        ElseIf RetryCount = 2 Then
                            AttackVariant = 7
                        End If
                    Else
                        AttackStage = 0
                        AttackTarget = Nothing
                        Exit Sub
                    End If
                    ' Earlier animations are stopped and approach cleared before facing the
                    ' target, so the new engagement starts from a neutral state.
                    StopAnims()
                    IsApproaching = False
                    ApplyDirection(Vector3.Normalize(AttackTarget.Position - Ped.Position), True)
                    LastTargetPosition = AttackTarget.Position
                    IsEngaged = True
                    IsCombatActive = True
                    ' Stored because HasClearLineOfSight offsets its ray start along
                    ' LastDirection, so it must point at the current target before stage 1 runs.
                    LastDirection = Vector3.Normalize(AttackTarget.Position - Ped.Position)
                    ApplyDirection(LastDirection, True)
                    ' About 70% of engagements set IsHolding. This later chooses between a direct
                    ' move (stage 6 while holding) and an arc chase (stage 5).
                    IsHolding = AnimationScript.randomGenerator.NextDouble() < 0.7
                    ' Starts the 1000 ms clock that UpdateCombat checks once the stage passes 100.
                    LastHideTime = Now
                End If
            End If
        End Sub

        ''' <summary>
        ''' Melee combat overrides everything by clearing tasks. Otherwise the ElseIf chain advances
        ''' AttackStage at most one step per call, and stage 0 handles restarts. Stages above 100
        ''' hand control to the selected attack variant.
        ''' </summary>
        Private Sub UpdateCombat()
            If Ped.IsInMeleeCombat Then
                Ped.Task.ClearAllImmediately()
            ElseIf AttackStage > 0 Then
                If AttackStage = 1 Then
                    ' Example: a visible target 5 m away goes straight to the strike. One 10 m
                    ' away that fails the 1.5 nearness test goes to stage 2.
                    If HasClearLineOfSight(AttackTarget) AndAlso (Ped.Position.DistanceTo(AttackTarget.Position) < 6 OrElse IsNearTarget(AttackTarget, 1.5)) Then
                        AttackStage = 101
                        PlayPainSound(0.85)
                        CanUseOffset = False
                        LastHideTime = Now
                    Else
                        AttackStage = 2
                        CanUseOffset = True
                    End If
                ElseIf AttackStage = 2 Then
                    ' Peds continue to stage 3. Anything else goes to 51, which later starts a
                    ' chase with follow enabled.
                    If THelper.isPed(AttackTarget) Then
                        AttackStage = 3
                    Else
                        AttackStage = 51
                    End If
                ElseIf AttackStage = 3 Then
                    ' Peds farther than 30 m are handed to capture instead of being chased.
                    If THelper.isPed(AttackTarget) AndAlso Ped.Position.DistanceTo(AttackTarget.Position) > 30 Then
                        TryCapture(AttackTarget, True)
                        AttackStage = 4
                    ElseIf IsHolding AndAlso HasClearLineOfSight(AttackTarget) Then
                        AttackStage = 6
                    Else
                        AttackStage = 5
                    End If
                ElseIf AttackStage = 4 Then
                    ' With no capture in progress and no captive, chase animations stop and the
                    ' method returns without changing AttackStage here.
                    If CaptureStage = 0 AndAlso Not THelper.Exists(Captive) Then
                        StopChaseAnimations()
                        Exit Sub
                    End If
                    ' The strike starts when the last known target is within 5 m or a captive
                    ' exists.
                    If (THelper.Exists(LastKnownTarget) AndAlso LastKnownTarget.Position.DistanceTo(Ped.Position) < 5) OrElse THelper.Exists(Captive) Then
                        AttackStage = 101
                        PlayPainSound(0.85)
                        ' The entity is copied into released before ResetCapture and
                        ' ReleaseCaptive run, so the throw below still has a reference.
                        Dim released As Entity = Nothing
                        If THelper.Exists(LastKnownTarget) Then
                            released = LastKnownTarget
                        ElseIf THelper.Exists(Captive) Then
                            released = Captive
                        End If
                        ResetCapture()
                        ReleaseCaptive()
                        ' Velocity is ten times the gap to a point 1.5 ahead and 0.65 above the
                        ' ped. An entity 3 m from that point gets about 30 units per second.
                        If THelper.Exists(released) Then released.Velocity = (Ped.GetOffsetInWorldCoords(Vector3.RelativeFront * 1.5F + Vector3.RelativeTop * 0.65F) - released.Position) * 10
                        LastHideTime = Now
                    End If
                ElseIf AttackStage = 5 OrElse AttackStage = 51 Then
                    ' BeginChase uses ArcHeight as a minimum arc height and zeroes it. Stage 51
                    ' passes follow as True.
                    ArcHeight = 5
                    BeginChase(AttackStage = 51, AttackTarget)
                    IsApproaching = True
                    AnimName = ""
                    ' Stage 6 is set straight away so the chase is started only once.
                    AttackStage = 6
                ElseIf AttackStage = 6 Then
                    ' On the holding path, a failed move stops everything. Lost sight drops
                    ' holding and returns to stage 5 for an arc chase.
                    If IsHolding Then
                        If Not TryMoveTowardTarget(AttackTarget.Position) Then
                            StopChaseAnimations()
                            ResetChase()
                            Exit Sub
                        End If
                        If Not HasClearLineOfSight(AttackTarget) Then
                            IsHolding = False
                            ResetChase()
                            AttackStage = 5
                        End If
                    ElseIf IsChaseAborted Then
                        StopChaseAnimations()
                        Exit Sub
                    End If
                    ' This runs even when stage 5 was just set above, so a target within 2 m still
                    ' switches to 101 in the same call.
                    If AttackTarget.Position.DistanceTo(Ped.Position) < 2 OrElse IsNearTarget(AttackTarget, 1.5) Then
                        AttackStage = 101
                        PlayPainSound(0.85)
                        ResetChase()
                        StopAnimation()
                        LastHideTime = Now
                    End If
                End If

                ' Placed after the ElseIf chain, so a stage that just became 101 is dispatched in
                ' this same call.
                If AttackStage > 100 Then
                    If AttackStage = 101 Then
                        ' Variants other than 4 and 5 switch to a random 4 or 5 when the target is
                        ' low. Example: with the ped at Z 10, a ped target's head at 9.85
                        ' qualifies. A non-ped target qualifies when its position is below Z 9.
                        If (AttackVariant < 4 OrElse AttackVariant > 5) AndAlso ((THelper.isPed(AttackTarget) AndAlso CType(AttackTarget, GTA.Ped).GetBoneCoord(Bone.IK_Head).Z < Ped.Position.Z - 0.1) OrElse (Not THelper.isPed(AttackTarget) AndAlso AttackTarget.Position.Z + 1 < Ped.Position.Z)) Then
                            AttackVariant = CByte(AnimationScript.randomGenerator.Next(4, 6))
                        End If
                    End If
                    ' Walking, hold and run animations are stopped on every call while a strike
                    ' runs, so none can resume underneath it.
                    StopAnimation()
                    StopHoldAnims(2)
                    StopRunAnimation()
                    ' AttackVariant values outside 1 to 7 run no attack here, and only the 1000 ms
                    ' check below acts.
                    If AttackVariant = 1 Then
                        UpdateLungeAttack()
                    ElseIf AttackVariant = 2 Then
                        UpdateAttackVariant2()
                    ElseIf AttackVariant = 3 Then
                        UpdateAttackVariant3()
                    ElseIf AttackVariant = 4 Then
                        UpdateRamAttack()
                    ElseIf AttackVariant = 5 Then
                        UpdateSwipeAttack()
                    ElseIf AttackVariant = 6 Then
                        UpdateChaseSequence()
                    ElseIf AttackVariant = 7 Then
                        UpdateChaseSequenceAlt()
                    End If
                    ' Counted from LastHideTime, which is set on entering stage 101, so any strike
                    ' is cut off after one second.
                    If Now.Subtract(LastHideTime).TotalMilliseconds > 1000 Then
                        Ped.Task.ClearAllImmediately()
                        StopChaseAnimations()
                    End If
                End If
            Else
                ' When idle, a pending restart bumps RetryCount and reacquires the target.
                ' Otherwise RetryCount resets to 1 on each idle call.
                If IsRestartPending Then
                    IsRestartPending = False
                    RetryCount = CByte(RetryCount + 1)
                    AcquireTarget()
                Else
                    RetryCount = 1
                End If
            End If
        End Sub

        ''' <summary>
        ''' The ray starts 0.2 up and 0.7 along LastDirection from the ped and ignores the ped
        ''' itself. It returns True if nothing is hit or if the first hit is the target.
        ''' </summary>
        Private Function HasClearLineOfSight(other As Entity) As Boolean
            Dim ray As RaycastResult = World.Raycast(Ped.Position + Vector3.WorldUp * 0.2F + LastDirection * 0.7F, other.Position, IntersectOptions.Everything, Ped)
            If ray.DitHitAnything AndAlso Not THelper.entityIs(ray.HitEntity, other) Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Does nothing while a chase phase is active. ClampVerticalAim skips straight to phase 5,
        ''' which steers at the target rather than the arc point.
        ''' </summary>
        Private Sub BeginChase(follow As Boolean, chaseEntity As Entity)
            Dim dir As Vector3
            Dim dist As Double
            If ActiveAnimCount = 0 Then
                ActiveAnimCount = 1
                If ClampVerticalAim Then ActiveAnimCount = 5
                IsFollowing = follow
                ChaseTarget = chaseEntity
                dir = Vector3.Normalize(ChaseTarget.Position - Ped.Position)
                dist = ChaseTarget.Position.DistanceTo(Ped.Position)
                dir.Z = 0
                ' The point lies 65% of the distance along the flattened direction and is raised
                ' by the largest of ArcHeight, 2 and 0.4 times the distance. Example: a level
                ' target 10 m away with ArcHeight 5 gives a point 6.5 ahead and 5 up, so
                ' ChaseDistance is about 8.2.
                ChasePoint = Ped.Position + dir * CSng(dist) * 0.65F + Vector3.WorldUp * CSng(System.Math.Max(ArcHeight, System.Math.Max(2, dist * 0.4)))
                ArcHeight = 0
                ChaseDistance = Ped.Position.DistanceTo(ChasePoint)
                ChaseMode = 1
                IsChaseAborted = False
                ChaseStartTime = Now
            End If
        End Sub

        ''' <summary>
        ''' Advances ActiveAnimCount by one step per call. Phases 1 to 3 play and freeze the leap
        ''' clip, 4 flies to ChasePoint, 5 grabs a moving target, and 101 closes in. Any phase times
        ''' out after 2000 ms.
        ''' </summary>
        Private Sub UpdateChase()
            Dim dir As Vector3
            Dim speedFactor As Double
            If ActiveAnimCount > 0 Then
                LastTargetTime = Now
                If Now.Subtract(ChaseStartTime).TotalMilliseconds > 2000 OrElse Not THelper.Exists(ChaseTarget) Then
                    IsChaseAborted = True
                    StopAnimation()
                    Exit Sub
                End If
                dir = Vector3.Normalize(ChaseTarget.Position - Ped.Position)
                ' Below phase 5 the ped steers at ChasePoint. From phase 5 on it steers at the
                ' target itself.
                If ActiveAnimCount < 5 Then dir = Vector3.Normalize(ChasePoint - Ped.Position)
                ApplyDirection(dir, True)
                If ActiveAnimCount = 1 Then
                    If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.ChaseDict1, AnimNames.ChaseAnim1, 1) Then
                        THelper.anim_playPedAnim(Ped, AnimNames.ChaseDict2, AnimNames.ChaseAnim2, 8, THelper.animFlags.unk2_air, False, 1, 0.103667065501213, True)
                    Else
                        ActiveAnimCount = 2
                    End If
                ElseIf ActiveAnimCount = 2 Then
                    If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.ChaseDict3, AnimNames.ChaseAnim3, 0.211999893188477) Then ActiveAnimCount = 3
                ElseIf ActiveAnimCount = 3 Then
                    If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.ChaseDict4, AnimNames.ChaseAnim4, 1) Then
                        THelper.anim_playPedAnim(Ped, AnimNames.ChaseDict5, AnimNames.ChaseAnim5, 8, THelper.animFlags.unk2_air, False, 1, AimSpeed, True)
                    Else
                        ' A speed of 0.01 effectively freezes the clip while the velocity set in
                        ' phase 4 carries the ped.
                        THelper.anim_setAnimSpeed(Ped, AnimNames.ChaseDict6, AnimNames.ChaseAnim6, 0.01)
                        ActiveAnimCount = 4
                    End If
                ElseIf ActiveAnimCount = 4 Then
                    ' Remaining distance over ChaseDistance, clamped to 0.1 to 1. Example: 4.1 of
                    ' 8.2 left gives 0.5, so the velocity is 40 along dir.
                    speedFactor = System.Math.Max(0.1, System.Math.Min(1, Ped.Position.DistanceTo(ChasePoint) / ChaseDistance))
                    Ped.Velocity = dir * 80 * CSng(speedFactor)
                    If speedFactor < 0.3 AndAlso Not IsFollowing Then ResumeAnimation()
                    If Not IsFollowing Then
                        ' Latches True once the target has moved over 1.5 from LastTargetPosition
                        ' or moves faster than 3.
                        IsFollowing = ChaseTarget.Position.DistanceTo(LastTargetPosition) > 1.5 OrElse ChaseTarget.Velocity.Length() > 3
                    End If
                    ' Below 0.11 means within roughly a tenth of ChaseDistance. Because of the 0.1
                    ' floor, the flight ends by itself once under that ratio.
                    If speedFactor < 0.11 OrElse (IsFollowing AndAlso Ped.Position.DistanceTo(ChasePoint) < 1) Then
                        If IsFollowing Then
                            ActiveAnimCount = 5
                        Else
                            ActiveAnimCount = 101
                        End If
                    End If
                ElseIf ActiveAnimCount = 5 Then
                    ' Grab attempts repeat on every call until the ped is within 5 of the target
                    ' or touching it.
                    TryGrab(ChaseTarget.Position, ChaseTarget, True)
                    If Ped.Position.DistanceTo(ChaseTarget.Position) < 5 OrElse Ped.IsTouching(ChaseTarget) Then
                        StopHoldAnims(10)
                        IsFollowing = False
                        ActiveAnimCount = 101
                    End If
                ElseIf ActiveAnimCount = 101 Then
                    ' Closes 4% of the gap to dir*80 per call. Starting from rest, the first call
                    ' gives 3.2 along dir.
                    Ped.Velocity = Ped.Velocity + (dir * 80 - Ped.Velocity) * 0.04F
                    If Not IsFollowing Then ResumeAnimation()
                    ' Ends the chase when within 2 or touching. Otherwise the 2000 ms timeout
                    ' above stops it.
                    If Ped.Position.DistanceTo(ChaseTarget.Position) < 2 OrElse Ped.IsTouching(ChaseTarget) Then
                        StopAnimation()
                        Exit Sub
                    End If
                End If
            End If
        End Sub
    End Class
End Class
