' Drives a controlled ped through three scripted melee attacks: lunge, ram and swipe. Each is a
' state machine on AttackStage that runs from 101 to 105 and finishes with StopChaseAnimations,
' advancing at most one stage per call, so it relies on being called repeatedly. While stages 101
' and 102 run, each update first steers the ped toward AttackTarget, then checks an animation or a
' timer to decide whether to advance. Shared fields IsEngaged, IsCombatActive, CanUseOffset,
' LastDirection and LastHideTime carry state between calls, and the LastDirection recorded while
' steering sets the knockback at impact.
Imports System.Math
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class AnimationScript
    Inherits Script

    Partial Private Class PedController

        ''' <summary>
        ''' Keeps the AnimName clip running on the upper body. If it is not playing, it is started
        ''' with BlendIn; otherwise, once its time passes PatrolRadius, it is slowed to 0.01 and
        ''' pinned back at PatrolRadius, so it nearly holds that frame. An empty AnimName does
        ''' nothing.
        ''' </summary>
        Private Sub ResumeAnimation()
            TraceLog.DebugTrace.CurrentPhase = Global.Phase.Idle
            If AnimName <> "" Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimDict, AnimName, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimDict, AnimName, 3, THelper.animFlags.AF_UPPERBODY Or THelper.animFlags.AF_SECONDARY, False, 1, BlendIn, True)
                ElseIf THelper.anim_getAnimTime(Ped, AnimDict, AnimName) > PatrolRadius Then
                    THelper.anim_setAnimSpeed(Ped, AnimDict, AnimName, 0.01)
                    THelper.anim_setAnimTime(Ped, AnimDict, AnimName, PatrolRadius)
                End If
            End If

        End Sub

        Private Sub StopAnimation()
            TraceLog.DebugTrace.CurrentPhase = Global.Phase.Idle
            ' ActiveAnimCount is reset before the two clips are stopped, so further calls do
            ' nothing until it becomes positive again.
            If ActiveAnimCount > 0 Then
                ActiveAnimCount = 0
                THelper.anim_stopPedAnim(Ped, AnimNames.StopAnimDict1, AnimNames.StopAnimName1, 2)
                THelper.anim_stopPedAnim(Ped, AnimNames.StopAnimDict2, AnimNames.StopAnimName2, 2)
            End If
        End Sub

        ''' <summary>
        ''' Counts as near when the gap is strictly below distance or when either entity reports
        ''' touching the other, so a target 3 away that touches the ped still returns True. With the
        ''' default 1.5, a gap of exactly 1.5 passes only through the touching checks.
        ''' </summary>
        Private Function IsNearTarget(target As GTA.Entity, Optional distance As Double = 1.5) As Boolean
            TraceLog.DebugTrace.CurrentPhase = Global.Phase.Idle
            Return (Ped.Position.DistanceTo(target.Position) < distance OrElse Ped.IsTouching(target) OrElse target.IsTouching(Ped))
        End Function

        Private Sub UpdateLungeAttack()
            TraceLog.DebugTrace.CurrentPhase = Global.Phase.Idle

            ' A unit vector from the ped to the target, so each multiplier below is directly a
            ' speed.
            Dim direction As Vector3 = (Vector3.Normalize(AttackTarget.Position - Ped.Position))
            ' Steering runs only in stages 101 and 102, judged on the stage at entry, before this
            ' call's stage switch.
            If AttackStage < 103 Then 'Horizontal stage
                If Not IsNearTarget(AttackTarget, 1.5) Then 'not touching
                    ' While engaged, the ped flies straight at the target at 5.
                    If IsEngaged Then Ped.Velocity = direction * 5
                Else
                    If IsEngaged Then
                        ' Once in contact and the target has slowed below 5, engagement ends and
                        ' the ped is pushed downward, which also stops the LastDirection updates
                        ' below.
                        If AttackTarget.Velocity.Length < 5.0 Then 'Stopping
                            IsEngaged = False
                            Ped.Velocity = Vector3.WorldDown * 5.0
                        End If
                    End If

                    ' While the first lunge clip still counts as playing for 0.17, the second is
                    ' held at time 0.18.
                    If CanUseOffset Then
                        If THelper.anim_isPlayingPedAnim(Ped, AnimNames.LungeDict1, AnimNames.LungeAnim1, 0.17) Then 'Maintaining time
                            THelper.anim_setAnimTime(Ped, AnimNames.LungeDict2, AnimNames.LungeAnim2, 0.18)
                        End If
                    End If
                End If
                ' Pulls a ped target toward a point 0.5 in front of and 0.5 above the ped by
                ' setting its velocity to ten times the gap. A target 0.3 away gets a speed of 3,
                ' so the pull shrinks as the gap closes.
                If THelper.isPed(AttackTarget) AndAlso CanUseOffset Then
                    AttackTarget.Velocity = ((Ped.GetOffsetInWorldCoords(Vector3.RelativeFront * 0.5 + Vector3.RelativeTop * 0.5) - AttackTarget.Position) * 10.0)
                End If
            End If

            If IsEngaged Then
                ' LastDirection keeps the last steering direction after engagement ends, and the
                ' impact in stage 102 uses it for knockback.
                LastDirection = direction
                ApplyDirection(direction, True)
            End If

            If AttackStage = 101 Then 'Move to target
                ' A pending IsCombatActive request, or the third clip not playing, restarts the
                ' lunge clip at 0.135. IsCombatActive is cleared here, so afterwards only the clip
                ' check can trigger a restart.
                If IsCombatActive OrElse Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.LungeDict3, AnimNames.LungeAnim3, 1) Then
                    IsCombatActive = False
                    THelper.anim_playPedAnim(Ped, AnimNames.LungeDict4, AnimNames.LungeAnim4, 8, THelper.animFlags.unk2_air, False, 1, 0.135019287467003, True)

                Else
                    ' Without CanUseOffset, the ped freezes the clip near its current pose and
                    ' flies at 25 until it is near. With CanUseOffset, or once near, the clip
                    ' resumes at 1.6 and the kick stage begins.
                    If Not CanUseOffset AndAlso Not IsNearTarget(AttackTarget, 1.5) Then 'not touching
                        THelper.anim_setAnimSpeed(Ped, AnimNames.LungeDict5, AnimNames.LungeAnim5, 0.01)
                        Ped.Velocity = direction * 25
                    Else
                        THelper.anim_setAnimSpeed(Ped, AnimNames.LungeDict6, AnimNames.LungeAnim6, 1.6)
                        AttackStage = 102
                    End If
                End If
            ElseIf AttackStage = 102 Then 'Kick
                ' The impact fires on the first call where the check returns False for 0.219, then
                ' the stage moves on, so it fires once.
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.LungeDict7, AnimNames.LungeAnim7, 0.219019189476967) Then
                    THelper.anim_setAnimSpeed(Ped, AnimNames.LungeDict8, AnimNames.LungeAnim8, 1)
                    If THelper.isPed(AttackTarget) Then
                        THelper.setPedToRagdoll(AttackTarget, 1000, 1000, 0, True, True, False)
                        THelper.playPainSound(AttackTarget, THelper.TPainType.pain_long)
                        ApplyDamage(AttackTarget, 200)
                        THelper.ptfx_triggerOnPedBone(AttackTarget, Bone.SKEL_Neck_1, AnimNames.LungePtfxAsset1, AnimNames.LungePtfxName1, New Vector3(0.0, 0.0, 0.0), New Vector3(0.0, 90.0, 0.0), 1.5, 1.0)
                        ' Knockback is 25 along LastDirection times FallDamageScale, floored at 1,
                        ' applied with 300. A scale of 0.5 gives 25 and a scale of 2 gives 50.
                        Dim keeper = New THelper.TKeepSpeed(AttackTarget, LastDirection * 25.0 * System.Math.Max(1.0, FallDamageScale), 300, Bone.SKEL_ROOT, "")
                    Else
                        ' Any target that is not a ped takes this vehicle path.
                        THelper.damageVehicleVisual(AttackTarget, Ped.Position, 200, 200, 0, 1, 0.2)
                        Dim model = AttackTarget.Model
                        If model.IsHelicopter Then
                            THelper.setVehOutOfControl(AttackTarget, False, True)
                        ElseIf model.IsBoat Then
                            Native.Function.Call(&H75DBEC174AEEAD10, AttackTarget, False)
                        End If

                        Dim forward As Vector3 = THelper.RotationToDirection(Ped.Rotation)
                        ' Zeroing Z keeps only the horizontal part of the ped's facing, so the
                        ' only vertical push comes from the WorldUp term.
                        forward.Z = 0
                        ' The vehicle gets 2 upward plus 7 forward, with the forward part scaled
                        ' by FallDamageScale floored at 1; a scale of 3 gives 21.
                        AttackTarget.Velocity = (Vector3.WorldUp * 2.0 + forward * 7.0 * System.Math.Max(1.0, FallDamageScale))
                        AttackTarget.ApplyForce(Vector3.WorldUp * 2.0)
                        THelper.ptfx_triggerOnEntity(Ped, AnimNames.LungePtfxAsset2, AnimNames.LungePtfxName2, Ped.GetOffsetFromWorldCoords(Ped.GetBoneCoord(Bone.SKEL_R_Hand)), Vector3.Zero, 2.0, 1.0)
                        THelper.playSoundFromEntity(-1, AnimNames.LungeSound1, AttackTarget, "")
                        THelper.playSoundFromEntity(-1, AnimNames.LungeSound2, AttackTarget, AnimNames.LungeSoundSet2)
                    End If
                    ' This sound plays for ped and vehicle targets alike.
                    THelper.playSoundFromEntity(-1, AnimNames.LungeSound3, AttackTarget, AnimNames.LungeSoundSet3)
                    AttackStage = 103
                End If
            ElseIf AttackStage = 103 Then 'Fall on ground
                ' Once the check fails for 0.2314, the clip is slowed to 0.01 so the pose hangs.
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.LungeDict9, AnimNames.LungeAnim9, 0.2314) Then
                    AttackStage = 104
                    THelper.anim_setAnimSpeed(Ped, AnimNames.LungeDict10, AnimNames.LungeAnim10, 0.01)
                End If
            ElseIf AttackStage = 104 Then 'Fall
                ' If the fall clip is not playing, it is started at 0.2209. On a later call it is
                ' found playing, slowed to 0.1 and pinned at that time, and the 100 ms timer
                ' starts.
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.LungeDict11, AnimNames.LungeAnim11, 1) Then
                    THelper.anim_playPedAnim(Ped, AnimNames.LungeDict12, AnimNames.LungeAnim12, 3, THelper.animFlags.unk2_air, False, 1, 0.220895454287529, True)
                Else
                    AttackStage = 105
                    THelper.anim_setAnimSpeed(Ped, AnimNames.LungeDict13, AnimNames.LungeAnim13, 0.1)
                    THelper.anim_setAnimTime(Ped, AnimNames.LungeDict14, AnimNames.LungeAnim14, 0.220895454287529)
                    LastHideTime = Now
                End If
            ElseIf AttackStage = 105 Then
                ' Ends the attack 100 ms after the fall pose is set.
                If Now.Subtract(LastHideTime).TotalMilliseconds > 100 Then
                    StopChaseAnimations()
                End If
            End If
        End Sub

        Private Sub UpdateRamAttack()
            TraceLog.DebugTrace.CurrentPhase = Global.Phase.Idle
            ' Aims one unit below the target's position, so the ped dives down onto it at 35.
            Dim direction As Vector3 = (Vector3.Normalize(AttackTarget.Position + Vector3.WorldDown * 1.0 - Ped.Position))
            If AttackStage < 103 Then 'Horizontal stage
                If Not IsNearTarget(AttackTarget, 1.5) Then 'not touching
                    If IsEngaged Then Ped.Velocity = direction * 35
                Else
                    If IsEngaged Then
                        If AttackTarget.Velocity.Length < 5.0 Then 'Stopping
                            IsEngaged = False
                            Ped.Velocity = Vector3.WorldDown * 5.0
                        End If
                    End If
                End If
                If THelper.isPed(AttackTarget) AndAlso CanUseOffset Then
                    ' Ped targets are pulled toward a point 1.5 in front of and 0.5 below the ped,
                    ' with the same tenfold gap gain as the lunge.
                    AttackTarget.Velocity = ((Ped.GetOffsetInWorldCoords(Vector3.RelativeFront * 1.5 + Vector3.RelativeBottom * 0.5) - AttackTarget.Position) * 10.0)
                End If
            End If
            If IsEngaged Then
                LastDirection = direction
                ApplyDirection(direction, True)
            End If
            If AttackStage = 101 Then 'Move to target
                ' IsApproaching selects the faster values, blend 10 and attack speed 1.65;
                ' otherwise they are 8 and 1.35.
                Dim blendSpeed As Double = 10
                Dim attackSpeed As Double = 1.65
                If Not IsApproaching Then
                    blendSpeed = 8
                    attackSpeed = 1.35
                End If
                ' The first call, or a new IsCombatActive request, starts the upper-body clip at
                ' 0.2003 with the chosen blend speed.
                If IsCombatActive OrElse Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.RamDict1, AnimNames.RamAnim1, 1) Then
                    IsCombatActive = False
                    THelper.anim_playPedAnim(Ped, AnimNames.RamDict2, AnimNames.RamAnim2, blendSpeed, THelper.animFlags.AF_UPPERBODY Or THelper.animFlags.AF_SECONDARY, False, 1, 0.200297743082047, True)
                Else
                    ' Later calls hold the upper-body clip still at 0.2003 and layer a full-body
                    ' clip. Unlike the lunge, the stage advances as soon as that clip is found
                    ' playing, with no distance check.
                    THelper.anim_setAnimSpeed(Ped, AnimNames.RamDict3, AnimNames.RamAnim3, 0)
                    THelper.anim_setAnimTime(Ped, AnimNames.RamDict4, AnimNames.RamAnim4, 0.200297743082047)
                    If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.RamDict5, AnimNames.RamAnim5, 1) Then
                        THelper.anim_playPedAnim(Ped, AnimNames.RamDict6, AnimNames.RamAnim6, 8, THelper.animFlags.unk2_air, False, 1, 0.264237374067307, True)
                    Else
                        ' On entering the kick stage, the full-body clip runs at 0.9 from 0.2642
                        ' and the RamDict9 clip runs at attackSpeed.
                        AttackStage = 102
                        THelper.anim_setAnimSpeed(Ped, AnimNames.RamDict7, AnimNames.RamAnim7, 0.9)
                        THelper.anim_setAnimTime(Ped, AnimNames.RamDict8, AnimNames.RamAnim8, 0.264237374067307)
                        THelper.anim_setAnimSpeed(Ped, AnimNames.RamDict9, AnimNames.RamAnim9, attackSpeed)
                    End If
                End If
            ElseIf AttackStage = 102 Then 'Kick
                ' The impact at 0.3223 deals 350 and drives ped targets mostly downward: 5 along
                ' LastDirection plus 10 down, applied with 300.
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.RamDict10, AnimNames.RamAnim10, 0.322267115116119) Then
                    If THelper.isPed(AttackTarget) Then
                        THelper.setPedToRagdoll(AttackTarget, 1000, 1000, 0, True, True, False)
                        ApplyDamage(AttackTarget, 350)
                        THelper.playPainSound(AttackTarget, THelper.TPainType.pain_long)
                        Dim keeper = New THelper.TKeepSpeed(AttackTarget, (LastDirection * 5.0 + Vector3.WorldDown * 10.0), 300, Bone.SKEL_ROOT, "")
                        THelper.ptfx_triggerOnPedBone(AttackTarget, Bone.SKEL_Neck_1, AnimNames.RamPtfxAsset1, AnimNames.RamPtfxName1, New Vector3(0.0, 0.0, 0.0), New Vector3(0.0, 90.0, 0.0), 1.5, 1.0)
                    Else
                        THelper.damageVehicleVisual(AttackTarget, Ped.Position, 200, 200, 0, 1, 0.2)
                        Dim model = AttackTarget.Model
                        If model.IsHelicopter Then
                            THelper.setVehOutOfControl(AttackTarget, False, True)
                        ElseIf model.IsBoat Then
                            Native.Function.Call(&H75DBEC174AEEAD10, AttackTarget, False)
                        End If
                        Dim forward As Vector3 = THelper.RotationToDirection(Ped.Rotation)
                        forward.Z = 0
                        ' Vehicles are slammed down at 15 times FallDamageScale, floored at 1,
                        ' with 7 forward along the flattened facing.
                        AttackTarget.Velocity = (Vector3.WorldDown * 15.0 * System.Math.Max(1.0, FallDamageScale) + forward * 7.0)
                        AttackTarget.ApplyForce(Vector3.WorldDown * 15.0)
                        THelper.ptfx_triggerOnEntity(Ped, AnimNames.RamPtfxAsset2, AnimNames.RamPtfxName2, Ped.GetOffsetFromWorldCoords(Ped.GetBoneCoord(Bone.SKEL_R_Hand)), Vector3.Zero, 2.0, 1.0)
                        THelper.playSoundFromEntity(-1, AnimNames.RamSound1, AttackTarget, "")
                        THelper.playSoundFromEntity(-1, AnimNames.RamSound2, AttackTarget, AnimNames.RamSoundSet2)
                    End If
                    THelper.playSoundFromEntity(-1, AnimNames.RamSound3, AttackTarget, AnimNames.RamSoundSet3)
                    AttackStage = 103
                    LastHideTime = Now
                End If
            ElseIf AttackStage = 103 Then 'Fall on ground
                ' After 0.3997 the clip slows to 0.1 and a 200 ms timer restarts.
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.RamDict11, AnimNames.RamAnim11, 0.399742960929871) Then
                    AttackStage = 104
                    THelper.anim_setAnimSpeed(Ped, AnimNames.RamDict12, AnimNames.RamAnim12, 0.1)
                    LastHideTime = Now
                End If
            ElseIf AttackStage = 104 Then 'Fall
                ' After 200 ms the clip returns to normal speed, and the attack ends once the
                ' check fails for 0.44.
                If Now.Subtract(LastHideTime).TotalMilliseconds > 200 Then
                    THelper.anim_setAnimSpeed(Ped, AnimNames.RamDict13, AnimNames.RamAnim13, 1)
                    AttackStage = 105
                End If
            ElseIf AttackStage = 105 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.RamDict14, AnimNames.RamAnim14, 0.44) Then
                    StopChaseAnimations()
                End If
            End If
        End Sub

        Private Sub UpdateSwipeAttack()
            TraceLog.DebugTrace.CurrentPhase = Global.Phase.Idle
            ' Uses the same downward aim as the ram, and the same approach speed of 35.
            Dim direction As Vector3 = (Vector3.Normalize(AttackTarget.Position + Vector3.WorldDown * 1.0 - Ped.Position))
            If AttackStage < 103 Then 'Horizontal stage
                If Not IsNearTarget(AttackTarget, 1.5) Then 'not touching
                    If IsEngaged Then Ped.Velocity = direction * 35
                Else
                    If IsEngaged Then
                        If AttackTarget.Velocity.Length < 5.0 Then 'Stopping
                            IsEngaged = False
                            Ped.Velocity = Vector3.WorldDown * 5.0
                        End If
                    End If
                End If
                If THelper.isPed(AttackTarget) AndAlso CanUseOffset Then
                    AttackTarget.Velocity = ((Ped.GetOffsetInWorldCoords(Vector3.RelativeFront * 1.5 + Vector3.RelativeBottom * 0.5) - AttackTarget.Position) * 10.0)
                End If
            End If
            If IsEngaged Then
                LastDirection = direction
                ApplyDirection(direction, True)
            End If
            If AttackStage = 101 Then 'Move to target
                If IsCombatActive OrElse Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SwipeDict1, AnimNames.SwipeAnim1, 1) Then
                    IsCombatActive = False
                    ' Starts the upper-body clip at 0.1928 with blend 10. Later calls pin it there
                    ' at speed 0 while the full-body clip is started at 0.6014.
                    THelper.anim_playPedAnim(Ped, AnimNames.SwipeDict2, AnimNames.SwipeAnim2, 10, THelper.animFlags.AF_UPPERBODY Or THelper.animFlags.AF_SECONDARY, False, 1, 0.192837461829185, True)
                Else
                    THelper.anim_setAnimTime(Ped, AnimNames.SwipeDict3, AnimNames.SwipeAnim3, 0.192837461829185)
                    THelper.anim_setAnimSpeed(Ped, AnimNames.SwipeDict4, AnimNames.SwipeAnim4, 0)
                    If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SwipeDict5, AnimNames.SwipeAnim5, 1) Then
                        THelper.anim_playPedAnim(Ped, AnimNames.SwipeDict6, AnimNames.SwipeAnim6, 8, THelper.animFlags.unk2_air, False, 1, 0.601411998271942, True)
                    Else
                        ' Once the full-body clip plays, it runs at 0.5 from 0.6014, and the
                        ' SwipeDict9 clip restarts from 0.1928 at 1.2. As with the ram, the stage
                        ' advances with no distance check.
                        THelper.anim_setAnimSpeed(Ped, AnimNames.SwipeDict7, AnimNames.SwipeAnim7, 0.5)
                        THelper.anim_setAnimTime(Ped, AnimNames.SwipeDict8, AnimNames.SwipeAnim8, 0.601411998271942)
                        AttackStage = 102
                        THelper.anim_setAnimTime(Ped, AnimNames.SwipeDict9, AnimNames.SwipeAnim9, 0.192837461829185)
                        THelper.anim_setAnimSpeed(Ped, AnimNames.SwipeDict10, AnimNames.SwipeAnim10, 1.2)
                    End If
                End If
            ElseIf AttackStage = 102 Then 'Kick
                ' The impact at 0.2653 matches the ram: 350 damage and 10 down plus 5 along
                ' LastDirection for ped targets, and a downward slam for vehicles.
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SwipeDict11, AnimNames.SwipeAnim11, 0.265270352363586) Then
                    If THelper.isPed(AttackTarget) Then
                        THelper.setPedToRagdoll(AttackTarget, 1000, 1000, 0, True, True, False)
                        THelper.playPainSound(AttackTarget, THelper.TPainType.pain_long)
                        ApplyDamage(AttackTarget, 350)
                        Dim keeper = New THelper.TKeepSpeed(AttackTarget, (LastDirection * 5.0 + Vector3.WorldDown * 10.0), 300, Bone.SKEL_ROOT, "")
                        THelper.ptfx_triggerOnPedBone(AttackTarget, Bone.SKEL_Neck_1, AnimNames.SwipePtfxAsset1, AnimNames.SwipePtfxName1, New Vector3(0.0, 0.0, 0.0), New Vector3(0.0, 90.0, 0.0), 1.5, 1.0)
                    Else
                        THelper.damageVehicleVisual(AttackTarget, Ped.Position, 200, 200, 0, 1, 0.2)
                        Dim model = AttackTarget.Model
                        If model.IsHelicopter Then
                            THelper.setVehOutOfControl(AttackTarget, False, True)
                        ElseIf model.IsBoat Then
                            Native.Function.Call(&H75DBEC174AEEAD10, AttackTarget, False)
                        End If
                        Dim forward As Vector3 = THelper.RotationToDirection(Ped.Rotation)
                        forward.Z = 0
                        AttackTarget.Velocity = (Vector3.WorldDown * 15.0 * System.Math.Max(1.0, FallDamageScale) + forward * 7.0)
                        AttackTarget.ApplyForce(Vector3.WorldDown * 15.0)
                        THelper.ptfx_triggerOnEntity(Ped, AnimNames.SwipePtfxAsset2, AnimNames.SwipePtfxName2, Ped.GetOffsetFromWorldCoords(Ped.GetBoneCoord(Bone.SKEL_R_Hand)), Vector3.Zero, 2.0, 1.0)
                        THelper.playSoundFromEntity(-1, AnimNames.SwipeSound1, AttackTarget, "")
                        THelper.playSoundFromEntity(-1, AnimNames.SwipeSound2, AttackTarget, AnimNames.SwipeSoundSet2)
                    End If
                    THelper.playSoundFromEntity(-1, AnimNames.SwipeSound3, AttackTarget, AnimNames.SwipeSoundSet3)
                    AttackStage = 103
                    LastHideTime = Now
                End If
            ElseIf AttackStage = 103 Then 'Fall on ground
                ' Follows the ram's landing sequence with thresholds 0.3133 and 0.32: slow to 0.1,
                ' wait 200 ms, resume at 1, then end.
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SwipeDict12, AnimNames.SwipeAnim12, 0.313270449638367) Then
                    AttackStage = 104
                    THelper.anim_setAnimSpeed(Ped, AnimNames.SwipeDict13, AnimNames.SwipeAnim13, 0.1)
                    LastHideTime = Now
                End If
            ElseIf AttackStage = 104 Then 'Fall
                If Now.Subtract(LastHideTime).TotalMilliseconds > 200 Then
                    THelper.anim_setAnimSpeed(Ped, AnimNames.SwipeDict14, AnimNames.SwipeAnim14, 1)
                    AttackStage = 105
                End If
            ElseIf AttackStage = 105 Then
                If Not THelper.anim_isPlayingPedAnim(Ped, AnimNames.SwipeDict15, AnimNames.SwipeAnim15, 0.32) Then
                    StopChaseAnimations()
                End If
            End If
        End Sub

    End Class

End Class
