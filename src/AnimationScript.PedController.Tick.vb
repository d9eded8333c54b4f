' Runs a ped's timed capture, throw and ragdoll-recovery sequences as state machines that advance
' by at most one step per call. Each step is gated by comparing `Now` with a stored timestamp or
' by checking whether an animation is playing. Tick drives the capture through HijackStage 1 to 4,
' and each strike reads and updates per-hostage counters (IdlePose, SprintLevel) held in a record.
' UpdateThrow runs a separate sequence keyed on VoiceLevel with the ped chosen by TryStartCapture.
' FallDamageScale is shared: strikes raise it, Tick decays it, and it scales both damage and throw
' speed. Two phrase queues refill themselves when empty and emit at most one entry every 2000 ms.
Imports System.Math

Imports GTA
Imports GTA.Native
Imports GTA.Math

Imports THelper

Partial Public Class AnimationScript
    Inherits Script

    Partial Private Class PedController

        ''' <summary>
        ''' Called once per tick, this advances the silence timer, the damage-scale decay and the
        ''' capture stages. Stage 1 plays the intro, stage 2 waits 250 ms and then strikes, stage 3
        ''' starts a follow-up animation, and stage 4 waits on that animation to either loop back to
        ''' stage 1 or abort.
        ''' </summary>
        Private Sub Tick()
            ' IsSilenced is set after every strike. Once more than 1000 ms have passed it clears,
            ' and UpdatePhrases runs on that tick only, so the phrase queue advances at most once
            ' per strike.
            If IsSilenced Then
                Dim currentTime = Now
                Dim elapsed = currentTime.Subtract(LastSilenceTime)

                If elapsed.TotalMilliseconds > 1000 Then
                    IsSilenced = False
                    UpdatePhrases()
                End If
            End If

            ' The scale decays toward 1.0 by 0.0001 per tick, or by 0.0003 while recently
            ' impacted. The second decrement rechecks the bound, so one tick undershoots 1.0 by
            ' less than 0.0001. For example, from the 2.0 cap with no impacts it takes about 10000
            ' ticks to return to 1.0.
            If FallDamageScale > 1.0 Then
                FallDamageScale -= 0.0001
                If IsRecentlyImpacted() AndAlso FallDamageScale > 1.0 Then FallDamageScale -= 0.0002
            End If

            ' Every active stage needs a live Hostage. When the reference is gone, the whole
            ' sequence ends through AbortCapture before any stage logic runs.
            If HijackStage > 0 Then
                If Not Exists(Hostage) Then
                    AbortCapture()

                    Exit Sub
                End If

                ' Collision between hostage and ped is switched off again on every tick while
                ' held. It is switched back on only where the hostage is let go.
                setEntityNoCollisionEntity(Hostage, Ped, False)
                If Not Hostage.IsAttached() Then AttachVictim(Hostage)

                'Mirim
                If HijackStage = 1 Then
                    'Vstup
                    If HijackIntroStage = 1 Then
                        ' Until the first intro animation is detected, it is restarted on each
                        ' tick. Once it is detected, the hold phase starts and a phrase is picked,
                        ' which sets VoiceFrames.
                        If Not anim_isPlayingPedAnim(Ped, AnimNames.bgq, AnimNames.bgs, 1) Then
                            anim_playPedAnim(Ped, AnimNames.bgu, AnimNames.bgw, 8, animFlags.UpperBodyOnly Or animFlags.AllowRotation, False, 1, 0.11170519143343, True)
                        Else
                            HijackIntroStage = 2
                            PlayFallbackPhrase()

                            ' LastRescueCheck starts the hold timer that is checked against
                            ' VoiceFrames below.
                            LastRescueCheck = Now
                        End If

                    ElseIf HijackIntroStage = 2 Then
                        ' If the held animation is not detected, it is frozen: speed is set to 0
                        ' and its time is pinned at the same value used in the check.
                        If Not anim_isPlayingPedAnim(Ped, AnimNames.bgy, AnimNames.bha, 0.239704996347427) Then
                            anim_setAnimSpeed(Ped, AnimNames.bhc, AnimNames.bhe, 0)
                            anim_setAnimTime(Ped, AnimNames.bhg, AnimNames.bhi, 0.239704996347427)
                        End If

                        Dim currentTime = Now
                        Dim elapsed = currentTime.Subtract(LastRescueCheck)

                        ' The hold lasts 90% of VoiceFrames in milliseconds, for example 1880
                        ' gives 1692 ms. A VoiceFrames of 0 ends the hold on the next tick. If
                        ' PlayFallbackPhrase exited at its 2000 ms gate, VoiceFrames keeps its
                        ' earlier value.
                        If elapsed.TotalMilliseconds > VoiceFrames * 0.9 Then
                            anim_stopPedAnim(Ped, AnimNames.bhj, AnimNames.bhl, 2.0)

                            HijackIntroStage = 0
                        End If
                    End If

                    ' HijackIntroStage 0 is reached either directly or after the held pose ends. Either
                    ' way, the second entry animation then moves the sequence to state 2.
                    If HijackIntroStage = 0 Then
                        If Not anim_isPlayingPedAnim(Ped, AnimNames.bhn, AnimNames.ᥑᙊ, 1) Then
                            anim_playPedAnim(Ped, AnimNames.ᥓᙊ, AnimNames.ᥕᙊ, 8, animFlags.unk2_air, False, 1, 0.418998509645462, True)
                        Else
                            ' LastRescueTime starts the 250 ms delay that stage 2 waits out before
                            ' the strike.
                            HijackStage = 2
                            LastRescueTime = Now
                        End If
                    End If

                ElseIf HijackStage = 2 Then

                    Dim currentTime = Now
                    Dim elapsed = currentTime.Subtract(LastRescueTime)

                    ' HijackStage moves to 3 before anything else, so the strike body runs exactly
                    ' once per pass through stage 2.
                    If elapsed.TotalMilliseconds > 250 Then
                        HijackStage = 3

                        ' The 500 base is scaled by ApplyDamage, for example to 600 with a config
                        ' factor of 0.8 and FallDamageScale 1.5.
                        ApplyDamage(Hostage, 500)

                        ' The record outlives a single capture, so its counters carry across
                        ' repeated loops on the same hostage.
                        Dim record = GetOrCreateRecord(Hostage)

                        Dim bonus As Short = 50

                        ' IdlePose counts earlier hits on this hostage: 0 gives the first effect
                        ' and a 50 bonus, 1 gives the second and 200, and later hits give 150.
                        If record.IdlePose = 0 Then
                            ptfx_triggerOnPedBone(Hostage, Bone.SKEL_Neck_1, AnimNames.ᥗᙊ, AnimNames.ᥳᙊ, Vector3.Zero, New Vector3(0, 0, -90), 0.3, 1)
                            addTempFX(ptfx_startOnPedBone(Hostage, Bone.SKEL_Neck_1, AnimNames.ᥛᙊ, AnimNames.ᥝᙊ, Vector3.Zero, New Vector3(0, 0, -90), 1, 1), Hostage, 1500, -1, -1, True)
                        ElseIf record.IdlePose = 1 Then
                            ptfx_triggerOnPedBone(Hostage, Bone.SKEL_Spine0, AnimNames.ᥟᙊ, AnimNames.ᥡᙊ, Vector3.Zero, New Vector3(0, 0, -90), 0.3, 1)
                            addTempFX(ptfx_startOnPedBone(Hostage, Bone.SKEL_Spine0, AnimNames.ᥣᙊ, AnimNames.ᥥᙊ, Vector3.Zero, New Vector3(0, 0, -90), 1, 1), Hostage, 1500, -1, -1, True)

                            bonus = 200
                        Else
                            ptfx_triggerOnPedBone(Ped, Bone.SKEL_Head, AnimNames.ᥧᙊ, AnimNames.ᥩᙊ, Vector3.Zero, New Vector3(0, 0, -90), 0.3, 1)

                            bonus = 150
                        End If

                        ' The impact sound is positional at the hostage, with the file path built
                        ' from the mod folder.
                        play3DSound(modFilesFolder() & AnimNames.ᥫᙊ, Hostage, False, 1, 150, False, False)

                        PlayPainSound(0.85)

                        IsAlerted = True

                        ' The bonus from above (50, 200 or 150) raises MaxHealth and Health
                        ' together, and only when no recent impact is reported.
                        If Not IsRecentlyImpacted() Then
                            With Ped
                                .MaxHealth += bonus
                                .Health += bonus
                            End With
                        End If

                        ' Each strike adds 0.2 up to a cap of 2. For example, 1.9 becomes 2.1 and
                        ' is clamped to 2.
                        If FallDamageScale < 2 Then
                            FallDamageScale += 0.2
                            If FallDamageScale > 2 Then FallDamageScale = 2
                        End If

                        ' IdlePose only grows when the strike leaves the hostage dead. A dead
                        ' hostage is stripped of helmet and props and reattached so it stays held
                        ' for further loops.
                        If Not Hostage.IsAlive Then
                            Hostage.RemoveHelmet(True)
                            clearPedProps(Hostage)
                            AttachVictim(Hostage)

                            record.IdlePose += 1

                            ' Past two counts, SprintLevel decides the outcome. At 0 it becomes 1
                            ' and the body stays attached, and stage 4 then loops back. On the
                            ' next count with SprintLevel 1 the body is deleted, unless it is the
                            ' player character.
                            If record.IdlePose > 2 Then
                                If record.SprintLevel = 1 Then
                                    If Not entityIs(Hostage, Game.Player.Character) Then
                                        Hostage.Detach()
                                        Wait(0)
                                        Hostage.Delete()
                                    End If
                                Else
                                    record.SprintLevel += 1

                                    AttachVictim(Hostage)
                                End If
                            Else
                                AttachVictim(Hostage)
                            End If
                        Else
                            ' A surviving hostage is released and the reference cleared. On the
                            ' next tick, Exists(Hostage) fails and AbortCapture ends the
                            ' sequence.
                            Hostage.Detach()
                            setEntityNoCollisionEntity(Hostage, Ped, True)
                            Hostage = Nothing
                        End If

                        ' This starts the 1000 ms silence window checked at the top of Tick.
                        IsSilenced = True
                        LastSilenceTime = Now
                    End If
                ElseIf HijackStage = 3 Then
                    ' The follow-up animation is restarted until detected. Once it is detected,
                    ' its speed is set to 0.8 and stage 4 begins.
                    If Not anim_isPlayingPedAnim(Ped, AnimNames.ᥭᙊ, AnimNames.bhq, 1) Then
                        anim_playPedAnim(Ped, AnimNames.ᥱᙊ, AnimNames.ᙵᙋ, 8, animFlags.UpperBodyOnly Or animFlags.AllowRotation, False, 1, 0, True)
                    Else
                        HijackStage = 4

                        anim_setAnimSpeed(Ped, AnimNames.ᙃᙋ, AnimNames.ᙅᙋ, 0.8)
                    End If
                ElseIf HijackStage = 4 Then

                    ' Stage 4 checks the animation at 0.43, or at 0.04 once SprintLevel is 1. When
                    ' it is no longer detected at that value, the capture either loops or aborts.
                    Dim animTime = 0.43

                    Dim record = GetOrCreateRecord(Hostage)

                    If record.SprintLevel = 1 Then
                        animTime = 0.04
                    End If

                    If Not anim_isPlayingPedAnim(Ped, AnimNames.ᙇᙋ, AnimNames.ᙉᙋ, animTime) Then
                        If record.SprintLevel = 1 Then
                            anim_stopPedAnim(Ped, AnimNames.ᙋᙋ, AnimNames.ᙍᙋ, 2.0)
                            anim_stopPedAnim(Ped, AnimNames.ᙏᙋ, AnimNames.ᙑᙋ, 2.0)

                            ' HijackIntroStage is still 0 here, because stage 2 is only reached
                            ' from that state. The loop therefore resumes at the second entry
                            ' animation and skips the hold.
                            HijackStage = 1

                            Return
                        End If


                        AbortCapture()

                    End If
                End If


            End If
        End Sub

        ''' <summary>
        ''' Does nothing when no hostage exists. Otherwise the hostage is detached, ragdolled,
        ''' killed if still alive, and the reference is cleared.
        ''' </summary>
        Public Sub ReleaseHostage()
            If Exists(Hostage) Then
                Hostage.Detach()
                setPedToRagdoll(Hostage, 1000, 1000, 0, True, True, False)

                If Hostage.IsAlive Then
                    Hostage.Kill()
                End If

                Hostage = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The HijackStage guard makes repeated calls harmless. The stage is zeroed first, then all
        ''' five animation pairs are stopped before the hostage is dealt with.
        ''' </summary>
        Private Sub AbortCapture()
            'Konec mireni
            If HijackStage > 0 Then
                HijackStage = 0

                anim_stopPedAnim(Ped, AnimNames.ᙓᙋ, AnimNames.ᙕᙋ, 2.0)
                anim_stopPedAnim(Ped, AnimNames.ᙗᙋ, AnimNames.ᙳᙋ, 2.0)

                anim_stopPedAnim(Ped, AnimNames.ᙛᙋ, AnimNames.ᙝᙋ, 2.0)

                anim_stopPedAnim(Ped, AnimNames.ᙟᙋ, AnimNames.ᙡᙋ, 2.0)
                anim_stopPedAnim(Ped, AnimNames.ᙣᙋ, AnimNames.ᙥᙋ, 2.0)

                If Exists(Hostage) Then
                    Dim record = GetOrCreateRecord(Hostage)

                    ' A hostage hit more than twice is thrown toward the character's left.
                    ' Otherwise the hostage is released only when Failed is set.
                    If record.IdlePose > 2 Then
                        Hostage.Detach()
                        setPedToRagdoll(Hostage, 1000, 1000, 0, True, True, False)

                        ' The direction is a unit vector from the ped toward its own left-hand
                        ' offset point, and the push applies three times that vector.
                        Dim direction = Vector3.Normalize(Ped.GetOffsetInWorldCoords(Vector3.RelativeLeft) - Ped.Position)

                        Hostage.ApplyForce(direction * 3, Vector3.WorldEast)

                        Native.Function.Call(CType(&H7FB17BA2E7DECA5BUL, Hash), Hostage, True)

                        ' Collision is restored and the reference cleared, so the next capture
                        ' starts without a hostage.
                        setEntityNoCollisionEntity(Hostage, Ped, True)
                        Hostage = Nothing
                    Else
                        If Failed Then
                            Failed = False

                            ReleaseCaptive()
                            ResetCapture()

                            ReleaseHostage()
                        End If
                    End If
                Else
                    ' A hostage reference that no longer exists is cleared.
                    Hostage = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' When empty, the queue is refilled with nine entries. The first five each have a 25%
        ''' chance to be empty, and a named entry becomes empty if its checked name is already
        ''' queued. The last four are drawn without any duplicate check. After the 2000 ms gate, one
        ''' entry is consumed.
        ''' </summary>
        Private Sub UpdatePhrases()
            If AnimQueue.Count = 0 Then
                For i = 1 To 5
                    Dim roll = randomGenerator.NextDouble()

                    If roll < 0.25 Then
                        AnimQueue.Add("")
                    ElseIf roll < 0.5 Then
                        If Not AnimQueue.Contains(AnimNames.ᙧᙋ) Then
                            AnimQueue.Add(AnimNames.ᙩᙋ)
                        Else
                            AnimQueue.Add("")
                        End If
                    ElseIf roll < 0.75 Then
                        If Not AnimQueue.Contains(AnimNames.ᙫᙋ) Then
                            AnimQueue.Add(AnimNames.bhs)
                        Else
                            AnimQueue.Add("")
                        End If
                    Else
                        If Not AnimQueue.Contains(AnimNames.ᙯᙋ) Then
                            AnimQueue.Add(AnimNames.ᙱᙋ)
                        Else
                            AnimQueue.Add("")
                        End If
                    End If
                Next

                For i = 1 To 4
                    Dim roll = randomGenerator.NextDouble()

                    If roll < 0.25 Then
                        AnimQueue.Add("")
                    ElseIf roll < 0.5 Then
                        AnimQueue.Add(AnimNames.bht)
                    ElseIf roll < 0.75 Then
                        AnimQueue.Add(AnimNames.ᝃᙋ)
                    Else
                        AnimQueue.Add(AnimNames.ᝅᙋ)
                    End If
                Next
            End If

            Dim currentTime = Now
            Dim elapsed = currentTime.Subtract(LastQueueTime)

            If elapsed.TotalMilliseconds < 2000 Then Exit Sub

            ' The scan runs from the end, so the most recently added entries are used first.
            ' Entries equal to VoiceLine or the current alarm name are skipped.
            For i = AnimQueue.Count - 1 To 0 Step -1
                If Not AnimQueue(i) = VoiceLine AndAlso Not AnimQueue(i) = AlarmSoundName Then
                    ' An empty entry is removed without sound, so it acts as a silent turn. For
                    ' example, with ["", X] and AlarmSoundName X, index 1 is skipped and index 0
                    ' is removed silently.
                    If Not AnimQueue(i) = "" Then
                        AlarmPlayer = play3DSound(modFilesFolder() & AnimNames.ᝇᙋ & AnimQueue(i), Ped, False, 0.8, 50, False, False)
                        AlarmSoundName = AnimQueue(i)
                    End If

                    AnimQueue.RemoveAt(i)

                    Exit For
                End If
            Next

            ' The timestamp is reset even when every entry was skipped, so the next attempt waits
            ' another 2000 ms.
            LastQueueTime = Now
        End Sub

        ''' <summary>
        ''' When empty, the queue is refilled with eight entries. The while loop adds exactly four,
        ''' turning any repeat into an empty entry, and a roll of 0.75 or above gives an empty
        ''' phrase. The for loop then adds four more without checks. Entries are consumed from the
        ''' front, at most one per 2000 ms.
        ''' </summary>
        Private Sub PlayFallbackPhrase()
            'Mluva
            If SoundQueue.Count = 0 Then
                While SoundQueue.Count < 4
                    Dim roll = randomGenerator.NextDouble()

                    Dim phrase = ""

                    If roll < 0.25 Then
                        phrase = AnimNames.ᝉᙋ
                    ElseIf roll < 0.5 Then
                        phrase = AnimNames.ᝋᙋ
                    ElseIf roll < 0.75 Then
                        phrase = AnimNames.ᝍᙋ
                    End If

                    If Not SoundQueue.Contains(phrase) Then
                        SoundQueue.Add(phrase)
                    Else
                        SoundQueue.Add("")
                    End If
                End While

                For i = 1 To 4
                    Dim roll = randomGenerator.NextDouble()

                    Dim phrase = ""

                    If roll < 0.25 Then
                        phrase = AnimNames.ᝏᙋ
                    ElseIf roll < 0.5 Then
                        phrase = AnimNames.ᝑᙋ
                    ElseIf roll < 0.75 Then
                        phrase = AnimNames.bhy
                    End If

                    SoundQueue.Add(phrase)
                Next
            End If

            Dim currentTime = Now
            Dim elapsed = currentTime.Subtract(LastSoundQueueTime)

            If elapsed.TotalMilliseconds < 2000 Then Exit Sub

            ' VoiceFrames maps the head phrase to a length in milliseconds: 0 for empty, 1880,
            ' 1612, or 1625 for anything else. Tick uses this value to time the hold pose.
            If SoundQueue(0) = "" Then
                VoiceFrames = 0
            ElseIf SoundQueue(0) = AnimNames.bia Then
                VoiceFrames = 1880
            ElseIf SoundQueue(0) = AnimNames.bib Then
                VoiceFrames = 1612
            Else
                VoiceFrames = 1625
            End If

            If Not SoundQueue(0) = "" Then
                play3DSound(modFilesFolder() & AnimNames.bid & SoundQueue(0), Ped, False, 0.8, 50, False, False)
                anim_playPedAnim(Ped, AnimNames.bif, AnimNames.bih, 8, animFlags.UpperBodyOnly Or animFlags.AllowRotation, False, 1, 0, True)
            End If

            ' VoiceLine records the head even when it is empty, and UpdatePhrases skips any entry
            ' equal to it.
            VoiceLine = SoundQueue(0)
            SoundQueue.RemoveAt(0)

            LastSoundQueueTime = Now
        End Sub

        ''' <summary>
        ''' Starts a throw only when none is running. Captive, cast to Ped, is chosen over Hostage.
        ''' On success, collision is disabled, the ped's tasks are cleared and the stage timer
        ''' starts.
        ''' </summary>
        Public Function TryStartCapture() As Boolean
            If VoiceLevel = 0 Then
                ' Captive is preferred over Hostage. The method returns True only when
                ' a throw was started.
                If Exists(Captive) OrElse Exists(Hostage) Then
                    If Exists(Captive) Then
                        SecondPed = CType(Captive, Ped)
                    Else
                        SecondPed = Hostage
                    End If

                    If Not Exists(SecondPed) Then Return False

                    VoiceLevel = 1

                    setEntityNoCollisionEntity(SecondPed, Ped, False)

                    Ped.Task.ClearAllImmediately()

                    LastVoiceTime = Now

                    Return True
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Stage 1 plays the wind-up animation, stage 2 waits 300 ms at slowed speed, stage 3
        ''' releases the ped, and stage 4 waits for the animation and then calls EndThrow.
        ''' </summary>
        Private Sub UpdateThrow()
            'Hazeni
            If VoiceLevel > 0 Then
                Dim direction = LastDirection

                ' The aim points from SecondPed toward Target when a different Target exists.
                ' Otherwise the last direction is kept, and facing is applied only before the
                ' release.
                If Exists(Target) AndAlso Not entityIs(Target, SecondPed) Then direction = Vector3.Normalize(Target.Position - SecondPed.Position)

                If VoiceLevel < 3 Then
                    ApplyDirection(direction, False)
                End If

                LastDirection = direction

                'Vstup
                If VoiceLevel = 1 Then
                    If Not anim_isPlayingPedAnim(Ped, AnimNames.bii, AnimNames.ᝡᙋ, 1) Then
                        anim_playPedAnim(Ped, AnimNames.ᝣᙋ, AnimNames.ᝥᙋ, 5, animFlags.unk2_air, False, 1, 0.25010684132576, True)
                    Else
                        VoiceLevel = 2

                        anim_setAnimSpeed(Ped, AnimNames.ᝧᙋ, AnimNames.ᝩᙋ, 0.2)

                        ' SecondPed is pushed at speed 5 toward the point behind and half a unit
                        ' left of the ped, normalised from the ped's position.
                        SecondPed.Velocity = Vector3.Normalize(Ped.GetOffsetInWorldCoords(Vector3.RelativeBack + Vector3.RelativeLeft * 0.5F) - Ped.Position) * 5

                        PlayPainSound(0.85)

                        LastVoiceTime = Now
                    End If
                ElseIf VoiceLevel = 2 Then
                    Dim currentTime = Now
                    Dim elapsed = currentTime.Subtract(LastVoiceTime)

                    ' After 300 ms at speed 0.2, the wind-up animation returns to normal speed.
                    If elapsed.TotalMilliseconds > 300 Then
                        VoiceLevel = 3

                        anim_setAnimSpeed(Ped, AnimNames.ᝫᙋ, AnimNames.bij, 1)
                    End If
                    'Hazeni
                ElseIf VoiceLevel = 3 Then
                    If Not anim_isPlayingPedAnim(Ped, AnimNames.ᝯᙋ, AnimNames.bil, 0.34610703587532) Then
                        VoiceLevel = 4

                        ' The captive and hostage links are cleared before the release, so the
                        ' capture sequence no longer holds the thrown ped.
                        ReleaseCaptive()
                        Hostage = Nothing

                        SecondPed.Detach()
                        setPedToRagdoll(SecondPed, 1000, 1000, 0, True, True, False)

                        ' The maximum speed is raised to 500 before the throw velocity is set.
                        setEntMaxSpeed(SecondPed, 500)

                        ' Speed is 80 times FallDamageScale, with the scale floored at 0.5. For
                        ' example, a scale of 1.5 gives 120 and a scale of 0.3 gives 40.
                        Dim throwVelocity = direction * 80 * CSng(Max(0.5, FallDamageScale))
                        SecondPed.Velocity = throwVelocity

                        Dim watcher = New TWatchThrowEnt(SecondPed, Ped)

                        ' The watcher is kept in watchedThrowables together with the thrower.
                        watchedThrowables.Add(watcher)

                        Dim keeper = New TKeepSpeed(SecondPed, throwVelocity, 500, Bone.SKEL_ROOT, "")
                    End If
                    'Konec
                ElseIf VoiceLevel = 4 Then
                    If Not anim_isPlayingPedAnim(Ped, AnimNames.bim, AnimNames.ឃᙋ, 0.48210734128952) Then
                        EndThrow()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Guarded by VoiceLevel, so a second call does nothing. It restores collision, detaches
        ''' SecondPed if it is still attached, and clears the reference.
        ''' </summary>
        Private Sub EndThrow()
            If VoiceLevel > 0 Then
                VoiceLevel = 0

                anim_stopPedAnim(Ped, AnimNames.ចᙋ, AnimNames.ជᙋ, 2.0)

                If Exists(SecondPed) Then
                    setEntityNoCollisionEntity(SecondPed, Ped, True)

                    If SecondPed.IsAttached() Then SecondPed.Detach()
                End If

                SecondPed = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The factor is Config.MinX when IgnoreStuckCheck is set and Config.MinY otherwise. CInt
        ''' rounds the product to the nearest integer, with ties going to even: 500 times 0.8 times
        ''' 1.5 gives 600.
        ''' </summary>
        Private Sub ApplyDamage(victim As Ped, amount As Integer)
            Dim factor = Config.MinX

            If Not IgnoreStuckCheck Then factor = Config.MinY

            damagePedAux(victim, CInt(amount * factor * FallDamageScale), Ped)
        End Sub

        ''' <summary>
        ''' When Health drops below 0 and PanicTimer is above 500, health is restored to PanicTimer
        ''' and the ped ragdolls at level 1. After more than 1000 ms, level 2 ragdolls again and
        ''' raises MoraleScore. After another 500 ms, it returns to 0.
        ''' </summary>
        Private Sub UpdateRagdollRecovery()
            If MoraleLevel > 0 Then
                Dim currentTime = Now
                Dim elapsed = currentTime.Subtract(LastMoraleTime)

                ' This check runs before the level branches, so any phase lasting more than 3000
                ' ms drops straight back to level 0.
                If elapsed.TotalMilliseconds > 3000 Then
                    MoraleLevel = 0

                    Exit Sub
                End If

                If MoraleLevel = 1 Then
                    currentTime = Now
                    elapsed = currentTime.Subtract(LastMoraleTime)

                    If elapsed.TotalMilliseconds > 1000 Then
                        MoraleLevel = 2

                        Ped.Task.ClearAllImmediately()
                        Native.Function.Call(CType(&H8D8ACD8388CD99CEUL, Hash), Ped)
                        setPedToRagdoll(Ped, 1000, 1000, 0, True, True, False)
                        setCollision(Ped, True, True)

                        IsPanicking = True

                        ' MoraleScore increases once per completed level-1 phase, since
                        ' LastMoraleTime is reset right after.
                        MoraleScore += 1

                        LastMoraleTime = Now
                    End If
                ElseIf MoraleLevel = 2 Then
                    currentTime = Now
                    elapsed = currentTime.Subtract(LastMoraleTime)

                    If elapsed.TotalMilliseconds > 500 Then
                        MoraleLevel = 0

                        setCollision(Ped, True, True)

                        Ped.CanRagdoll = False
                        Ped.CanRagdoll = True
                    End If
                End If
            ElseIf Ped.Health < 0 Then
                ' PanicTimer must exceed 500 for the restore to happen. At 500 or below, the
                ' negative health is left alone.
                If PanicTimer > 500 Then
                    Ped.Health = CInt(PanicTimer)

                    setPedToRagdoll(Ped, 1000, 1000, 0, True, True, False)

                    MoraleLevel = 1
                    LastMoraleTime = Now
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns True only when the ped is dead and PanicTimer is 500 or less. A dead ped with a
        ''' larger PanicTimer has its health set to that value and gets False, and a living ped also
        ''' gets False.
        ''' </summary>
        Private Function CanRecoverCaptor() As Boolean
            If Not Ped.IsAlive Then
                If PanicTimer > 500 Then
                    Ped.Health = CInt(PanicTimer)

                    Return False
                Else
                    Return True
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Returns True only when the ped is not falling, vaulting or climbing, and less than 500
        ''' ms have passed since LastPauseTime.
        ''' </summary>
        Private Function CanStartAction() As Boolean
            Return Not (IsFalling() OrElse Ped.IsVaulting OrElse Ped.IsClimbing OrElse Not (Now.Subtract(LastPauseTime).TotalMilliseconds < 500))
        End Function

        ''' <summary>
        ''' Moves LastPauseTime back by one hour, one minute and one second. CanStartAction then
        ''' returns False until LastPauseTime is set nearer to Now.
        ''' </summary>
        Private Sub ResetActionTimer()
            LastPauseTime = Now.Subtract(New TimeSpan(1, 1, 1))
        End Sub

    End Class
End Class
