' Runs the per-tick behaviour of one AI-driven ped owned by a PedController. UpdateBehaviour
' chooses a target: it keeps the current one, finds a new one, or falls back to Captive and then
' Hostage. From the target it derives MoveTarget and an offset AimPoint, handles get-up and stuck
' state, and then passes control to ChaseTarget and UpdateAttack. FindNearestTarget keeps a
' cached, distance-sorted list of nearby live entities and filters it on each call. Most decisions
' compare the Date fields against Now, and once the ped is dead UpdateBehaviour calls Cleanup,
' which removes this item from the shared pendingActions collection.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native
Imports GTA.Math

Partial Public Class AnimationScript

    Partial Private Class ActionItem      'AllAI
        Public IsAlive As Boolean
        Public Marker As Blip
        Private GuardsPlayer As Boolean
        Private HuntsPlayer As Boolean
        Private LastMoved As Date
        Public StepLevel As Short
        Private Radius As Double
        Private LastAttack As Date
        Private CoverPoint As Vector3

        Public Speed As Double

        Private IsAiming As Boolean
        Private LastLunge As Date

        Private Knockback As Vector3
        Private GetUpStart As Date
        Private LastRagdoll As Date

        Private Pending As Double
        Private Destination As Vector3
        Private LastCover As Date
        Private LastRelocation As Date
        Private LastPlayerCheck As Date                           'times when closest target was considered dead (needs to remain dead for a while)
        Private WasGettingUp As Boolean
        Private FallCount As Integer
        Private LastWeaponUse As Date
        Private LastHealth As Integer
        Private LookPoint As Vector3
        ''' <summary>
        ''' Sorted nearest first from Controller.Ped's position, not from the position passed in;
        ''' only FindNearestTarget rebuilds it.
        ''' </summary>
        Private candidateEntities As New List(Of Entity)
        Private lastCandidateScan As Date


        ''' <summary>
        ''' Releases the blip and the ped and drops this item from AnimationScript.pendingActions,
        ''' so after this call the item is no longer in the shared collection.
        ''' </summary>
        Public Sub Cleanup()
            If THelper.blipExists(Marker) Then Marker.Remove()
            If THelper.Exists(Controller.Ped) Then THelper.MarkAsNoLongerNeeded(Controller.Ped, 10000, False)
            Controller.ResetPedHealth()
            AnimationScript.pendingActions.Remove(Me)
        End Sub

        ''' <summary>
        ''' The cached list is shared across calls with different includePeds and includeVehicles
        ''' flags; those flags and the pursuer check are applied to it afresh on each call.
        ''' </summary>
        Private Function FindNearestTarget(position As Vector3, radius As Double, includePeds As Boolean, includeVehicles As Boolean) As Entity
            ' Each instance keeps its own candidate list, rebuilt at most once per 1000 ms from the
            ' position and radius of the call that rebuilds it.
            If Now.Subtract(lastCandidateScan).TotalMilliseconds > 1000 Then
                lastCandidateScan = Now
                candidateEntities.Clear()
                For Each ent As Entity In World.GetNearbyEntities(position, CSng(radius))
                    ' An exception while inspecting one entity is swallowed, so a single failing
                    ' entity does not abort the whole rescan.
                    Try
                        If THelper.Exists(ent) AndAlso ent.Handle <> Controller.Ped.Handle AndAlso Not ent.IsAttachedTo(Controller.Ped) AndAlso ent.IsAlive Then
                            If Not (THelper.entityIs(ent, Controller.Captive) OrElse THelper.entityIs(ent, Controller.Hostage)) Then
                                candidateEntities.Add(ent)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
                ' The sort uses the controlled ped's position, so the first candidate that passes
                ' the filter below is the nearest one to this ped.
                THelper.orderListByDistance(candidateEntities, Controller.Ped.Position, True)
            End If
            For Each candidate As Entity In candidateEntities
                If (includePeds AndAlso THelper.isPed(candidate)) OrElse (includeVehicles AndAlso THelper.isVehicle(candidate)) Then
                    Dim pursuer As PedController = FindPursuerFor(candidate)
                    ' A candidate is skipped only when it has a pursuer, that pursuer is covering,
                    ' and this controller is covering too.
                    If pursuer Is Nothing OrElse Not pursuer.IsCovering OrElse Not Controller.IsCovering Then
                        Return candidate
                    End If
                End If
            Next
            ' Also reached when the cache is empty or every candidate was filtered out.
            Return Nothing
        End Function

        Public Sub UpdateBehaviour()
            ' Captured once at the start, so the relocation check and the aiming logic later in
            ' the tick both see the same readiness.
            Dim ready As Boolean = Controller.CanAct() AndAlso Controller.ActionCode = 0
            If Not Controller.Ped.IsVisible Then Controller.Ped.IsVisible = True
            If AnimationScript.canSpawn Then
                ' LastHealth changes only when health differs. Example: LastHealth 800 and health
                ' now reads -20, so health is set back to 800, the ped is revived and its tasks
                ' are cleared before LastHealth is refreshed.
                If LastHealth <> Controller.Ped.Health Then
                    If Controller.Ped.Health < 0 AndAlso LastHealth > 500 Then
                        Controller.Ped.Health = LastHealth
                        [Function].Call(Hash.REVIVE_INJURED_PED, Controller.Ped)
                        Controller.Ped.Task.ClearAllImmediately()
                    End If
                    LastHealth = Controller.Ped.Health
                End If
            End If
            If Controller.Ped.IsDead Then
                ' A dead ped is cleaned up and nothing else runs this tick.
                Cleanup()
            Else
                ' Both slots remember that they held the player, so a stale player ped is
                ' replaced by the current player character.
                If THelper.entityIs(GuardedPed, Game.Player.Character) Then GuardsPlayer = True
                If THelper.entityIs(HuntedPed, Game.Player.Character) Then HuntsPlayer = True
                If GuardsPlayer AndAlso Not THelper.Exists(GuardedPed) Then GuardedPed = Game.Player.Character
                If HuntsPlayer AndAlso Not THelper.Exists(HuntedPed) Then HuntedPed = Game.Player.Character
                Controller.Ped.BlockPermanentEvents = True
                ' Runs only on ticks where stateCounter is a multiple of 100. Within 200 units of
                ' the camera the timer is just refreshed; farther away for over 5000 ms, a ped
                ' that is not ready has its tasks cleared.
                If AnimationScript.stateCounter Mod 100 = 0 Then
                    If Controller.Ped.Position.DistanceTo(GameplayCamera.Position) < 200 Then
                        LastRelocation = Now
                    ElseIf Now.Subtract(LastRelocation).TotalMilliseconds > 5000 Then
                        If Not ready Then
                            LastRelocation = Now
                            Controller.Ped.Task.ClearAllImmediately()
                        End If
                    End If
                End If
                Dim target As Entity = CurrentTarget
                ' The current target is kept only while CanRetarget is true and it exists. Captive
                ' and then Hostage are the fallbacks.
                If Not (CanRetarget() AndAlso THelper.Exists(target)) Then target = FindTarget()
                If Not THelper.Exists(target) Then
                    target = Controller.Captive
                    If Not THelper.Exists(target) Then target = Controller.Hostage
                End If
                ' Cleared every tick so that a stale destination never carries over.
                MoveTarget = Vector3.Zero
                If Controller.IsCovering AndAlso Not THelper.Exists(target) Then
                    ' The cover point is picked once, from a random spot within 500 units. Its
                    ' height is the ground found from 100 units above that spot, plus 50.
                    If CoverPoint = Vector3.Zero Then
                        CoverPoint = Controller.Ped.Position.Around(500)
                        CoverPoint.Z = (THelper.getGroundPos(CoverPoint + Vector3.WorldUp * 100) + Vector3.WorldUp * 50).Z
                    End If
                End If
                If THelper.Exists(target) Then
                    ' A dead player as target switches the ped into tracking mode, which sends it
                    ' to CoverPoint instead of the body.
                    If THelper.entityIs(target, Game.Player.Character) AndAlso target.IsDead Then
                        If Not IsTrackingPlayer Then IsTrackingPlayer = True
                        LastPlayerCheck = Now
                    End If
                End If
                If THelper.Exists(target) AndAlso Not IsTrackingPlayer Then
                    MoveTarget = target.Position
                    CoverPoint = Vector3.Zero
                Else
                    If IsTrackingPlayer Then
                        ' Tracking ends 10000 ms after the dead player was last seen as the
                        ' target.
                        IsTrackingPlayer = Now.Subtract(LastPlayerCheck).TotalMilliseconds < 10000
                    End If
                    ' CoverPoint is zero unless the ped is covering, so here MoveTarget can remain
                    ' zero and skip the movement block.
                    MoveTarget = CoverPoint
                End If
                If Controller.CheckRecoveryNeeded() OrElse Controller.Ped.IsDead Then
                    If Controller.CanAct() Then Controller.ResetSubsystems()
                    ' A dead ped is ragdolled and its health reset, and the rest of the tick is
                    ' skipped.
                    If Controller.Ped.IsDead Then
                        THelper.setPedToRagdoll(Controller.Ped, 1000, 1000, 0, True, True, False)
                        Controller.ResetPedHealth()
                        Return
                    End If
                End If
                ' During recovery MoveTarget is zeroed, so the chase and attack block further down
                ' does not run.
                If Controller.CheckRecoveryNeeded() Then
                    MoveTarget = Vector3.Zero
                    WasGettingUp = True
                Else
                    If WasGettingUp Then
                        WasGettingUp = False
                        ' The first tick after recovery counts one fall; the 11th fall resets the
                        ' counter and skips that tick.
                        FallCount += 1
                        If FallCount > 10 Then
                            FallCount = 0
                            Return
                        End If
                    End If
                    ' Refreshed on every tick without recovery, so the timeout below can only be
                    ' exceeded during a long recovery.
                    LastRagdoll = Now
                End If
                Dim delay As Short = 4500
                If THelper.entityIs(target, Game.Player.Character) Then delay = 2500
                ' Example: recovering for 3000 ms against the player (delay 2500) restarts the
                ' timer and skips the get-up and movement logic for this tick.
                If Now.Subtract(LastRagdoll).TotalMilliseconds > delay Then
                    LastRagdoll = Now
                Else
                    ' A getting-up animation is cancelled, and a ground point 10 units ahead along
                    ' the ped's facing becomes the spot to move to.
                    If Controller.Ped.IsGettingUp Then
                        Controller.Ped.Task.ClearAllImmediately()
                        GroundTarget = THelper.getGroundPos(Controller.Ped.Position + THelper.RotationToDirection(Controller.Ped.Rotation) * 10)
                        GetUpStart = Now
                    End If
                    ' While a ground target is set, each tick refreshes LastRecoveryTime, clears
                    ' RotationNudge and sets RotationOverride from ForceVector's rotation.
                    If GroundTarget <> Vector3.Zero Then
                        Controller.RotationOverride = THelper.directionToRotation(Controller.ForceVector, 0)
                        Controller.RotationOverride.X = 0
                        Controller.RotationNudge = Vector3.Zero
                        Controller.LastRecoveryTime = Now
                        ' The ground target is dropped after 1500 ms or once within 1 unit; until
                        ' then it overrides MoveTarget.
                        If Now.Subtract(GetUpStart).TotalMilliseconds > 1500 OrElse Controller.Ped.Position.DistanceTo(GroundTarget) < 1 Then
                            GroundTarget = Vector3.Zero
                        Else
                            MoveTarget = GroundTarget
                        End If
                    End If
                    If THelper.Exists(target) Then
                        ' A target moving faster than 8 refreshes LastMoved.
                        If target.Velocity.Length() > 8 Then LastMoved = Now
                    End If
                    ' IsStuck stays true for 5000 ms after LastMoved. After that it is true when
                    ' the height differs from MoveTarget by more than 1, or when a 1-unit capsule
                    ' cast downward from MoveTarget, ignoring the target, hits nothing.
                    IsStuck = Now.Subtract(LastMoved).TotalMilliseconds < 5000
                    If Not IsStuck Then
                        IsStuck = System.Math.Abs(Controller.Ped.Position.Z - MoveTarget.Z) > 1
                        If Not IsStuck Then
                            Dim hit As RaycastResult = World.RaycastCapsule(MoveTarget, MoveTarget + Vector3.WorldDown, 0.2F, IntersectOptions.Everything, target)
                            IsStuck = Not hit.DitHitAnything
                        End If
                    End If
                    If MoveTarget <> Vector3.Zero Then
                        ' The offset is 4 behind allies or the guarded ped and 15 behind anyone
                        ' else, plus StepLevel.
                        Dim offset As Double = 4
                        Dim height As Double = 0
                        If THelper.Exists(target) Then
                            If Not (THelper.pedListContains(AllyPeds, target.Handle) OrElse THelper.entityIs(GuardedPed, target)) Then offset = 15
                        End If
                        offset += StepLevel * 1
                        ' Normalized before Z is zeroed, so the horizontal vector is shorter than
                        ' 1 when there is a height difference.
                        Dim toTarget As Vector3 = Vector3.Normalize(MoveTarget - Controller.Ped.Position)
                        toTarget.Z = 0
                        Dim side As Vector3 = THelper.HeadingToDirection(THelper.directionToHeading(toTarget) + 90)
                        TargetSpeed = 0
                        ' Example: hostile target with StepLevel 2 gives offset 17, so AimPoint is
                        ' 2 units above MoveTarget, 17 units back along toTarget and 4 units to
                        ' the side of the +90 heading.
                        AimPoint = MoveTarget + Vector3.WorldUp * CSng(StepLevel) + Vector3.WorldUp * CSng(height) - toTarget * CSng(offset) + side * CSng(StepLevel) * 2
                        ' Within 20 units horizontally the aim point keeps the target's height and
                        ' ignores the StepLevel lift.
                        If MoveTarget.DistanceTo2D(Controller.Ped.Position) < 20 Then AimPoint.Z = MoveTarget.Z
                        ' Uses whichever of the aim point and the move target is nearer; more than
                        ' 20 units away counts as movement for the stuck timer.
                        TargetDistance = System.Math.Min(Controller.Ped.Position.DistanceTo(AimPoint), Controller.Ped.Position.DistanceTo(MoveTarget))
                        If TargetDistance > 20 Then LastMoved = Now
                        If THelper.Exists(target) Then TargetSpeed = target.Velocity.Length()
                        ' The cover point is abandoned once the ped is within 2 units of it.
                        If CoverPoint <> Vector3.Zero AndAlso TargetDistance < 2 Then CoverPoint = Vector3.Zero
                        If ready Then
                            LastAttack = Now
                            IsAiming = True
                        Else
                            ' On the first tick after aiming ends, 80% of the ped's horizontal
                            ' velocity is stored as Knockback and the lunge time is stamped,
                            ' unless the ped is recovering.
                            If IsAiming Then
                                IsAiming = False
                                If Not Controller.CheckRecoveryNeeded() Then
                                    Knockback = Controller.Ped.Velocity * 0.8F
                                    Knockback.Z = 0
                                    LastLunge = Now
                                End If
                            End If
                        End If
                        ' The ped dodges for 500 ms after the last ready tick.
                        IsDodging = Now.Subtract(LastAttack).TotalMilliseconds < 500
                        ' Chasing runs before attacking, and both run only when MoveTarget is set.
                        ChaseTarget(target)
                        UpdateAttack(target)
                    End If
                End If
            End If
        End Sub

    End Class
End Class
