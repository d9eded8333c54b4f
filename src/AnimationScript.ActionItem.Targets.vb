' Picks which ped an ActionItem's controller should attack. RefreshTarget runs at most once a
' second. It may drop or replace CurrentTarget, and when none is held and Controller.CanAct() is
' false it searches again for GuardedPed, then allies, then the controller's own ped.
' FindTargetFor filters the entities from getEntitiesAround using IsOtherPursuerOn and
' FindPursuerFor, then ranks what remains. The early FindTargetFor call in RefreshTarget runs
' before that pass's reloadEntitiesAround. Every method first sets
' TraceLog.DebugTrace.CurrentPhase to Phase.Idle.
Imports GTA.Math
Imports GTA

Partial Public Class AnimationScript
    Inherits Script

    Private Partial Class ActionItem
        ''' <summary>
        ''' Values are explicit and not contiguous: shootSpikesTarget is 22, so any integer
        ''' converted to this enum must use these exact numbers.
        ''' </summary>
        Public Enum AIAttacks As Integer
            melee = 1
            shootSpikes = 2
            shootSpikesTarget = 22
            groundSpikes = 3
            eatHead = 4
            grabNThrow = 5
            grabNMelee = 6
        End Enum

        ''' <summary>
        ''' Throttles RefreshTarget to one pass per 1000 ms. Its default Date value lies far in the
        ''' past, so the first call always runs a pass.
        ''' </summary>
        Private LastRefresh As Date
        ''' <summary>
        ''' Reference time for aging the current target: only a target held for more than 10000 ms
        ''' since this time can be dropped.
        ''' </summary>
        Private LastChange As Date

        ''' <summary>
        ''' True only when another controller already targets the subject and the subject has under
        ''' 500 health. The lists searched depend on this controller's state: stunned uses
        ''' allyControllers, sprinting uses enemyControllers, and any other state uses both.
        ''' </summary>
        Private Function IsOtherPursuerOn(ByVal subject As Entity) As Boolean
            TraceLog.DebugTrace.CurrentPhase = Global.Phase.Idle
            Dim controllers As New List(Of PedController)

            If Controller.IsStunned Then
                controllers.AddRange(allyControllers)
            ElseIf Controller.IsSprinting Then
                controllers.AddRange(enemyControllers)
            Else
                controllers.AddRange(allyControllers)
                controllers.AddRange(enemyControllers)
            End If

            For Each item In controllers
                ' Any exception from one controller is swallowed, so that controller is skipped
                ' and the scan goes on.
                Try
                    ' Excludes this ActionItem's own controller, so its own targeting never counts
                    ' as another pursuer.
                    If item IsNot Controller Then
                        If entityIs(item.Target, subject) AndAlso subject.Health < 500 Then
                            Return True
                        End If
                    End If
                Catch
                End Try
            Next

            Return False
        End Function

        ''' <summary>
        ''' True if GuardedPed or any ally is within radius, boundary included. AllyPeds must be
        ''' set, since AddRange rejects Nothing.
        ''' </summary>
        Private Function IsAnyPedWithin(ByVal position As Vector3, ByVal radius As Double) As Boolean
            TraceLog.DebugTrace.CurrentPhase = Global.Phase.Idle
            Dim peds As New List(Of Ped)

            If Exists(GuardedPed) Then peds.Add(GuardedPed)
            peds.AddRange(AllyPeds)

            For Each item In peds
                ' A ped whose Position throws is skipped instead of ending the search.
                Try
                    If item.Position.DistanceTo(position) <= radius Then
                        Return True
                    End If
                Catch ex As Exception
                End Try
            Next

            Return False
        End Function

        Private Sub RefreshTarget()
            TraceLog.DebugTrace.CurrentPhase = Global.Phase.Idle
            ' If called 400 ms after the last pass, nothing happens, and CurrentTarget keeps its
            ' value until a full second has passed.
            If Now.Subtract(LastRefresh).TotalMilliseconds >= 1000 Then
                LastRefresh = Now

                If Exists(CurrentTarget) Then
                    ' A target is dropped only when all three hold: it is older than 10 s, the
                    ' controller cannot act, and MaxHealth is under 300. At 12 s, a target with
                    ' MaxHealth 200 is cleared and one with 1000 is kept.
                    If Now.Subtract(LastChange).TotalMilliseconds > 10000 AndAlso Not Controller.CanAct() Then
                        If CurrentTarget.MaxHealth < 300 Then
                            CurrentTarget = Nothing
                        End If
                    End If
                End If


                ' While the controller cannot act, whoever attacks its own ped replaces the
                ' current target whenever it is a different entity.
                If Not Controller.CanAct() Then
                    Dim found As Ped = FindTargetFor(Controller.Ped)

                    If Exists(found) AndAlso Not entityIs(found, CurrentTarget) Then
                        CurrentTarget = found
                    End If
                End If

                ' Stops once a target is held. When the controller can act, CurrentTarget is left
                ' exactly as it is.
                If Exists(CurrentTarget) OrElse Controller.CanAct() Then Return


                reloadEntitiesAround(Game.Player.Character, 100, True, True, 100, -1)
                Dim entities = getEntitiesAround()
                ' This sorted local list is not read again in this method, because FindTargetFor
                ' fetches getEntitiesAround itself.
                orderListByDistance(entities, GameplayCamera.Position, True)

                Dim newTarget As Entity = Nothing
                ' Defending GuardedPed comes first. Otherwise the first ally with an attacker
                ' wins, and the controller's own ped is checked last.
                If Exists(GuardedPed) Then
                    newTarget = FindTargetFor(GuardedPed)
                Else
                    ' Reached only when there is no GuardedPed.
                    For Each ally In AllyPeds
                        newTarget = FindTargetFor(ally)
                        If Exists(newTarget) Then Exit For
                    Next
                    If Not Exists(newTarget) Then newTarget = FindTargetFor(Controller.Ped)
                End If


                ' As a last resort, attack another AI that is bound to or targeting
                ' GuardedPed.
                If Not Exists(newTarget) Then
                    If Exists(GuardedPed) Then
                        ' The first pending AI found hunting or targeting GuardedPed becomes the
                        ' target.
                        For Each otherAI In pendingActions
                            If entityIs(otherAI.HuntedPed, GuardedPed) OrElse entityIs(otherAI.CurrentTarget, GuardedPed) Then
                                newTarget = otherAI.Controller.Ped
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' Assigned even when it is Nothing, so a failed search clears the target.
                CurrentTarget = newTarget
            End If
        End Sub

        ''' <summary>
        ''' Returns whom to attack on behalf of the victim, or Nothing. The order is: an independent AI
        ''' targeting the victim, then whoever damaged the victim, then a cop when the victim is the
        ''' wanted player, then a target others already pursue.
        ''' </summary>
        Private Function FindTargetFor(ByVal victim As Ped) As Ped
            TraceLog.DebugTrace.CurrentPhase = Global.Phase.Idle

            ' An independent AI already targeting the victim wins at once, unless it is this
            ' controller or GuardedPed itself.
            For Each ai In independentControllers
                If Not ai Is Controller AndAlso entityIs(ai.Target, victim) Then
                    If Not entityIs(ai.Ped, GuardedPed) Then
                        Return ai.Ped
                    End If
                End If
            Next


            Dim candidates As New List(Of Entity)
            Dim pursued As New List(Of Entity)

            candidates.AddRange(getEntitiesAround)

            ' Iterates backwards so that RemoveAt does not shift the indices still to be visited.
            For i = candidates.Count - 1 To 0 Step -1
                Try
                    Dim ent As Entity = candidates(i)
                    If Exists(ent) AndAlso ent.IsAlive Then
                        ' Peds in helicopters or planes are never chosen.
                        If isPed(ent) AndAlso Exists(CType(ent, Ped).CurrentVehicle) AndAlso (CType(ent, Ped).CurrentVehicle.Model.IsHelicopter OrElse CType(ent, Ped).CurrentVehicle.Model.IsPlane) Then
                            candidates.RemoveAt(i)
                            Continue For
                        ElseIf isPed(ent) AndAlso Not CType(ent, Ped).IsHuman Then
                            candidates.RemoveAt(i)
                            Continue For
                        ElseIf IsOtherPursuerOn(ent) Then
                            candidates.RemoveAt(i)
                            pursued.Add(ent)
                            Continue For
                        End If

                        Dim other As PedController = FindPursuerFor(ent)
                        If Not other Is Nothing Then
                            ' Drops the entity when its own controller shares a state with this
                            ' one: both covering, both stunned, or both sprinting.
                            If (Controller.IsCovering AndAlso other.IsCovering) OrElse (Controller.IsStunned AndAlso other.IsStunned) OrElse (Controller.IsSprinting AndAlso other.IsSprinting) Then
                                candidates.RemoveAt(i)
                                Continue For
                            End If
                        End If
                    End If
                Catch
                End Try
            Next

            For Each candidate In candidates
                Try
                    ' The first candidate that damaged the victim wins. The victim's recorded
                    ' damager is cleared before returning.
                    If Exists(candidate) AndAlso candidate.IsAlive AndAlso isPed(candidate) AndAlso hasEntityBeenDamagedByEnt(victim, candidate, 1) Then
                        clearEntityLastDamageEntity(victim)
                        Return CType(candidate, Ped)
                    End If
                Catch
                End Try
            Next

            For Each candidate In candidates
                Try
                    ' Applies only when the victim is the player character and the wanted level is
                    ' above zero.
                    If Exists(candidate) AndAlso candidate.IsAlive AndAlso isPed(candidate) AndAlso victim.Handle = Game.Player.Character.Handle AndAlso Game.Player.WantedLevel > 0 AndAlso isCop(candidate) Then
                        Return CType(candidate, Ped)
                    End If
                Catch
                End Try
            Next

            For Each candidate In pursued
                If Exists(candidate) AndAlso candidate.IsAlive Then
                    Return CType(candidate, Ped)
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Searches enemyControllers before allyControllers and returns the first controller whose ped is
        ''' the subject.
        ''' </summary>
        Private Function FindPursuerFor(ByVal subject As Entity) As PedController
            TraceLog.DebugTrace.CurrentPhase = Global.Phase.Idle
            Dim controllers As New List(Of PedController)
            ' Enemies are searched first, so a ped listed under both an enemy and an ally
            ' controller returns the enemy one.
            controllers.AddRange(enemyControllers)
            controllers.AddRange(allyControllers)

            For Each item In controllers
                If entityIs(item.Ped, subject) Then
                    Return item
                End If
            Next

            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' none is 0, which is also the value of an unset field of this type.
    ''' </summary>
    Public Enum AttackKind As Integer
        none = 0
        eatHead = 1
        shootSpikes = 2
        groundSpikes = 3
    End Enum

    ''' <summary>
    ''' Data holder for a rectangle bounded by MinX/MaxX and MinY/MaxY, with a Tactic, a Weight and
    ''' a Rank.
    ''' </summary>
    Private Class AreaRecord
        Public Tactic As SuitLibrary.Suit
        Public Weight As Integer
        Public Rank As Integer
        Public MinX As Double
        Public MinY As Double
        Public MaxX As Double
        Public MaxY As Double
    End Class
End Class
