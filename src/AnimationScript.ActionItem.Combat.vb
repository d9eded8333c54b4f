' Drives one AI-controlled ped in combat: it picks a target, moves toward it, and works through a
' shuffled queue of randomized attacks. FindTarget chooses the entity to act on. It holds a living
' target for 10 seconds and otherwise falls back to GuardedPed and then HuntedPed. It replaces a
' ped riding a vehicle with that vehicle, and it zeroes MoveTarget. ChaseTarget closes the gap to
' MoveTarget by running, by street leaps, or by steering. UpdateAttack refills AttackOptions and
' carries out CurrentAttack through Controller. AdvanceAttack and ChooseNextAttack share Phase,
' PhaseLimit, LastHit and TimeLimit to decide when the next queued attack takes over and what
' range it needs.
Imports GTA
Imports GTA.Math

Partial Public Class AnimationScript
    Inherits Script

    Partial Private Class ActionItem

        Public Controller As PedController
        Public GuardedPed As Ped
        Public HuntedPed As Ped
        Public AllyPeds As List(Of Ped)
        ''' <summary>
        ''' Stamped each time a RunTo task is issued, so ChaseTarget reissues RunTo at most once per
        ''' 1000 ms.
        ''' </summary>
        Private LastRunTask As Date
        Private IsStuck As Boolean
        ''' <summary>
        ''' Kept between FindTarget calls and cleared there when it is dead and the controller is
        ''' not ready, or when it is too far from the camera.
        ''' </summary>
        Private CurrentTarget As Entity
        ''' <summary>
        ''' Restamped by every ChooseNextAttack call, even one that keeps the current attack.
        ''' UpdateAttack rotates attacks once more than TimeLimit ms have passed since it.
        ''' </summary>
        Private LastHit As Date
        ''' <summary>
        ''' Holds values from 5000 to 9999, which fit well inside Int16.
        ''' </summary>
        Private TimeLimit As Int16
        Private Phase As Byte
        ''' <summary>
        ''' Set from randomGenerator.Next ranges whose upper bound is exclusive, so it ranges from 1
        ''' to 9.
        ''' </summary>
        Private PhaseLimit As Byte
        ''' <summary>
        ''' The attack range: UpdateAttack returns before attacking unless the ped is closer than
        ''' this. It is forced to 100 while a captive or hostage is held.
        ''' </summary>
        Private Distance As Double
        Private AttackOptions As List(Of AIAttacks)
        Private CurrentAttack As AIAttacks
        Private GroundTarget As Vector3
        Private IsTrackingPlayer As Boolean
        Private IsRetreating As Boolean

        ''' <summary>
        ''' Gap threshold for chasing. It becomes 2 when the gap exceeds 10 and 6 once the ped is
        ''' within reach, so a ped that closed to 2 only chases again past 6.
        ''' </summary>
        Private Reach As Double
        Private IsDodging As Boolean
        ''' <summary>
        ''' At 100 or more, ChooseNextAttack keeps the current attack.
        ''' </summary>
        Private TargetDistance As Double
        Private LastTargetChange As Date
        Private AimPoint As Vector3
        Private MoveTarget As Vector3
        Private TargetSpeed As Double
        Private ChaseSpeed As Double
        ''' <summary>
        ''' Set while street leaps are under way; ChaseTarget uses it to run the landing steps once,
        ''' when leaping stops.
        ''' </summary>
        Private IsLeaping As Boolean

        Private LastDirectPath As Date
        ''' <summary>
        ''' CanRetarget answers True for 500 ms after this stamp.
        ''' </summary>
        Private LastLook As Date

        Private Enemy As Ped
        ''' <summary>
        ''' Successful melee hits on Enemy; at 3 the Enemy lock is dropped.
        ''' </summary>
        Private EnemyHits As Int16

        Private IsFleeing As Boolean
        Private FleeStart As Date
        ''' <summary>
        ''' Incremented by every AdvanceAttack. Above 5, a ragdolled target with MaxHealth over 300
        ''' makes UpdateAttack flee.
        ''' </summary>
        Private Attempts As Int32

        Private Function FindTarget() As Entity
            Dim previousTarget As Entity
            Dim isReady As Boolean
            Dim result As Entity

            ' While an action is running, the stored target is returned as is, without the hold,
            ' fallback or vehicle rules below.
            If Controller.ActionCode > 0 Then
                Return CurrentTarget
            End If

            ' A living target is held for 10 seconds from LastTargetChange, which is restamped only when
            ' the returned target changes.
            If Exists(CurrentTarget) AndAlso CurrentTarget.IsAlive AndAlso (Now.Subtract(LastTargetChange).TotalMilliseconds < 10000) Then Return CurrentTarget

            previousTarget = CurrentTarget
            ' Readiness is captured before RefreshTarget so the dead and far target checks use the
            ' state from before the refresh.
            isReady = Controller.CanAct() AndAlso (Controller.ActionCode = 0)

            RefreshTarget()

            ' A dead target is kept only while the controller is ready to act.
            If Exists(CurrentTarget) AndAlso Not CurrentTarget.IsAlive AndAlso Not isReady Then
                CurrentTarget = Nothing
            End If

            If Exists(CurrentTarget) AndAlso
               (CurrentTarget.Position.DistanceTo(GameplayCamera.Position) > 200 OrElse
               Controller.Ped.Position.DistanceTo(GameplayCamera.Position) > 200) Then
                '' Reiniciar el target actual si se va demasiado lejos
                If Not hasEntityBeenDamagedByEnt(Controller.Ped, CurrentTarget, 1) AndAlso Not isReady Then
                    If CurrentTarget.MaxHealth < 300 Then
                        CurrentTarget = Nothing
                    End If
                Else
                    clearEntityLastDamageEntity(Controller.Ped)
                End If
            End If

            ' A covering ped without a target searches within 200 of the camera, with the two
            ' boolean flags set one way first and then the other.
            If Not Exists(CurrentTarget) AndAlso Controller.IsCovering Then
                CurrentTarget = FindNearestTarget(GameplayCamera.Position, 200, True, False)
                If Not Exists(CurrentTarget) Then CurrentTarget = FindNearestTarget(GameplayCamera.Position, 200, False, True)
            End If

            result = CurrentTarget

            ' MoveTarget is zeroed on every fresh pick.
            MoveTarget = Vector3.Zero

            If Not Exists(result) Then result = GuardedPed

            If Not Exists(result) Then result = HuntedPed

            ' A ped in a helicopter or plane yields no target; in any other vehicle the vehicle
            ' itself becomes the target.
            If isPed(result) AndAlso Exists(DirectCast(result, Ped).CurrentVehicle) Then
                If DirectCast(result, Ped).CurrentVehicle.Model.IsHelicopter OrElse
                   DirectCast(result, Ped).CurrentVehicle.Model.IsPlane Then
                    result = Nothing
                Else
                    result = DirectCast(result, Ped).CurrentVehicle
                End If
            End If

            ' A ped already held in Captive or Hostage is never returned as the target.
            If entityIs(result, Controller.Captive) OrElse
               entityIs(result, Controller.Hostage) Then
                result = Nothing
            End If

            ' Comparing against the target from before the refresh means swapping A for B
            ' restamps, while returning A again keeps the 10 second hold running.
            If Not entityIs(result, previousTarget) Then LastTargetChange = Now

            Return result
        End Function

        Private Function CanRetarget() As Boolean
            ' Allows retargeting briefly after the ped last looked around, or whenever the
            ' controller can act.
            Return Now.Subtract(LastLook).TotalMilliseconds < 500 OrElse Controller.CanAct()
        End Function

        Private Sub ChaseTarget(target As Entity)
            ' Stamped before the early returns, so every call counts as a state change even when
            ' nothing moves.
            Controller.LastStateChange = Now

            Dim direction As Vector3
            Dim approachPoint As Vector3
            Dim targetGap As Double
            Dim hasLineOfSight As Boolean
            Dim flatDistance As Double
            Dim ray As RaycastResult
            Dim shouldRun As Boolean
            Dim clearRay As RaycastResult

            If Controller.CaptureStage > 0 Then Return
            If Controller.CheckRecoveryNeeded() Then Return
            If IsFleeing Then Return

            direction = Vector3.Normalize(MoveTarget - Controller.Ped.Position)

            If Controller.NeedsReset Then Return

            ' A point 2 units short of MoveTarget on the line from the ped. With the ped at the
            ' origin and MoveTarget at (10,0,0) it is (8,0,0), giving a targetGap of 8.
            approachPoint = MoveTarget - Vector3.Normalize(MoveTarget - Controller.Ped.Position) * 2.0F

            targetGap = Controller.Ped.Position.DistanceTo(approachPoint)

            If Controller.ActionCode > 0 Then
                LastLook = Now
            End If

            ' While dodging, this whole positioning block is skipped and only the steering window
            ' below can move the ped.
            If Not IsDodging Then
                If targetGap > Reach Then
                    If Controller.Ped.Velocity.Length() > 2 Then
                        LastLook = Now
                    End If

                    If Exists(target) Then flatDistance = Controller.Ped.Position.DistanceTo2D(target.Position)

                    ' The ray starts 2 units along the direction to MoveTarget. With no target,
                    ' ray stays default, which the sight test never reads because of
                    ' short-circuiting.
                    If Exists(target) Then ray = World.Raycast(
                        Controller.Ped.Position + direction * 2.0F,
                        target.Position,
                        IntersectOptions.Everything,
                        Controller.Ped
                    )

                    ' Sight needs a horizontal distance under 75 and any of: an unblocked ray, a
                    ' ray stopped by the target or something attached to it, or the native
                    ' line-of-sight check. With no target (a covering ped heading for its cover
                    ' point) MoveTarget counts as in sight.
                    hasLineOfSight = Not Exists(target) OrElse flatDistance < 75 AndAlso
                        (
                            (Not ray.DitHitAnything OrElse entityIs(ray.HitEntity, target)) OrElse
                            (Exists(ray.HitEntity) AndAlso ray.HitEntity.IsAttachedTo(target)) OrElse
                            hasEntClearLOSToEnt(Controller.Ped, target, 17)
                        )

                    ' Out of sight or beyond 50 units, the ped leaps along streets, but only when
                    ' no map geometry lies in a 0.5 radius capsule reaching 1.5 above it.
                    ' IsLeaping marks that a leap was started.
                    If (Not hasLineOfSight OrElse flatDistance > 50) AndAlso
                       HasClearPath() Then
                        ' FindStreetRoute dereferences target. It is reached only with a target,
                        ' because with none hasLineOfSight is True and flatDistance stays 0.
                        Controller.ResetChase()
                        FindStreetRoute(target)

                        IsLeaping = True
                    Else
                        ' On the first pass after leaping stops, the ped's animation is reset and
                        ' its velocity cut to 10%. It then tries a grab at a random point 3 units
                        ' around the target.
                        If IsLeaping Then
                            IsLeaping = False

                            Controller.ResetAnimation()

                            Controller.Ped.Velocity *= 0.1F

                            If Exists(target) Then Controller.TryGrab(target.Position.Around(3.0F), Nothing, True)
                        End If

                        ' Running and direct-path checks happen only with no animation mode and no
                        ' action in progress.
                        If Controller.AnimationMode = 0 AndAlso Controller.ActionCode = 0 Then
                            shouldRun = True

                            If targetGap > 10 Then
                                Reach = 2
                            End If

                            If Exists(target) Then
                                ' A direct path needs the native sight check, plus either a gap
                                ' over 25 or a target not yet tracked. It is then confirmed by a
                                ' second ray from the ped's own position.
                                If hasEntClearLOSToEnt(Controller.Ped, target, 17) AndAlso (targetGap > 25 OrElse Not Controller.IsTracked(target)) Then
                                    clearRay = World.Raycast(
                                        Controller.Ped.Position,
                                        target.Position,
                                        IntersectOptions.Everything,
                                        Controller.Ped
                                    )

                                    If Not clearRay.DitHitAnything OrElse entityIs(clearRay.HitEntity, target) Then
                                        LastDirectPath = Now
                                        Controller.Initialize()
                                        ' A confirmed direct path opens the steering window below
                                        ' and skips the RunTo task.
                                        shouldRun = False
                                    End If
                                End If
                            End If

                            If shouldRun AndAlso Now.Subtract(LastRunTask).TotalMilliseconds > 1000 Then
                                LastRunTask = Now

                                Controller.ResetChase()
                                Controller.Ped.AlwaysKeepTask = False
                                ' AimPoint is the same 2-units-short point as approachPoint,
                                ' recomputed for the run task.
                                AimPoint = MoveTarget - Vector3.Normalize(MoveTarget - Controller.Ped.Position) * 2.0F
                                Controller.Ped.Task.RunTo(AimPoint)
                                Controller.Initialize()
                            End If
                        End If
                    End If
                Else
                    ' Leaving a retreat, the ped turns to MoveTarget and gains velocity equal to
                    ' the full offset. A MoveTarget 4 units away adds a vector of length 4.
                    If IsRetreating Then
                        IsRetreating = False

                        Controller.Ped.Task.TurnTo(MoveTarget)
                        Controller.Initialize()
                        Controller.Ped.Velocity += (MoveTarget - Controller.Ped.Position)
                    End If

                    ' This is the hysteresis step: Reach grows from 2 to 6 once the ped is within
                    ' reach.
                    If Reach = 2 Then Reach = 6
                End If
            End If

            ' LastDirectPath is stamped only when a direct clear path was found, so this steering block
            ' runs for 500 ms after that. TargetSpeed 20 gives 22 beyond a gap of 15 and 19.8
            ' within it. The result is clamped to 10..50, so TargetSpeed 5 still yields 10.
            If Now.Subtract(LastDirectPath).TotalMilliseconds < 500 Then
                If targetGap > 15 Then
                    ChaseSpeed = TargetSpeed * 1.1
                Else
                    ChaseSpeed = TargetSpeed * 0.99
                End If

                ' Example: TargetSpeed 50 at a gap of 20 gives 55, which is clamped to 50.
                ChaseSpeed = System.Math.Min(50, System.Math.Max(10, ChaseSpeed))

                Controller.ForwardSpeed = ChaseSpeed

                Controller.TryMoveTowardTarget(If(Exists(target), target.Position, MoveTarget))
            Else
                ' Outside the steering window the chase is reset on every call.
                Controller.ResetChase()
            End If

            If IsStuck Then
                Controller.ResetRecovery()
            End If
        End Sub

        Private Function HasClearPath() As Boolean
            ' Tests only map geometry in a capsule of radius 0.5 from the ped's position up to 1.5
            ' above it; entities do not block.
            Return Not World.RaycastCapsule(
                    Controller.Ped.Position,
                    Controller.Ped.Position + Vector3.WorldUp * 1.5F,
                    0.5F, IntersectOptions.Map
                    ).DitHitAnything
        End Function

        Private Sub FindStreetRoute(target As Entity)
            Dim direction As Vector3
            Dim routeLength As Double
            Dim destination As Vector3
            Dim streetPosition As Vector3
            Dim ray As RaycastResult

            ' Routes only when no action runs; otherwise the call does nothing.
            If Controller.ActionCode = 0 Then
                With Controller.Ped
                    ' The ped slows to 20% before the route is computed.
                    .Velocity *= 0.2F
                End With

                direction = Vector3.Normalize(target.Position - Controller.Ped.Position)
                ' Z is zeroed so the probes advance horizontally toward the target.
                direction.Z = 0

                ' Fallback destination 10 units ahead, used when the first probe is already
                ' blocked.
                destination = Controller.Ped.Position + direction * 10

                ' Probes at 15, 20 … 50 units (eight steps), each snapped to the next street
                ' position.
                For offset As Int16 = 15 To 50 Step 5
                    streetPosition = World.GetNextPositionOnStreet(Controller.Ped.Position + direction * offset)

                    ray = World.Raycast(
                        Controller.Ped.Position + Vector3.WorldUp,
                        streetPosition + Vector3.WorldUp * 2,
                        IntersectOptions.Map
                        )

                    ' Each clear probe pushes the destination further out; the first blocked probe
                    ' stops the search. The farthest clear probe before any blockage wins.
                    If Not ray.DitHitAnything Then
                        destination = streetPosition
                    Else
                        Exit For
                    End If
                Next

                direction = Vector3.Normalize(destination - Controller.Ped.Position)
                direction.Z = 0

                routeLength = destination.DistanceTo(Controller.Ped.Position)

                ' The camera point sits halfway along the route, above the ground under the ped,
                ' at a height equal to the route length clamped to 15..50. A 30-unit route gives
                ' 15 ahead and 30 up; a 10-unit route gives 5 ahead and 15 up.
                Controller.LastCameraPoint = getGroundPos(Controller.Ped.Position) + direction * CSng(routeLength * 0.5) + Vector3.WorldUp * CSng(System.Math.Max(15, System.Math.Min(50, routeLength)))

                Controller.UpdateState(True)
            End If
        End Sub

        Private Function IsRagdolled(target As Entity) As Boolean
            ' Anything that is not a ped counts as not ragdolled.
            Return (
                    isPed(target) AndAlso
                    DirectCast(target, Ped).IsRagdoll
                    )
        End Function

        ''' <summary>
        ''' Applies the current attack to the target, or runs the flee timer, as the state allows.
        ''' The attack work happens only on every 100th value of stateCounter.
        ''' </summary>
        Private Sub UpdateAttack(target As Entity)
            Dim elapsed As Double
            Dim inVehicle As Boolean
            Dim pool As List(Of AIAttacks)
            Dim index As Int32
            If Controller.CheckRecoveryNeeded() Then Return

            If IsFleeing Then
                elapsed = Now.Subtract(FleeStart).TotalMilliseconds

                ' Fleeing lasts at most 5000 ms, or ends after 2500 ms once the target is no
                ' longer ragdolled.
                If (elapsed > 5000) OrElse
                   (Not IsRagdolled(target) AndAlso elapsed > 2500) Then
                    IsFleeing = False
                End If
            Else
                ' Against a ragdolled target with MaxHealth over 300, more than 5 attempts make
                ' the ped give up. It rotates the attack, releases any held ped, and flees.
                If Exists(target) AndAlso target.MaxHealth > 300 AndAlso IsRagdolled(target) Then
                    If Attempts > 5 Then
                        ChooseNextAttack()

                        If Exists(Controller.Captive) Then Controller.ReleaseCaptive()
                        If Exists(Controller.Hostage) Then Controller.ReleaseHostage()

                        IsFleeing = True
                        FleeStart = Now

                        Return
                    End If
                End If

                If stateCounter Mod 100 = 0 Then
                    ' Attacking is skipped while a ground target is set, or while tracking the
                    ' player when the player is the target.
                    If GroundTarget = Vector3.Zero AndAlso
                       Not (IsTrackingPlayer AndAlso entityIs(target, Game.Player.Character)) Then

                        ' GuardedPed, allies, and vehicles carrying any of them are never
                        ' attacked. The target is cleared, so Controller.Target becomes Nothing as
                        ' well.
                        If Exists(target) AndAlso (entityIs(target, GuardedPed) OrElse
                           pedListContains(AllyPeds, target.Handle) OrElse
                           IsVehicleOccupiedByAlly(target)) Then target = Nothing

                        ' eatHead is aimed at a held ped, preferring the captive over the hostage.
                        If CurrentAttack = AIAttacks.eatHead Then
                            If Exists(Controller.Captive) Then
                                target = Controller.Captive
                            ElseIf Exists(Controller.Hostage) Then
                                target = Controller.Hostage
                            End If
                        End If

                        Controller.Target = target

                        If Exists(target) Then
                            ' Refills with eight entries, melee three times, so melee tends to
                            ' come up most. Removing random entries from the pool shuffles them
                            ' into AttackOptions. grabNMelee is not among them.
                            If AttackOptions.Count <= 0 Then
                                pool = New List(Of AIAttacks)
                                pool.Add(AIAttacks.melee)
                                pool.Add(AIAttacks.melee)
                                pool.Add(AIAttacks.melee)
                                pool.Add(AIAttacks.grabNThrow)
                                pool.Add(AIAttacks.shootSpikes)
                                pool.Add(AIAttacks.shootSpikesTarget)
                                pool.Add(AIAttacks.groundSpikes)
                                pool.Add(AIAttacks.eatHead)

                                While pool.Count > 0
                                    index = randomGenerator.Next(0, pool.Count)

                                    AttackOptions.Add(pool.Item(index))

                                    pool.RemoveAt(index)
                                End While

                                ' TimeLimit is a random limit between 5000 and 10000 milliseconds for
                                ' the current attack.
                                TimeLimit = CShort(randomGenerator.Next(5000, 10000))

                                ' Pops the first queued attack and sets its phase limit and range.
                                ChooseNextAttack()
                            End If

                            ' Attacks rotate after TimeLimit milliseconds since LastHit or once PhaseLimit
                            ' phases are done, but never while dodging.
                            If Now.Subtract(LastHit).TotalMilliseconds > TimeLimit OrElse
                                Phase >= PhaseLimit Then
                                If Not IsDodging Then ChooseNextAttack()
                            End If

                            ' Captured before any warp below, from the target as it stood before
                            ' the melee Enemy swap.
                            inVehicle = isPed(target) AndAlso Exists(DirectCast(target, Ped).CurrentVehicle)

                            ' A target in a helicopter or plane forces grabNThrow. Phase,
                            ' PhaseLimit and Distance stay as the previous attack set them.
                            If isPed(target) AndAlso Exists(DirectCast(target, Ped).CurrentVehicle) AndAlso
                                (
                                        DirectCast(target, Ped).CurrentVehicle.Model.IsHelicopter OrElse
                                        DirectCast(target, Ped).CurrentVehicle.Model.IsPlane
                                ) Then
                                CurrentAttack = AIAttacks.grabNThrow
                            End If

                            If Exists(Controller.Captive) OrElse
                                Exists(Controller.Hostage) Then
                                Distance = 100.0
                            End If

                            ' Attacks only within Distance; while dodging, only melee may proceed.
                            If Not ((Not IsDodging OrElse CurrentAttack = AIAttacks.melee) AndAlso
                                    Controller.Ped.Position.DistanceTo(target.Position) < Distance) Then
                                Return
                            End If

                            If CurrentAttack = AIAttacks.eatHead Then
                                ' A successful hijack counts as one phase.
                                If Controller.TryHijack(True) Then AdvanceAttack()
                            ElseIf CurrentAttack = AIAttacks.shootSpikes OrElse
                                    CurrentAttack = AIAttacks.shootSpikesTarget OrElse
                                    CurrentAttack = AIAttacks.groundSpikes Then
                                ' shootSpikes fires without a set target, unlike
                                ' shootSpikesTarget.
                                If CurrentAttack = AIAttacks.shootSpikes Then Controller.Target = Nothing
                                Controller.BeginEat()
                                If inVehicle Then
                                    If isPed(target) Then
                                        DirectCast(target, Ped).Task.ClearAllImmediately()
                                        DirectCast(target, Ped).Task.WarpOutOfVehicle(DirectCast(target, Ped).CurrentVehicle)
                                    End If
                                End If
                                ' The ped's tasks are cleared if it moves faster than 1, so it
                                ' stands still for the eat step.
                                If Controller.Ped.Velocity.Length() > 1 Then
                                    Controller.Ped.Task.ClearAllImmediately()
                                End If
                                If Controller.UpdateEat() Then
                                    AdvanceAttack()
                                End If
                            ElseIf CurrentAttack = AIAttacks.grabNThrow OrElse
                                CurrentAttack = AIAttacks.grabNMelee Then
                                ' With someone held, grabNThrow advances when a capture starts and
                                ' grabNMelee when a spike update succeeds. With nobody held and no
                                ' capture in progress, a capture of the target is attempted.
                                If Exists(Controller.Captive) OrElse
                                    Exists(Controller.Hostage) Then
                                    Controller.BeginSpike()
                                    If inVehicle Then
                                        If isPed(target) Then
                                            DirectCast(target, Ped).Task.ClearAllImmediately()
                                            DirectCast(target, Ped).Task.WarpOutOfVehicle(DirectCast(target, Ped).CurrentVehicle)
                                        End If
                                    End If
                                    If CurrentAttack = AIAttacks.grabNThrow Then
                                        If Controller.TryStartCapture() Then
                                            AdvanceAttack()
                                        End If
                                    ElseIf Controller.UpdateSpike() Then
                                        AdvanceAttack()
                                    End If
                                ElseIf Controller.CaptureStage = 0 Then
                                    Controller.TryCapture(target, False)
                                End If
                            Else
                                If CurrentAttack = AIAttacks.melee Then
                                    ' Melee sticks to one Enemy for three successful hits.
                                    ' EnemyHits counts those hits and is reset with each new
                                    ' Enemy.
                                    If Not Exists(Enemy) Then
                                        ' TryCast yields Nothing for a vehicle target, so vehicles
                                        ' never become Enemy.
                                        Enemy = TryCast(target, Ped)
                                        EnemyHits = 0
                                    End If

                                    If Exists(Enemy) AndAlso
                                       EnemyHits < 3 Then
                                        ' Control de target para golpear 3 veces al enemigo antes de cambiar
                                        target = Enemy
                                    End If
                                End If

                                Controller.BeginSpike()
                                If inVehicle Then
                                    If isPed(target) Then
                                        DirectCast(target, Ped).Task.ClearAllImmediately()
                                        DirectCast(target, Ped).Task.WarpOutOfVehicle(DirectCast(target, Ped).CurrentVehicle)
                                    End If
                                End If

                                ' Each successful spike update counts as a phase. For melee it
                                ' also counts a hit, and the third hit frees Enemy for the next
                                ' pick.
                                If Controller.UpdateSpike() Then
                                    If CurrentAttack = AIAttacks.melee Then
                                        EnemyHits += 1

                                        If Exists(Enemy) AndAlso EnemyHits >= 3 Then
                                            Enemy = Nothing
                                        End If
                                    End If
                                    AdvanceAttack()
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Phase counts completed steps of the current attack; PhaseLimit is how many it gets before
        ''' the next one is chosen.
        ''' </summary>
        Private Sub AdvanceAttack()
            ' Attempts keeps growing across attack changes, while Phase restarts at 0 with each
            ' new attack.
            Phase += 1
            Attempts += 1

            If Phase >= PhaseLimit Then ChooseNextAttack()
        End Sub

        Private Sub ChooseNextAttack()
            ' Stamped before the early return, so even a refused rotation postpones the next
            ' TimeLimit rotation.
            LastHit = Now
            Dim attackCode As Int16

            ' At a TargetDistance of 100 or more, or with AttackOptions empty until UpdateAttack
            ' refills it, only LastHit is restamped, so the current attack and its phase count are
            ' kept.
            If TargetDistance >= 100 OrElse AttackOptions.Count <= 0 Then Return

            Phase = 0

            ' Default for an attack not matched below: 1..5 phases, range 1, and AttackKind
            ' shootSpikes.
            PhaseLimit = CByte(randomGenerator.Next(1, 6))

            Distance = 1.0

            TimeLimit = CShort(randomGenerator.Next(5000, 10000))

            ' Attacks are taken from the front of AttackOptions.
            attackCode = CShort(AttackOptions.Item(0))
            AttackOptions.RemoveAt(0)

            Controller.AttackKind = AttackKind.shootSpikes

            ' shootSpikes gets 3..9 phases and range 45; eatHead gets 3..6 phases and keeps range
            ' 1.
            If attackCode = AIAttacks.shootSpikes Then
                PhaseLimit = CByte(randomGenerator.Next(3, 10))
                Distance = 45.0
            ElseIf attackCode = AIAttacks.eatHead Then
                PhaseLimit = CByte(randomGenerator.Next(3, 7))
            ElseIf attackCode = AIAttacks.groundSpikes Then
                ' groundSpikes gets 1..3 phases and range 50; grabNThrow gets 1..3 phases and
                ' range 15.
                PhaseLimit = CByte(randomGenerator.Next(1, 4))

                Distance = 50.0
            ElseIf attackCode = AIAttacks.grabNThrow Then ''Agarrar y tirar
                PhaseLimit = CByte(randomGenerator.Next(1, 4))

                Controller.AttackKind = AttackKind.shootSpikes

                Distance = 15.0
            ElseIf attackCode = AIAttacks.shootSpikesTarget Then

                ' shootSpikesTarget gets 1..2 phases and range 25.
                PhaseLimit = CByte(randomGenerator.Next(1, 3))
                Controller.AttackKind = AttackKind.shootSpikes
                Distance = 25.0

            ElseIf attackCode = AIAttacks.grabNMelee Then
                ' grabNMelee gets 2..5 phases, range 25 and AttackKind groundSpikes; melee gets
                ' 1..2 phases, range 15 and AttackKind eatHead.
                PhaseLimit = CByte(randomGenerator.Next(2, 6))
                Controller.AttackKind = AttackKind.groundSpikes

                Distance = 25.0

            ElseIf attackCode = AIAttacks.melee Then
                PhaseLimit = CByte(randomGenerator.Next(1, 3))
                Controller.AttackKind = AttackKind.eatHead
                Distance = 15.0
            End If

            CurrentAttack = CType(attackCode, AIAttacks)

        End Sub

        Private Function IsVehicleOccupiedByAlly(ByVal target As Entity) As Boolean
            Dim occupant As Ped

            ' A non-vehicle returns False. Seats -1 (the driver seat) through 14 are scanned, and
            ' the first occupant that is GuardedPed or an ally returns True.
            If isVehicle(target) Then
                Dim vehicle As Vehicle = DirectCast(target, Vehicle)

                For seat As Int16 = -1 To 14
                    occupant = vehicle.GetPedOnSeat(CType(seat, VehicleSeat))

                    If Exists(occupant) AndAlso (
                        entityIs(occupant, GuardedPed) OrElse
                        pedListContains(AllyPeds, occupant.Handle)
                        ) Then
                        Return True
                    End If
                Next
            End If

            Return False
        End Function
    End Class
End Class
