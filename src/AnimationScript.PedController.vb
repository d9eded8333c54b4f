' Per-ped controller nested in AnimationScript that keeps a large block of per-ped state and
' drives one ped every frame. That state covers Date timestamps, flags, animation and sound
' players, and lists of props, ropes and bone effects. UpdateBehaviour is the per-tick entry
' point. It refreshes speed readings, reapplies proofs and the movement clipset every 100th
' stateCounter value, ticks Controller, then runs a fixed chain of sub-updates that ends with bone
' trails and hazard handling. ResetPedHealth and ResetSubsystems undo this state in a set order
' and restore the ped's health. Timers compare Now against stored Date fields, so a field still at
' its default Date counts as long expired and passes every "greater than" check.
Imports GTA
Imports GTA.Native
Imports GTA.Math

Partial Public Class AnimationScript
    Inherits Script

    Partial Private Class PedController

        Public Config As AreaRecord
        Public IgnoreStuckCheck As Boolean
        Public AttackKind As AnimationScript.AttackKind

        Private PoseTimer As MediaPlayer.LicenseManager
        ''' <summary>
        ''' Kept free of duplicates by TrackEntity; IsTracked looks entities up by Handle rather
        ''' than by object reference.
        ''' </summary>
        Private TrackedEntities As List(Of GTA.Entity)
        Public IsStunned As Boolean
        Public IsSprinting As Boolean
        Public IsCovering As Boolean

        Private DamageCount As Integer
        Private SprintTimer As MediaPlayer.LicenseManager
        Private IdleAnimDict As String
        Private IdleAnimName As String
        Private WalkAnimDict As String
        Private WalkAnimName As String
        ''' <summary>
        ''' Restamped on every CheckRecoveryNeeded call while the ped is unattached, so it measures
        ''' how long the ped has stayed attached without a break.
        ''' </summary>
        Private LastCheckTime As Date
        ''' <summary>
        ''' Throttles the falling branch of CheckRecoveryNeeded to at most once per 1000 ms.
        ''' </summary>
        Private LastFallTime As Date

        ''' <summary>
        ''' Signed. It is the velocity length, negated when isEntMovingFwd reports the ped is not
        ''' moving forward, so backing up at 2 m/s gives -2.
        ''' </summary>
        Public Speed As Double
        ''' <summary>
        ''' Unsigned moving average of velocity length that closes 10% of the gap each tick; from 0
        ''' at a steady 5 m/s it reads 0.5, then 0.95, then about 1.36.
        ''' </summary>
        Private SmoothedSpeed As Double

        Private LastBoneTime As Date
        Private RecoverySteps As Integer
        Private IsEnteringVehicle As Boolean
        Private LastHitTime As Date
        Private LastExplosionCheck As Date
        Private LastExplosionHit As Date
        Private ExplosionStartTime As Date
        ''' <summary>
        ''' Set by an explosion hit and cleared by HandleHazards once 1000 ms have passed since
        ''' ExplosionStartTime; the react animation is only tried inside that window.
        ''' </summary>
        Private IsExplosionStunned As Boolean
        Private LastHitSoundTime As Date
        Private LastPainSoundTime As Date

        ''' <summary>
        ''' Filled by TrackBones; UpdateBoneEffects advances each entry and drops any entry whose
        ''' update throws.
        ''' </summary>
        Private BoneEffects As List(Of BoneEffect)
        ''' <summary>
        ''' One-shot request: SmoothRotation applies the heading once and clears it.
        ''' </summary>
        Private PendingRotation As Boolean

        ''' <summary>
        ''' When set, SmoothRotation zeroes the Z of the heading direction so the ped's pitch
        ''' follows only RotationOffset.
        ''' </summary>
        Private KeepLevel As Boolean
        ''' <summary>
        ''' Eased toward LeanOffset each tick at a rate of RotationBlend * 0.05, then added to the
        ''' rotation built from LastDirection.
        ''' </summary>
        Private RotationOffset As Vector3
        ''' <summary>
        ''' Decays by 10% on every tick that SmoothRotation applies a rotation; while its length
        ''' stays above 0.01 it keeps that rotation being applied.
        ''' </summary>
        Private LeanOffset As Vector3
        Private RotationBlend As Double
        ''' <summary>
        ''' Recomputed each UpdateBehaviour from isEntInAir; while true, SmoothRotation reapplies
        ''' the heading every tick.
        ''' </summary>
        Public ClampVerticalAim As Boolean
        Public CurrentIdlePose As TIdlePose
        Private IsIdleAnimActive As Boolean
        Private IdleAnimPlayer As THelper.TAnimPlayer
        Private WalkAnimPlayer As THelper.TAnimPlayer
        Private ReactAnimPlayer As THelper.TAnimPlayer
        Private FallDistance As Double
        Private LandingImpact As Double
        Private RagdollDuration As Double
        Private ReactAnimDict As String
        Private ReactAnimName As String
        Private BlendRate As Double
        Private LastRagdollTime As Date
        Private LastPosition As Vector3
        Private LastStumbleTime As Date
        Private IsStumbling As Boolean
        Public IsFleeing As Boolean
        ''' <summary>
        ''' IsRecentlyImpacted treats the 200 ms after this stamp as recent.
        ''' </summary>
        Public LastImpactTime As Date
        Private LastSoundTime As Date
        Private Phase As Byte

        Private AimDirection As Vector3
        Private HeldProp As Prop
        Private BoneList As List(Of Bone)
        Private StartPosition As Vector3
        Private EndPosition As Vector3
        Public NeedsReset As Boolean
        Public ForceVector As Vector3
        Public PendingDirection As Vector3
        Private TravelDirection As Vector3
        Private IsGrounded As Boolean
        Public TravelSpeed As Double
        Private PendingSpeed As Double
        Public SideSpeed As Double
        Public LiftSpeed As Double
        Public LastForwardTime As Date
        Public LastBackTime As Date
        Public LastLeftTime As Date
        Public LastRightTime As Date
        Public LastUpTime As Date
        Public LastDownTime As Date
        Public RotationOverride As Vector3
        Private LastCameraPosition As Vector3
        Public RotationNudge As Vector3
        Public LastRecoveryTime As Date
        Public IsForwardHeld As Boolean
        Public IsBackHeld As Boolean
        Public IsLeftHeld As Boolean
        Public IsRightHeld As Boolean
        Public IsUpHeld As Boolean
        Public IsDownHeld As Boolean
        Private LastHealTime As Date
        Private IsHealing As Boolean
        Private LastWeaponTime As Date
        Private HasWeapon As Boolean

        Private FallSpeed As Double
        Private IsAiming As Boolean
        Private AimSpeed As Double
        Private TurnSpeed As Double
        Private LastTurnTime As Date
        Private TurnState As Byte
        Private MoveSpeed As Double
        Private SprintSpeed As Double
        Private LastSprintTime As Date
        Private IsInCover As Boolean
        Private CoverHeight As Double
        Private CoverSide As Byte
        Private CoverDistance As Double
        Private CoverState As Byte
        Private LastCoverTime As Date
        Private AnimIndex As Short
        Private AnimWeight As Double
        Public IsClimbing As Boolean
        Private IsCrawling As Boolean
        Private CrawlAnimDict As String
        Private CrawlAnimName As String
        Private CrawlSpeed As Double
        Private StepLength As Double
        Private StepHeight As Double

        Private StepOrigin As Vector3
        Private StepTarget As Vector3
        Public GroundNormal As Vector3
        Private IsOnSlope As Boolean
        Private MaxTravelSpeed As Double
        Private MinTravelSpeed As Double
        Private MaxSideSpeed As Double
        Private MaxLiftSpeed As Double
        Private Momentum As Double
        Private Inertia As Double
        Private Drag As Double

        Private SmoothedDirection As Vector3
        Private LastHeading As Double
        Private BankAngle As Double
        Private LastFallStart As Date
        Private FallFrames As Short
        Private ImpactForce As Double
        Private ImpactRadius As Double
        Private ImpactDecay As Double
        Private ExplosionDict As String
        Private ExplosionName As String
        Private ExplosionRadius As Double
        Private ExplosionForce As Double
        Private ExplosionDelay As Double
        Private FireDict As String
        Private FireName As String
        Private FireFrames As Short
        Private FireDamage As Double
        Private FireLevel As Byte

        Private SoundPlayer As THelper.T3DSoundPlayer
        Private AttachedProp As Prop
        Private StepCount As Integer
        Private IsMoving As Boolean
        Private IsBlocked As Boolean
        Private LastBlockTime As Date
        Private IsDodging As Boolean

        Private DodgeSpeed As Double

        Private LastTargetTime As Date
        Public IsTargeted As Boolean
        Public LastTargetSwitch As Date
        Private TargetDistance As Double
        Public HasLineOfSight As Boolean
        Public LastSightTime As Date
        Private SightRange As Double

        ''' <summary>
        ''' Heading source for SmoothRotation.
        ''' </summary>
        Public LastDirection As Vector3
        Private AlertLevel As Byte
        Private LastAlertTime As Date

        Private AlertPosition As Vector3
        Private ImpactRecords As List(Of DebrisSpawn)
        Private Attacker As Entity
        Private NearbyEntities As List(Of Entity)

        Private Barrier As Prop
        Private LastGuardTime As Date
        Private Companion As Entity
        Private CompanionState As Byte
        Private MoodLevel As Byte
        Private IsScared As Boolean
        Private ThreatList As List(Of Entity)
        Private ThreatRange As Double
        Private ThreatScore As Double
        Private IsThreatened As Boolean

        Private AnimLocked As Byte
        Private LastThreatTime As Date

        Private AttackStage As Byte
        Private LastHideTime As Date
        Private AttackTarget As Entity
        Private AttackVariant As Byte

        Private CanUseOffset As Boolean
        Private IsApproaching As Boolean
        Private LastTargetPosition As Vector3
        Private IsEngaged As Boolean
        Private IsCombatActive As Boolean
        Private IsHolding As Boolean
        Private ActiveAnimCount As Byte

        Private ChaseStartTime As Date
        Private ChaseTarget As Entity
        Private IsFollowing As Boolean
        Private ChasePoint As Vector3
        Private ChaseMode As Byte
        Private ChaseDistance As Double
        Private IsChaseAborted As Boolean
        Private AnimName As String
        Private AnimDict As String
        Private BlendIn As Double
        Private PatrolRadius As Double
        Private ArcHeight As Double
        Private IsRestartPending As Boolean

        Private RetryCount As Byte
        Private VehicleDict As String
        Private VehicleAnimName As String
        Private SpeedMultiplier As Double
        Private IsDriving As Boolean
        Private IsPassenger As Boolean

        Private LastSeatChange As Date
        Private IsResetRequested As Boolean

        Private DistanceToTarget As Double
        Public ForwardSpeed As Double
        Private LastMoveTime As Date
        Private LastStopTime As Date
        Private PhysicsForces As RopeManager
        ''' <summary>
        ''' While set, HandleHazards starts no explosion or fire react animation.
        ''' </summary>
        Private ForceReset As Boolean
        Private BlastDirection As Vector3
        Public LastStateChange As Date
        Private AnchorPoint As Vector3
        Private AccelerationVector As Vector3
        Private LastAccelTime As Date
        Private JumpVector As Vector3
        Private LandVector As Vector3
        Private DodgeVector As Vector3
        Private IsJumping As Boolean

        Private JumpLevel As Byte
        Private JumpHeight As Double
        Private JumpState As Byte
        Private LastJumpStart As Date
        Private CrouchOffset As Vector3
        Private LastCrouchTime As Date
        Public ActionCode As Byte
        Private LastStanceTime As Date
        Public LastCameraPoint As Vector3
        Private SearchPoint As Vector3
        Private LinkedEntity As Entity
        Private IsLooking As Boolean
        Private LookAnimDict As String
        Private LookAnimName As String
        Private LookSpeed As Double
        Private LookRange As Double
        Private LookAngle As Double
        Private FirstAnimPlayer As THelper.TAnimPlayer
        Private GrabAnimPlayer As THelper.TAnimPlayer
        Private ThirdAnimPlayer As THelper.TAnimPlayer
        Private IsThrowing As Boolean
        Private SecondaryAnimDict As String
        Private PrimaryAnimDict As String
        Private ThrowSpeed As Double
        Private ThrowAngle As Double
        Private ThrowRange As Double
        Private GrabForce As Double
        Private GrabRange As Double
        Private IsGrabbing As Boolean
        Private GrabLevel As Byte
        Private DelayMilliseconds As Short
        Private ClimbLevel As Byte
        Private LastClimbTime As Date
        Private ClimbSpeed As Double
        Private ClimbOrigin As Vector3
        Private ClimbFrames As Short
        Private DropLevel As Byte
        Private LastDropTime As Date

        Public AnimationMode As Byte
        Private AttachState As Byte
        Private AttachMode As Byte
        Private PendingAttachMode As Byte
        Private ApproachDirection As Vector3
        Private LastSwimTime As Date
        Private SwimTarget As Entity
        Private SwimOffset As Vector3
        Private SwimSpeed As Double
        Private SwimDepth As Double
        Private BlendWeight As Double
        Private WaveHeight As Double
        Private Buoyancy As Double
        Private DampingFactor As Double
        Private LengthScale As Double
        Private ActiveRopes As List(Of Rope)
        Private AnchorProp As Prop
        Private DecoyPropB As Prop

        Public FallDamageScale As Double

        Private SpawnedProps As List(Of Prop)
        Private GrabRecords As List(Of GrabRecord)
        ''' <summary>
        ''' Shared by every PedController instance, not held per ped.
        ''' </summary>
        Private Shared SharedProps As New List(Of Prop)
        Private HijackStage As Byte
        Private LastVictim As Ped
        Private LastRescueTime As Date
        Private Failed As Boolean
        Private HijackIntroStage As Byte
        Private LastRescueCheck As Date
        Public IsAlerted As Boolean
        Private IsSilenced As Boolean
        Private LastSilenceTime As Date
        Private AnimQueue As List(Of String)
        Private LastQueueTime As Date
        Private AlarmPlayer As THelper.T3DSoundPlayer
        Private AlarmSoundName As String

        Private SoundQueue As List(Of String)
        Private LastSoundQueueTime As Date
        Private VoiceLine As String
        Private VoiceFrames As Short
        Private VoiceLevel As Byte
        Private LastVoiceTime As Date
        Private SecondPed As Ped
        Private MoraleLevel As Byte
        Private LastMoraleTime As Date
        Private MoraleScore As Integer
        Private IsPanicking As Boolean

        Private PanicTimer As Double
        Public CurrentSprint As TSprintLevel
        Private IsRunning As Boolean
        Private smoothedZ As Double
        Public LastRunTime As Date
        Private IsWalkingBack As Boolean
        Private WalkSpeed As Double
        Private LastWalkTime As Date
        Private WalkDict As String
        Private WalkFileName As String
        Private LastPauseTime As Date
        Private PauseLevel As Byte
        Private ResumeLevel As Byte
        Private LastResumeTime As Date
        Private LastAbortTime As Date
        Private AbortFrames As Short

        Private AbortDirection As Vector3
        Private AbortOrigin As Vector3
        Private AbortDistance As Double
        Private AbortSpeed As Double

        ''' <summary>
        ''' The Contains check keeps the list free of duplicates, so tracking the same entity twice
        ''' is harmless.
        ''' </summary>
        Public Sub TrackEntity(ByVal pEnt As Entity)
            If TrackedEntities.Contains(pEnt) = False Then TrackedEntities.Add(pEnt)
        End Sub

        ''' <summary>
        ''' Returns True while the ped is ragdolled, attached or falling, and may first detach a ped
        ''' stuck attached or halt a falling one.
        ''' </summary>
        Public Function CheckRecoveryNeeded() As Boolean
            Dim isAttached As Boolean = Ped.IsAttached
            ' Restamping while unattached means the 2000 ms test below only fires after more than
            ' 2 s of unbroken attachment.
            If isAttached = False Then LastCheckTime = Now

            ' The timer is restamped here, so the forced detach repeats at most once every 2 s
            ' while the ped stays attached.
            If Now.Subtract(LastCheckTime).TotalMilliseconds > 2000 Then
                LastCheckTime = Now

                ' A ped in a vehicle keeps its attachment and tasks.
                If Ped.IsInVehicle = False Then
                    Ped.Detach()
                    Ped.Task.ClearAllImmediately()
                End If
            End If

            Dim isFalling As Boolean = Ped.IsFalling
            If isFalling Then
                If Now.Subtract(LastFallTime).TotalMilliseconds > 1000 Then
                    LastFallTime = Now

                    Ped.Task.ClearAllImmediately()
                    ' Scaling by zero stops all motion, not just the fall component.
                    Ped.Velocity = Ped.Velocity * 0.0F

                    UpdateFallAnimation(1)
                End If
            End If

            ' isAttached was read before any Detach above, so the result reflects the state at
            ' entry.
            Return Ped.IsRagdoll OrElse isAttached OrElse isFalling
        End Function

        ''' <summary>
        ''' The Exists guard makes a missing or deleted entity return False before its Handle is
        ''' read.
        ''' </summary>
        Public Function IsTracked(ByVal e As Entity) As Boolean
            Return Exists(e) AndAlso entityListContains(TrackedEntities, e.Handle)
        End Function

        ''' <summary>
        ''' Order matters here: recovery reset when NeedsReset, then Controller.ReleaseResources,
        ''' then ResetSubsystems, and only then the ped's health, proofs and ragdoll settings.
        ''' </summary>
        Public Sub ResetPedHealth()
            If NeedsReset Then ResetRecovery()

            Controller.ReleaseResources()

            ResetSubsystems()

            If Exists(Ped) Then
                Ped.MaxHealth = 100
                ' Health above 100 is clamped down; lower health is left as it is.
                If Ped.IsAlive AndAlso Ped.Health > 100 Then Ped.Health = 100
                ' Clears all eight proof flags, undoing the proofs that UpdateBehaviour reapplies
                ' every 100th stateCounter value.
                Call setEntityProofs(Ped, False, False, False, False, False, False, False, False)
                Ped.CanRagdoll = True
                ' A ped already dead is sent into ragdoll so its body drops.
                If Ped.IsDead Then setPedToRagdoll(Ped, 1000, 1000, 0, True, True, False)
            End If
        End Sub

        Private Sub PlayPainSound(Optional ByVal volume As Double = 0.85)
            ' Random.Next(1, 5) excludes its upper bound, so the file number is 1 to 4 and the
            ' name is prefix & n & extension.
            play3DSound(modFilesFolder() & AnimNames.PainSoundPrefix & AnimationScript.randomGenerator.Next(1, 5) & AnimNames.PainSoundExtension, Ped, False, volume, 75, False, False)
        End Sub

        Public Sub UpdateBehaviour()
            Dim pedVelocity As Vector3

            UpdateRagdollRecovery()

            ' The flag is cleared at the start of each tick, so it only holds if something later
            ' in the same tick sets it again.
            If IsPanicking Then IsPanicking = False

            ' Runs once per 100 values of stateCounter rather than every tick, so proofs and
            ' clipset are refreshed periodically.
            If AnimationScript.stateCounter Mod 100 = 0 Then
                Call setEntityProofs(Ped, False, True, True, True, True, False, False, False)
                Ped.CanSufferCriticalHits = False
                Ped.CanWrithe = False

                ' If the first clipset is not yet loaded, the second one is requested; otherwise
                ' the third is applied to the ped, with names used as they stand.
                If Not movementClipsetLoaded(AnimNames.MovementClipset) Then
                    requestPedMovementClipset(AnimNames.MovementClipset2)
                Else
                    setPedMovementClipset(Ped, AnimNames.MovementClipset3, 1)
                End If
            End If

            IsEnteringVehicle = (Exists(Ped.CurrentVehicle) OrElse Ped.IsGettingIntoAVehicle)
            Speed = (Ped.Velocity).Length
            If Not isEntMovingFwd(Ped, pedVelocity) Then Speed *= -1
            ' Uses the unsigned length, unlike Speed; from 2.0 with the ped at 4 m/s it becomes
            ' 2.0 + (4 - 2) * 0.1 = 2.2.
            SmoothedSpeed = SmoothedSpeed + (((Ped.Velocity).Length - SmoothedSpeed) * 0.1)

            avoidFallAnimsTick(Ped)
            avoidRagdoll(Ped, 5000, False, True)
            ClampVerticalAim = isEntInAir(Ped, 1.5, IntersectOptions.Everything, 0.5)

            Controller.Tick()
            ' LastTargetTime keeps being restamped for as long as Controller reports a push or
            ' launch active.
            If Controller.IsPushOrLaunchActive() Then LastTargetTime = Now

            ' Sub-updates run in this fixed order each tick; SmoothRotation sits mid-chain, and
            ' HandleHazards runs last, so react animations it starts come after every other update
            ' in that tick.
            UpdateRecovery()
            ProcessBoneHits()
            UpdateSprint()
            UpdateHitTimers()
            UpdateLaunch()
            UpdateFall()
            UpdateImpactSequence()
            UpdateCaptureState()
            Tick()
            UpdateThrow()
            UpdateTasks()
            UpdatePullAnim()
            SmoothRotation()
            UpdateCombat()
            UpdateEatSequence()
            UpdateChase()
            ProcessWallHug()
            UpdateVaultStage()
            SetMoveRate()
            RunPullPhase()
            UpdateStage()
            RunSpikeSequence()
            UpdateBoneEffects()
            HandleHazards()
        End Sub

        Private Sub HandleHazards()
            Dim position As Vector3
            Dim fireOutput As OutputArgument

            ' Both the explosion scan and the stun handling below run at most every 100 ms.
            If Now.Subtract(LastExplosionCheck).TotalMilliseconds > 100 Then
                LastExplosionCheck = Now

                If realExplosionInArea(Ped.Position, 10) Then
                    ' One explosion applies 150 damage at most once per 1000 ms, however many
                    ' frames it is detected in.
                    If Now.Subtract(LastExplosionHit).TotalMilliseconds > 1000 Then
                        LastExplosionHit = Now
                        IsExplosionStunned = True
                        ExplosionStartTime = Now
                        applyDamageToPed(Ped, 150, 0)
                        TrackBones()
                    End If
                End If

                If IsExplosionStunned Then
                    If Now.Subtract(ExplosionStartTime).TotalMilliseconds < 1000 Then
                        ' The react animation is only started when the ped is nearly still (under
                        ' 1 m/s), ForceReset is off and CanAct returns False.
                        If (Ped.Velocity.Length() < 1.0F) AndAlso Not ForceReset AndAlso Not CanAct() Then
                            ' One dictionary/name pair is checked and a different pair is played,
                            ' with the names used as they stand.
                            If Not anim_isPlayingPedAnim(Ped, AnimNames.ExplosionReactDict, AnimNames.ExplosionReactName, 1) Then
                                anim_playPedAnim(Ped, AnimNames.ExplosionReactDict2, AnimNames.ExplosionReactName2, 8, THelper.animFlags.unk2_air, False, 1, 0, True)
                                PlayHitSound()
                                Initialize()
                            End If
                        End If
                    Else
                        IsExplosionStunned = False
                    End If
                End If
            End If

            ' The fire check runs at most once per 1000 ms through LastHitTime, so standing in
            ' fire costs 50 damage per second.
            If Now.Subtract(LastHitTime).TotalMilliseconds > 1000 Then
                LastHitTime = Now

                fireOutput = New OutputArgument()
                position = Ped.Position

                ' GET_CLOSEST_FIRE_POS returns True when a fire is found and writes its position
                ' into fireOutput.
                If Native.Function.Call(Of Boolean)(Hash.GET_CLOSEST_FIRE_POS, fireOutput, position.X, position.Y, position.Z) Then
                    position = fireOutput.GetResult(Of Vector3)()

                    ' Only fire within 3 m of the ped hurts it.
                    If position.DistanceTo(Ped.Position) < 3.0F Then
                        applyDamageToPed(Ped, 50, 1)
                        TrackBones()
                        If (Ped.Velocity.Length() < 1.0F) AndAlso Not ForceReset AndAlso Not CanAct() Then
                            If Not anim_isPlayingPedAnim(Ped, AnimNames.FireReactDict, AnimNames.FireReactName, 0.9) Then
                                anim_playPedAnim(Ped, AnimNames.FireReactDict2, AnimNames.FireReactName2, 8, THelper.animFlags.unk2_air, False, 1, 0, True)
                                PlayHitSound()
                                Initialize()
                            End If
                        End If
                    End If
                End If
            End If

            ' Initialize runs on every tick while either react clip plays, not only when it
            ' starts.
            If anim_isPlayingPedAnim(Ped, AnimNames.ExplosionReactDict3, AnimNames.ExplosionReactName3, 1) Then
                Initialize()

                ' Once the reported anim time passes 0.645, the explosion clip is stopped early.
                If anim_getAnimTime(Ped, AnimNames.ExplosionReactDict4, AnimNames.ExplosionReactName4) > 0.644961416721344 Then
                    anim_stopPedAnim(Ped, AnimNames.ExplosionReactDict5, AnimNames.ExplosionReactName5, 1)
                End If
            ElseIf anim_isPlayingPedAnim(Ped, AnimNames.FireReactDict3, AnimNames.FireReactName3, 1) Then
                Initialize()
            End If
        End Sub

        Private Sub PlayHitSound()
            ' Throttled to one sound per 4000 ms through LastPainSoundTime, which PlayPainSound
            ' does not touch.
            If Now.Subtract(LastPainSoundTime).TotalMilliseconds > 4000 Then
                LastPainSoundTime = Now
                ' Next(1, 4) gives 1 to 3; the sound can be heard up to 150, twice PlayPainSound's
                ' 75.
                play3DSound(modFilesFolder() & AnimNames.HitSoundPrefix & AnimationScript.randomGenerator.Next(1, 4) & AnimNames.HitSoundExtension, Ped, False, 0.75, 150, False, False)
            End If
        End Sub

        ''' <summary>
        ''' Builds a weighted list of 25 bone entries: the head three times, the four spine bones,
        ''' neck, thighs and calves twice each, and the four arm bones once each. Each entry has a
        ''' 65% chance to spawn a BoneEffect at scale 0.75, which averages about 16 effects per
        ''' call, and the head can get up to 3.
        ''' </summary>
        Private Sub TrackBones()
            Dim bones As List(Of Bone)
            Dim effect As BoneEffect = Nothing
            Dim currentBone As Bone

            bones = New List(Of Bone)

            If bones.Count = 0 Then
                bones.Add(Bone.SKEL_Head)
                bones.Add(Bone.SKEL_Head)
                bones.Add(Bone.SKEL_Head)
                bones.Add(Bone.SKEL_Spine0)
                bones.Add(Bone.SKEL_Spine0)
                bones.Add(Bone.SKEL_Spine1)
                bones.Add(Bone.SKEL_Spine1)
                bones.Add(Bone.SKEL_Spine2)
                bones.Add(Bone.SKEL_Spine2)
                bones.Add(Bone.SKEL_Spine3)
                bones.Add(Bone.SKEL_Spine3)
                bones.Add(Bone.SKEL_Neck_1)
                bones.Add(Bone.SKEL_Neck_1)
                bones.Add(Bone.SKEL_L_UpperArm)
                bones.Add(Bone.SKEL_R_UpperArm)
                bones.Add(Bone.SKEL_L_Forearm)
                bones.Add(Bone.SKEL_R_Forearm)
                bones.Add(Bone.SKEL_L_Thigh)
                bones.Add(Bone.SKEL_L_Thigh)
                bones.Add(Bone.SKEL_R_Thigh)
                bones.Add(Bone.SKEL_R_Thigh)
                bones.Add(Bone.SKEL_L_Calf)
                bones.Add(Bone.SKEL_L_Calf)
                bones.Add(Bone.SKEL_R_Calf)
                bones.Add(Bone.SKEL_R_Calf)
            End If

            For Each currentBone In bones
                If AnimationScript.randomGenerator.NextDouble() < 0.65 Then
                    effect = New BoneEffect(currentBone, Ped)
                    effect._scale = 0.75
                    BoneEffects.Add(effect)
                End If
            Next
        End Sub

        Private Sub StopLoopAnims()
            anim_stopPedAnim(Ped, AnimNames.LoopAnimDict, AnimNames.LoopAnimName, 2)
            anim_stopPedAnim(Ped, AnimNames.LoopAnimDict2, AnimNames.LoopAnimName2, 2)
        End Sub

        Private Sub UpdateBoneEffects()
            ' Walks backwards so RemoveAt does not shift entries that have not been visited yet.
            For index As Integer = BoneEffects.Count - 1 To 0 Step -1
                Try
                    BoneEffects(index).UpdateTrails()
                Catch ex As Exception
                    ' Any exception from UpdateTrails removes that effect for good instead of
                    ' stopping the loop.
                    BoneEffects.RemoveAt(index)
                End Try
            Next
        End Sub

        Private Sub SmoothRotation()
            ' The rotation is applied on a one-shot request, while ClampVerticalAim holds, or
            ' while a lean larger than 0.01 remains.
            If PendingRotation OrElse ClampVerticalAim OrElse LeanOffset.Length > 0.01 Then
                PendingRotation = False

                Dim headingDirection As Vector3 = LastDirection

                If KeepLevel Then headingDirection.Z = 0.0F

                setEntRotation(Ped, directionToRotation(headingDirection, 0) + RotationOffset, 0, True)
                ' The lean shrinks geometrically: 10 becomes 9, then 8.1, and stops driving
                ' rotation once under 0.01.
                LeanOffset = LeanOffset * 0.9F
            End If
            ' Runs every tick, even when no rotation was applied. With RotationBlend 1 and a gap
            ' of 10, the offset moves 0.5 per tick; with RotationBlend 0 it stays fixed.
            RotationOffset = RotationOffset + ((LeanOffset - RotationOffset) * CSng(RotationBlend) * 0.05F)
        End Sub

        ''' <summary>
        ''' Stops every subsystem in a fixed order, finishing with the hold and loop animations;
        ''' ResetPedHealth calls it after Controller.ReleaseResources.
        ''' </summary>
        Public Sub ResetSubsystems()
            ReleaseHostage()
            ReleaseCaptive()
            AbortCapture()
            ResetCapture()
            ClearTasks()
            StopPullAnim()
            StopSpikeSequence()
            EndLaunch()
            StopAnimation()
            ResetImpactState()
            StopChaseAnimations()
            StopAllAnimations()
            ResetStages(False)
            EndThrow()
            ResetAnimation()
            StopHoldAnims(2)
            StopLoopAnims()
        End Sub

        Private Function IsRecentlyImpacted() As Boolean
            ' The window is strictly under 200 ms, so a default LastImpactTime never counts as
            ' recent.
            Return Now.Subtract(LastImpactTime).TotalMilliseconds < 200.0
        End Function

    End Class
End Class
