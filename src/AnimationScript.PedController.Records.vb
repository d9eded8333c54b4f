' Holds nested record types used by PedController. AttachedPedRagdoll pins a TargetPed to
' Owner.owner.Barrier while an animation plays, then detaches, ragdolls and damages it; Release
' ends the hold early. GrabRecord is a one-shot projectile: Fire fires a bullet at the target,
' pushes it and starts a trail effect. UpdateEffect then moves a held prop or a drawn marker along
' Direction each tick until a hit or a 1000 ms timeout calls Stop, which returns the prop to
' PedController.SharedProps. The enums and CaptureRecord store a ped's pose and sprint level.
Imports System.Drawing
Imports GTA
Imports GTA.Native
Imports GTA.Math

Partial Public Class AnimationScript
    Inherits Script

    Partial Private Class PedController

        Partial Private Class DebrisSpawn

            Partial Private Class AttachedPedRagdoll

                ''' <summary>
                ''' Does nothing without a ped. In state 1 while active, a ragdolling ped has its
                ''' tasks cleared; otherwise it is reattached to the barrier at pos pushed along
                ''' Owner.direction by ForceScale × Strength (example: 2 × 1.5 = 3 units).
                ''' </summary>
                Public Sub UpdateAttachment(pos As Vector3)
                    If Not THelper.Exists(TargetPed) Then Exit Sub
                    If State = 1 Then
                        If IsActive Then
                            If TargetPed.IsRagdoll Then
                                TargetPed.Task.ClearAllImmediately()
                            Else
                                THelper.attachEntToEnt(TargetPed, Owner.owner.Barrier, 0, 0, Owner.owner.Barrier.GetOffsetFromWorldCoords(pos + Owner.direction * CSng(ForceScale) * CSng(Strength)), AttachRotation, False, False, False, True, True)
                            End If
                            ' If the first animation is not playing, it is started. Once it plays
                            ' but the second check fails, the animation is frozen, the ped is
                            ' detached and ragdolled, and it takes 500 × min(1.2, Strength) damage
                            ' (Strength 1.5 gives 600, Strength 0.5 gives 250).
                            If Not THelper.anim_isPlayingPedAnim(TargetPed, AnimNames.ៗᙇ, AnimNames.amc, 1) Then
                                THelper.anim_playPedAnim(TargetPed, AnimNames.ame, AnimNames.amg, 8, THelper.animFlags.unk2_air, False, 1, 0.218152910470963, True)
                            Else
                                If Not THelper.anim_isPlayingPedAnim(TargetPed, AnimNames.ami, AnimNames.amk, 0.528430759906769) Then
                                    THelper.anim_setAnimSpeed(TargetPed, AnimNames.amm, AnimNames.amo, 0)
                                    TargetPed.Detach()
                                    THelper.setPedToRagdoll(TargetPed, 1000, 1000, 0, True, True, False)
                                    Owner.owner.ApplyDamage(TargetPed, CInt(500 * System.Math.Min(1.2, Strength)))
                                    ' Clearing IsActive makes this damage a one-time event and
                                    ' means Release will not apply its own damage.
                                    IsActive = False
                                End If
                            End If
                        End If
                    End If
                    ' Once inactive, in any state, the ped is sent back into a 3000 ms ragdoll
                    ' whenever it stops ragdolling.
                    If Not IsActive Then
                        If Not TargetPed.IsRagdoll Then
                            THelper.setPedToRagdoll(TargetPed, 3000, 3000, 0, True, True, False)
                        End If
                    End If
                End Sub

                Public Sub Release()
                    THelper.anim_stopPedAnim(TargetPed, AnimNames.amq, AnimNames.ams, 2)
                    TargetPed.Detach()
                    THelper.setPedToRagdoll(TargetPed, 1000, 1000, 0, True, True, False)
                    ' Damage is applied only if UpdateAttachment has not already dealt it.
                    If IsActive Then Owner.owner.ApplyDamage(TargetPed, 500)
                    ' With TargetPed cleared, later UpdateAttachment calls exit immediately.
                    TargetPed = Nothing
                End Sub
            End Class
        End Class

        Private Class GrabRecord
            Private Shooter As Ped 'Owner
            Private HeldProp As Prop
            Private Direction As Vector3
            Private IgnoredEntities As List(Of Entity)
            Private LastUpdate As Date
            Public IsFiring As Boolean
            Public IsStopped As Boolean
            Private Position As Vector3
            Private IsEngaged As Boolean
            Private Elapsed As Double
            Private Origin As Vector3
            Private Damage As Integer
            Private LastPosition As Vector3
            Private Target As Entity
            Private EffectHandle As Integer
            Private EffectRotation As Vector3

            ''' <summary>
            ''' Runs once: IsEngaged blocks repeat calls, and a stopped record never fires.
            ''' </summary>
            Public Sub Fire()
                If IsEngaged OrElse IsStopped Then Exit Sub
                IsEngaged = True


                '===LOGIC===
                Dim targetPos As Vector3 = Origin + Direction * 50

                If THelper.Exists(Target) Then
                    Dim targetBone As Integer = 0
                    If THelper.isPed(Target) Then
                        ' A ped target is aimed at its Spine1 bone plus up to 0.2 units of random
                        ' height. It is ragdolled, kept moving at Direction × 15 through
                        ' TKeepSpeed, and the force is applied to its Spine3 bone index; a non-ped
                        ' target is hit at its position with bone 0.
                        targetPos = DirectCast(Target, Ped).GetBoneCoord(Bone.SKEL_Spine1) + Vector3.WorldUp * CSng(AnimationScript.randomGenerator.NextDouble) * 0.2F
                        THelper.setPedToRagdoll(Target, 1000, 1000, 0, True, True, False)
                        Dim keepSpeed As New THelper.TKeepSpeed(Target, Direction * 15, 500, Bone.SKEL_ROOT, "")
                        targetBone = DirectCast(Target, Ped).GetBoneIndex(Bone.SKEL_Spine3)
                        THelper.ptfx_startOnPedBone(Target, Bone.IK_Head, "cut_trev3_fbi", "ent_anim_bullet_wood", Nothing, Nothing, 5, 10)
                    Else
                        targetPos = Target.Position
                    End If
                    THelper.applyForceToEnt(Target, Direction * 10, Vector3.Zero, targetBone, False, False, False, False, False)
                End If
                THelper.fireSingleBullet(Origin, targetPos, Shooter, 100, 100, Damage, True, True, True, True)
                If THelper.checkPTFXPropAux Then
                    ' The trail rotation points from Origin to the hit point, pitched by -90 to
                    ' orient the effect.
                    Dim rot As Vector3 = THelper.directionToRotation(Vector3.Normalize(targetPos - Origin), 0)
                    EffectRotation = rot + New Vector3(-90, 0, 0)
                    EffectHandle = THelper.ptfx_startOnEntity(THelper.ptfxPropAux, "bul_underwater", "weap_br_underwater_trail", THelper.ptfxPropAuxGetOffset(Position), EffectRotation, 0.35, 2, False)
                    THelper.ptfx_setColorValues(EffectHandle, 0, 0, 0)
                    THelper.addTempFX(EffectHandle, Shooter, 1000, -1, -1, True)
                End If
                ' Stamped so that UpdateEffect stops the record 1000 ms after firing.
                LastUpdate = Now
            End Sub

            Public Sub UpdateEffect()
                ' Does nothing until Fire has run.
                If Not IsEngaged Then Exit Sub
                If EffectHandle <> 0 Then
                    THelper.ptfx_setOffset(EffectHandle, THelper.ptfxPropAuxGetOffset(Position), EffectRotation)
                End If
                If THelper.Exists(HeldProp) Then
                    ' The prop is detached on its first update; on later updates it is aimed along
                    ' Direction with a velocity of 35 × Elapsed.
                    If HeldProp.IsAttached() Then
                        HeldProp.Detach()
                    Else
                        HeldProp.Rotation = THelper.directionToRotation(Direction, 0)
                        HeldProp.Velocity = Direction * 35 * CSng(Elapsed)
                    End If
                Else
                    ' Without a prop the marker advances by Elapsed × 0.75 and Elapsed grows by
                    ' 0.3 each tick. Starting from 0, the steps are 0, 0.225, 0.45, and so on.
                    Position += Direction * CSng(Elapsed) * 0.75F
                    Elapsed += 0.3

                    World.DrawMarker(MarkerType.WolfHead, Position, Direction, New Vector3(-90, 0, 0), New Vector3(0.07F, 0.83F, 0.93F) * 2, Color.FromArgb(150, 0, 0, 0))
                End If
                ' The hit test runs only within 35 units of the shooter. It casts a 0.2-radius
                ' capsule over the last 0.2 units of travel, ignoring the shooter.
                If Position.DistanceTo(Shooter.Position) < 35 Then
                    Dim r As RaycastResult = World.RaycastCapsule(Position - Direction * 0.2F, Position, 0.2F, IntersectOptions.Everything, Shooter)
                    ' Hits on attached entities are ignored, so the projectile passes through
                    ' them.
                    If r.DitHitAnything AndAlso Not (r.DitHitEntity AndAlso r.HitEntity.IsAttached()) Then
                        If THelper.checkPTFXPropAux Then
                            THelper.ptfx_triggerOnEntity(THelper.ptfxPropAux, "cut_trev3_fbi", "ent_magic_foundry_sparks", THelper.ptfxPropAuxGetOffset(r.HitCoords), Nothing, 5, 10)
                        End If
                        [Stop]()

                    End If '/hit entity
                End If '/in range
                ' Timeout measured from Fire, since nothing else updates LastUpdate.
                If Now.Subtract(LastUpdate).TotalMilliseconds > 1000 Then
                    [Stop]()
                End If
            End Sub

            ''' <summary>
            ''' Zeroing EffectHandle and clearing HeldProp keep a second call from removing the
            ''' effect or pooling the prop again.
            ''' </summary>
            Public Sub [Stop]()
                IsStopped = True
                If EffectHandle <> 0 Then
                    THelper.ptfx_remove(EffectHandle, False)
                    EffectHandle = 0
                End If
                If THelper.Exists(HeldProp) Then
                    PedController.SharedProps.Add(HeldProp)
                    ' The pooled prop is parked at world position (0, 0, -50) and frozen until it
                    ' is reused.
                    THelper.setEntPos(HeldProp, Vector3.WorldDown * 50, False)
                    HeldProp.FreezePosition = True
                    HeldProp = Nothing
                End If
            End Sub
        End Class


        ''' <summary>
        ''' Starts at 1, so 0 is not a named pose.
        ''' </summary>
        Public Enum TIdlePose
            stand = 1
            crouch = 2
        End Enum

        ''' <summary>
        ''' Starts at 0 for walk.
        ''' </summary>
        Public Enum TSprintLevel
            walk
            run
            sprint
        End Enum


        ''' <summary>
        ''' Pose and sprint level are stored as plain bytes, not as the enum types.
        ''' </summary>
        Private Class CaptureRecord
            Public Ped As GTA.Ped
            Public IdlePose As Byte
            Public SprintLevel As Byte
        End Class
    End Class
End Class
