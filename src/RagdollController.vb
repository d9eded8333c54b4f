' Runs a per-frame state machine that makes a ped rush at a ped, bike, object or vehicle, cling to
' it, lift and hold it, and then either drop it with a release animation or throw it toward a
' point. Tick is the single driver: it keeps a hidden helper vehicle spawned and hooked to the
' ped's right hand, then advances UpdateRagdoll, UpdateImpact and UpdateReleaseAnim in that order.
' BeginRagdollOn starts a cycle only while IsTargetFree holds, PushTarget turns a held target into
' a throw, and ReleaseTarget and DetachTarget end the cycle. All of these share TargetEntity,
' RagdollStage, ReleaseAnimState and the push flags. After a throw, ImpactEntity and
' HitEntityHandles let UpdateImpact damage each ped or vehicle it strikes once within a
' five-second window. Exceptions inside Tick or UpdateRagdoll drop the target and reset the state
' instead of propagating.
Imports GTA
Imports GTA.Math
Imports GTA.Native

''' <summary>
''' Drives one grab, hold and throw cycle for PlayerPed and must be ticked every frame. RagdollStage
''' runs -1 (idle), 0 (approach), 1 (start cling anim), 2 (cling until impact phase), 3 (pull target
''' until end phase) and 4 (holding). PushStage and IsLaunched cover the throw, and ReleaseAnimState 1 to
''' 3 covers the release animation.
''' </summary>
Public Class RagdollController

    ''' <summary>
    ''' When UsePlayerCharacter is set, Tick overwrites this with Game.Player.Character on every
    ''' frame, so a ped swap follows the player.
    ''' </summary>
    Public PlayerPed As Ped
    ''' <summary>
    ''' Nothing while idle. BeginRagdollOn sets it; DetachTarget, the launch timeout and any
    ''' exception in Tick or UpdateRagdoll clear it.
    ''' </summary>
    Public TargetEntity As Entity 'Target obj of the ped
    Public IsPushActive As Boolean
    ''' <summary>
    ''' 1 waits for the push animation to start, 2 runs it until PushAnimEndPhase and then launches,
    ''' and 0 follows a launch.
    ''' </summary>
    Public PushStage As Short
    ''' <summary>
    ''' Set by each push. More than 100 ms later, once the push animation is past
    ''' PushAnimClearPhase, it is cleared, the animation is removed and the ped's velocity is cut to
    ''' a quarter.
    ''' </summary>
    Private IsPushAnimPending As Boolean
    Private PushStartTime As DateTime
    Public IsLaunched As Boolean
    ''' <summary>
    ''' Unit vector from the target's origin to PushTargetPos, taken at the moment of launch.
    ''' </summary>
    Private LaunchDirection As Vector3
    Public LaunchTime As DateTime
    Private LastPushEntity As Entity
    Private PushTargetPos As Vector3
    ''' <summary>
    ''' When set, its position replaces PushTargetPos at launch, so a target that moved during the
    ''' push animation is still aimed at.
    ''' </summary>
    Private PushTargetEntity As Entity
    ''' <summary>
    ''' Reset to zero at the cling impact. Its Z is added to the ped hold offset in AttachTarget.
    ''' </summary>
    Private AttachLiftOffset As Vector3
    ''' <summary>
    ''' Turned on at launch. About one second after the push started, collision between ImpactEntity
    ''' and the ped is switched back on.
    ''' </summary>
    Private IsCollisionRestorePending As Boolean
    Private ClingAnimDict As String
    Private ClingAnimName As String
    ''' <summary>
    ''' Phase of the cling animation where the impact effects fire and stage 2 moves to stage 3.
    ''' </summary>
    Private ClingImpactPhase As Double
    ''' <summary>
    ''' Phase of the cling animation where stage 3 attaches the target and enters the hold stage.
    ''' </summary>
    Private ClingEndPhase As Double
    Private ClingAnimSpeed As Double
    Public RagdollStage As Short
    ''' <summary>
    ''' Start time of stage 0, or of the cling once contact is made. Stage 0 times out after
    ''' GrabTimeoutMs and stage 1 after twice that.
    ''' </summary>
    Private StageStartTime As DateTime
    ''' <summary>
    ''' A point half a metre past the target on the line from the ped. Once the ped is closer to
    ''' this point than to the target, it counts as contact, which catches an overshoot.
    ''' </summary>
    Private ApproachPoint As Vector3
    Private AttachTime As DateTime
    Public AttachedProps As List(Of Prop)
    Public IsDetachRequested As Boolean
    ''' <summary>
    ''' Hidden vehicle hooked to the ped's right hand. Ped, bike and object targets are attached to
    ''' it rather than to the ped.
    ''' </summary>
    Private HelperVehicle As Vehicle
    Public VehicleAttachOffset As Vector3
    Public PedAttachOffset As Vector3
    Public SideAttachOffset As Vector3
    ''' <summary>
    ''' The approach velocity starts at ForceBase and grows by ForceStep each stage-0 tick while
    ''' below ForceTarget. With the defaults 15, 1 and 40, it reaches 40 after 25 ticks.
    ''' </summary>
    Public ForceBase As Double
    Public ForceTarget As Double
    Public ForceCurrent As Double
    Public ForceStep As Double
    Public ApproachSpeed As Double
    Private UsePlayerCharacter As Boolean
    Public AnimSpeedScale As Double
    Public ReachDistanceFactor As Double
    ''' <summary>
    ''' Callers may set this. BeginRagdollOn reads it to skip its airborne check and then clears it,
    ''' and stage 0 treats it as contact.
    ''' </summary>
    Public IsProximityOverride As Boolean
    ''' <summary>
    ''' Makes stages 1 to 3 skip their animation waits: on contact the state machine jumps straight
    ''' to stage 3, which attaches on the next tick.
    ''' </summary>
    Public IsSettled As Boolean
    Public RagdollAnimDict As String
    Public RagdollAnimName As String
    ''' <summary>
    ''' Phase at which the hold animation is frozen in stage 4. A value of -1 leaves it running.
    ''' </summary>
    Public AnimTimeOffset As Double
    ''' <summary>
    ''' Extra attach offset added to car holds. Only small vehicles get a non-zero value.
    ''' </summary>
    Private HoldOffset As Vector3
    Public IsPedTarget As Boolean
    Public IsBikeTarget As Boolean
    Public IsObjectTarget As Boolean
    Private IsSmallVehicleTarget As Boolean
    Public AttachBone As Bone
    Public AttachBoneName As String
    ''' <summary>
    ''' 175 makes a held car partly see-through. 255 (opaque) is used for peds and bikes, and
    ''' whenever the controlled ped is not the player.
    ''' </summary>
    Private TargetAlpha As Byte
    ''' <summary>
    ''' Ped speed when the push began. It is added to the base launch power of 50.
    ''' </summary>
    Private PushStartSpeed As Double
    Public ForceCoefficient As Double
    Public PedPushMultiplier As Double
    Public VehiclePushMultiplier As Double
    Public IsImpulseApplied As Boolean
    Public IsFallApplied As Boolean
    Private HelperVehicleModel As Model
    Public IsHoldStage As Boolean
    Public ShouldRestoreCollision As Boolean
    ''' <summary>
    ''' Model whose invisible instances DeleteHiddenProps removes.
    ''' </summary>
    Public Shared PropModelName As String = AnimNames.ទ
    Public IsMassIgnored As Boolean
    Public CanRestoreAfterDetach As Boolean
    Public NeedsAnimReset As Boolean
    Public IsAlwaysAnimating As Boolean
    ''' <summary>
    ''' Stamped by StopPendingAnim. For 200 ms afterwards, stage 4 starts neither the gesture nor
    ''' the hold animation.
    ''' </summary>
    Private AnimStopTime As DateTime
    Private IsPendingAnimPlaying As Boolean
    Public IsTimedOut As Boolean
    Private LastReleaseTime As DateTime
    Private DontUseRagdoll As Boolean
    Public IsSmallVehicle As Boolean
    Private GrabSpeed As Double
    Private IsFlightSynced As Boolean
    Public CustomAnimDict As String
    Public CustomAnimName As String
    Public BikeAnimName As String
    Public BikeAnimDict As String
    Public FallbackAnimName As String
    Public FallbackAnimDict As String
    Public ActiveAnimName As String
    Public ActiveAnimDict As String
    Public ActiveStartPhase As Double
    Public ActiveBlendPhase As Double
    Public ActiveEndPhase As Double
    Public CustomLaunchOffset As Vector3
    Public BikeLaunchOffset As Vector3
    Public FallbackLaunchOffset As Vector3
    Public ActiveLaunchOffset As Vector3
    Public CustomLaunchForce As Double
    Public BikeLaunchForce As Double
    Public FallbackLaunchForce As Double
    Public ActiveLaunchForce As Double
    ''' <summary>
    ''' 0 means no release in progress, 1 starts the chosen animation, 2 waits for ActiveBlendPhase
    ''' and then throws the target, and 3 waits for ActiveEndPhase. Any non-zero value blocks
    ''' BeginRagdollOn and ReleaseTarget.
    ''' </summary>
    Public ReleaseAnimState As Byte
    ''' <summary>
    ''' While this was stamped within the last 200 ms, stage 4 plays a slow gesture animation on the
    ''' ped.
    ''' </summary>
    Public LastTargetCheckTime As DateTime
    Private IsGestureAnimPlaying As Boolean
    ''' <summary>
    ''' A push stamped within the last 200 ms switches stage 4 to the fast hold variant.
    ''' </summary>
    Public LastPushTime As DateTime
    Public NeedsExtraAnim As Boolean
    ''' <summary>
    ''' Vertical velocity component, smoothed across ticks so height changes on uneven ground stay
    ''' gradual during the approach.
    ''' </summary>
    Private SmoothedHeight As Double
    Public SpeedScale As Double
    Public GrabTimeoutMs As Integer
    Public AnimSpeedFactor As Double
    Private PushAnimDict As String
    Private PushAnimName As String
    Private PushAnimStartTime As Double
    Private PushAnimEndPhase As Double
    Private PushAnimSyncValue As Double
    Private PushAnimClearPhase As Double
    Private PushAnimSpeed As Double
    Private LaunchAnimSpeed As Double
    Private LaunchVelocity As Vector3
    Private IsMovingFast As Boolean
    Public RecoveryAnimName As String
    Public RecoveryAnimDict As String
    Public ImpactEntity As Entity
    Public ImpactTime As DateTime
    ''' <summary>
    ''' Handles already damaged in the current impact window. UpdateImpact clears it after five
    ''' seconds.
    ''' </summary>
    Public HitEntityHandles As List(Of Integer)
    Public DamageMultiplier As Double
    ''' <summary>
    ''' 0 means ready or idle, 1 requests a spawn, 2 waits for the vehicle to exist (giving up after
    ''' 200 ms), and 3 waits 10 ms after hiding and attaching it.
    ''' </summary>
    Private HelperVehicleState As Byte
    Private HelperVehicleTime As DateTime

    ''' <summary>
    ''' Sets the tuning defaults. RagdollStage -1 means no cycle is running; the helper vehicle is
    ''' spawned lazily by the first ticks.
    ''' </summary>
    Public Sub New(pPed As Ped, pUsePlayerCharacter As Boolean)
        PlayerPed = pPed
        UsePlayerCharacter = pUsePlayerCharacter
        HitEntityHandles = New List(Of Integer)
        AttachedProps = New List(Of Prop)
        RagdollStage = -1
        ' Stage 0 gives up after this many milliseconds. Stage 1 allows twice as long.
        GrabTimeoutMs = 3000
        ReachDistanceFactor = 1.5
        ForceBase = 15
        ForceTarget = 40
        ForceStep = 1
        ApproachSpeed = 2
        SpeedScale = 1
        AnimSpeedScale = 1
        AnimSpeedFactor = 1
        PushAnimDict = "suit@push"
        PushAnimName = "push"
        PushAnimStartTime = 0
        ' The push launches once the push animation passes phase 0.15, and the pending push
        ' cleanup waits for phase 0.3.
        PushAnimEndPhase = 0.15
        PushAnimClearPhase = 0.3
        PushAnimSpeed = 1
        LaunchAnimSpeed = 1
        PedPushMultiplier = 1
        VehiclePushMultiplier = 1
        DamageMultiplier = 1
        ' The helper vehicle plays the role of the capture's invisible right-hand vehicle.
        HelperVehicleModel = New Model(AnimNames.ᡉᙉ)
        ' Default bone of a ragdolled ped target used for the physical attach to the helper
        ' vehicle.
        AttachBone = Bone.SKEL_Spine3
    End Sub

    ''' <summary>
    ''' Release and detach run in one swallowed Try, so the helper vehicle is deleted even if they
    ''' throw.
    ''' </summary>
    Public Sub ReleaseResources()
        Try
            ReleaseTarget(True)
            DetachTarget()
        Catch
        End Try
        If THelper.Exists(HelperVehicle) Then
            HelperVehicle.Delete()
        End If
    End Sub

    ''' <summary>
    ''' Stamping AnimStopTime also pauses the stage-4 animation restarts for 200 ms. Otherwise they
    ''' would start the animation again on the next tick.
    ''' </summary>
    Public Sub StopPendingAnim()
        AnimStopTime = Now
        If IsPendingAnimPlaying Then
            IsPendingAnimPlaying = False
            THelper.anim_stopPedAnim(PlayerPed, RagdollAnimDict, RagdollAnimName, 2.0)
        End If
    End Sub

    ''' <summary>
    ''' Stops both the cling and hold animations without changing any state.
    ''' </summary>
    Public Sub StopAllAnims()
        THelper.anim_stopPedAnim(PlayerPed, ClingAnimDict, ClingAnimName, 2.0)
        THelper.anim_stopPedAnim(PlayerPed, RagdollAnimDict, RagdollAnimName, 2.0)
    End Sub

    ''' <summary>
    ''' Call once per frame. The stage logic, impact checks and release animation all advance by one
    ''' step per call and use wall-clock times for their phases.
    ''' </summary>
    Public Sub Tick()
        Try
            UpdateHelperVehicle()
            ' While the helper vehicle is missing or still being set up, nothing else runs. The
            ' first call only moves HelperVehicleState to 1 and returns, so the spawn takes a few
            ' ticks.
            If Not CheckVehicleState(False) Then
                Exit Sub
            End If
            If UsePlayerCharacter Then
                PlayerPed = Game.Player.Character
            End If
            ' A dead ped drops its target immediately without a release animation.
            If PlayerPed.IsDead Then
                ReleaseTarget(True)
                DetachTarget()
            End If
            ' UpdateRagdoll runs before UpdateImpact, so an entity launched this tick is already
            ' in ImpactEntity when impacts are checked.
            UpdateRagdoll()
            UpdateImpact()
            UpdateReleaseAnim()

            ' ReleaseTarget(True) picks no release animation and leaves ReleaseAnimState at 2.
            If PlayerPed.IsRagdoll Then
                ' A ragdolled ped cannot hold anything, so the target is let go every tick this
                ' holds.
                ReleaseTarget(True)
            End If

            'MORE SAFE - mainly for missions & cutscenes
            If THelper.Exists(HelperVehicle) AndAlso HelperVehicle.IsVisible Then
                HelperVehicle.IsVisible = False
                HelperVehicle.Alpha = 0
            End If
            If THelper.Exists(TargetEntity) AndAlso Not TargetEntity.IsVisible Then
                TargetEntity.IsVisible = True
            End If
            If THelper.Exists(ImpactEntity) AndAlso Not ImpactEntity.IsVisible Then
                ImpactEntity.IsVisible = True
            End If
            'MORE SAFE - mainly for missions & cutscenes

        Catch ex As Exception
            Try
                DetachTarget()
            Catch
            End Try
            Try
                ReleaseTarget(True)
            Catch
            End Try
            TargetEntity = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' True only when no target is held and no release animation is in progress. BeginRagdollOn
    ''' requires both.
    ''' </summary>
    Public Function IsTargetFree() As Boolean
        Return Not THelper.Exists(TargetEntity) AndAlso ReleaseAnimState = 0
    End Function

    ''' <summary>
    ''' Starts stage 0 toward ent after several guards. When any guard fails, nothing changes
    ''' except, in the hidden-vehicle case, IsDetachRequested.
    ''' </summary>
    Public Sub BeginRagdollOn(ent As Entity, Optional pDontUseRagdoll As Boolean = False)

        If Not THelper.Exists(ent) Then Exit Sub

        ' An invisible, attached vehicle is not grabbed. The request is only flagged so the caller
        ' can react.
        If THelper.isVehicle(ent) AndAlso Not ent.IsVisible AndAlso ent.IsAttached Then
            IsDetachRequested = True
            Exit Sub
        End If

        ' A ped in the air is only grabbed if it is already ragdolled.
        If THelper.isEntInAir(ent, 1.0#, IntersectOptions.Everything, 0.5) AndAlso THelper.isPed(ent) AndAlso Not CType(ent, Ped).IsRagdoll Then
            Exit Sub
        End If

        If Not IsTargetFree() Then
            Exit Sub
        End If

        If THelper.isPed(ent) AndAlso ent.IsDead Then
            Exit Sub
        End If

        If THelper.isObject(ent) Then
            If THelper.propListContains(AttachedProps, ent.Handle) Then
                Exit Sub
            End If
        End If

        ' Airborne entities are refused unless the override is set or the last release was under
        ' 200 ms ago.
        If Not IsProximityOverride AndAlso Now.Subtract(LastReleaseTime).TotalMilliseconds > 200 Then
            If THelper.isEntInAir(ent) Then Exit Sub
        End If

        NeedsAnimReset = False
        IsProximityOverride = False
        IsSettled = False
        DontUseRagdoll = pDontUseRagdoll
        GrabSpeed = 5.0#
        TargetEntity = ent

        RagdollStage = 0
        IsDetachRequested = False

        ' Example: ped at (0,0,0) and target at (4,0,0) give an ApproachPoint of (4.5,0,0).
        ApproachPoint = TargetEntity.Position + Vector3.Normalize(TargetEntity.Position - PlayerPed.Position) * 0.5!

        IsImpulseApplied = False
        IsFallApplied = False
        SelectTargetAnims()
        ' Each grab restarts the speed ramp from ForceBase.
        ForceCurrent = ForceBase
        IsTimedOut = False

        StageStartTime = Now

    End Sub

    ''' <summary>
    ''' Classifies TargetEntity and chooses the hold animation, frozen phase, HoldOffset and alpha.
    ''' Stage 4 calls it again to restore the default hold after the fast variant.
    ''' </summary>
    Private Sub SelectTargetAnims()
        IsPedTarget = False
        IsBikeTarget = False
        IsSmallVehicleTarget = False
        IsObjectTarget = False

        If THelper.isPed(TargetEntity) Then
            RagdollAnimDict = AnimNames.ឭ
            RagdollAnimName = AnimNames.ឯ
            AnimTimeOffset = 0.1233
            HoldOffset = Vector3.Zero
            IsPedTarget = True
            TargetAlpha = 255
        Else
            If THelper.isObject(TargetEntity) Then
                IsObjectTarget = True
            End If

            ' Bicycles, motorbikes and quad bikes share the bike settings.
            If TargetEntity.Model.IsBicycle OrElse TargetEntity.Model.IsBike OrElse TargetEntity.Model.IsQuadbike Then
                RagdollAnimDict = AnimNames.ឱ
                RagdollAnimName = AnimNames.ca
                AnimTimeOffset = 0.129
                RagdollAnimDict = ""

                HoldOffset = Vector3.Zero
                IsBikeTarget = True
                TargetAlpha = 255
            Else
                ' Only cars shorter than 5.3 along the dimension vector, and only when the caller
                ' set IsSmallVehicle, get the small-vehicle pose. Its offset is half a metre
                ' right, 0.9 forward and one unit down on the relative axes.
                If TargetEntity.Model.GetDimensions.Length < 5.3 AndAlso IsSmallVehicle Then
                    RagdollAnimDict = AnimNames.cc
                    RagdollAnimName = AnimNames.ce
                    AnimTimeOffset = 0.164
                    HoldOffset = Vector3.RelativeRight * 0.5! + Vector3.RelativeBottom + Vector3.RelativeFront * 0.9!
                    TargetAlpha = 175
                    IsSmallVehicleTarget = True
                Else
                    'Normal
                    RagdollAnimDict = AnimNames.cg
                    RagdollAnimName = AnimNames.ci
                    AnimTimeOffset = 0.524
                    HoldOffset = Vector3.Zero
                    TargetAlpha = 175
                End If
            End If
        End If

        ' An NPC doing the holding always shows the target opaque.
        If Not THelper.entityIs(PlayerPed, Game.Player.Character) Then TargetAlpha = 255
    End Sub

    ''' <summary>
    ''' True during stages 0 to 3 with a live target; false when idle or already holding (stage 4).
    ''' </summary>
    Public Function HasValidStage() As Boolean
        Return RagdollStage > -1 AndAlso RagdollStage < 4 AndAlso THelper.Exists(TargetEntity)
    End Function

    Public Function IsPushOrLaunchActive() As Boolean
        Return IsPushActive OrElse (IsLaunched AndAlso THelper.Exists(TargetEntity))
    End Function

    ''' <summary>
    ''' Storing the entity lets the launch aim at where it is when the push animation ends, not
    ''' where it was now.
    ''' </summary>
    Public Sub PushTarget(targetEnt As Entity, pForceCoef As Double)
        PushTargetEntity = targetEnt
        PushTarget(PushTargetEntity.Position, pForceCoef)

    End Sub

    ''' <summary>
    ''' Starts a throw of the held target toward a point. It is ignored during the approach, during
    ''' another push or flight, and before stage 2.
    ''' </summary>
    Public Sub PushTarget(target As Vector3, pForceCoef As Double)

        If RagdollStage = 0 OrElse IsPushActive OrElse IsLaunched Then Exit Sub

        ' Without a grabbed target, any stale push aim is cleared, including an entity just stored
        ' by the other overload.
        If Not (THelper.Exists(TargetEntity) AndAlso RagdollStage >= 2) Then
            LastPushEntity = Nothing
            PushTargetPos = Vector3.Zero
            PushTargetEntity = Nothing
            Exit Sub
        End If

        ' The ped's current speed is added to the launch power later.
        Me.PushStartSpeed = PlayerPed.Velocity.Length

        PlayerPed.Task.ClearAllImmediately()
        PushTargetPos = target
        IsPushActive = True
        ' The stage machine is parked at -1. UpdateRagdoll then runs the push block, which only
        ' needs TargetEntity to exist.
        RagdollStage = -1
        PushStage = 1

        PushStartTime = Now()
        IsPushAnimPending = True

        ForceCoefficient = pForceCoef

        Native.Function.Call(CType(&HDC2C5C242AAC342BUL, Hash), New InputArgument() {TargetEntity, 10.0#})
        ' Turns the ped to face the throw point before the push animation starts.
        PlayerPed.Heading = THelper.directionToHeading(Vector3.Normalize(target - PlayerPed.Position))

    End Sub

    ''' <summary>
    ''' Ends a hold. With bDontPlayAnims, or when no animation is configured for the target kind,
    ''' ReleaseAnimState starts at 2 with blank names. Otherwise it starts at 1 with the chosen
    ''' animation, phases, launch offset and force.
    ''' </summary>
    Public Sub ReleaseTarget(Optional bDontPlayAnims As Boolean = False)
        ' A release already in progress, or no target, makes this a no-op. This keeps the repeated
        ' calls from Tick's ragdoll check harmless.
        If ReleaseAnimState <> 0 OrElse THelper.Exists(TargetEntity) = False Then Exit Sub

        NeedsAnimReset = False
        TargetEntity.IsVisible = True
        TargetEntity.ResetAlpha()
        ReleaseAnimState = 2
        ActiveAnimName = ""
        ActiveAnimDict = ""
        If Not bDontPlayAnims Then
            ' Peds use the Custom set, bikes and objects the Bike set, and cars the Fallback set.
            ' The Fallback set starts at phase 0.101 and throws earlier in its own timeline.
            If IsPedTarget Then
                If CustomAnimDict <> "" Then
                    ReleaseAnimState = 1
                    ActiveAnimName = CustomAnimName
                    ActiveAnimDict = CustomAnimDict
                    ActiveStartPhase = 0.0#
                    ActiveBlendPhase = 0.108
                    ActiveEndPhase = 0.223
                    ActiveLaunchOffset = CustomLaunchOffset
                    ActiveLaunchForce = CustomLaunchForce
                End If
            Else
                If IsBikeTarget OrElse IsObjectTarget Then
                    If BikeAnimName <> "" Then
                        ReleaseAnimState = 1
                        ActiveAnimName = BikeAnimName
                        ActiveAnimDict = BikeAnimDict
                        ActiveStartPhase = 0.0#
                        ActiveBlendPhase = 0.108
                        ActiveEndPhase = 0.223
                        ActiveLaunchOffset = BikeLaunchOffset
                        ActiveLaunchForce = BikeLaunchForce
                    End If
                Else
                    If FallbackAnimName <> "" Then
                        ReleaseAnimState = 1
                        ActiveAnimName = FallbackAnimName
                        ActiveAnimDict = FallbackAnimDict
                        ActiveStartPhase = 0.101
                        ActiveBlendPhase = 0.136
                        ActiveEndPhase = 0.184
                        ActiveLaunchOffset = FallbackLaunchOffset
                        ActiveLaunchForce = FallbackLaunchForce
                    End If
                End If
            End If
        End If

        ' Cling and hold animations are stopped in every case so the release animation or the next
        ' grab starts clean.
        THelper.anim_stopPedAnim(PlayerPed, ClingAnimDict, ClingAnimName, 2.0)
        THelper.anim_stopPedAnim(PlayerPed, RagdollAnimDict, RagdollAnimName, 2.0)

    End Sub

    ''' <summary>
    ''' Advances the release: state 1 starts the animation, state 2 throws the target at
    ''' ActiveBlendPhase, and state 3 finishes at ActiveEndPhase.
    ''' </summary>
    Private Sub UpdateReleaseAnim()
        If ReleaseAnimState <= 0 Then Exit Sub

        ' In states 2 and 3, an animation that is no longer playing at all ends the release at
        ' once, so an interrupted animation cannot leave the target stuck.
        If ReleaseAnimState > 1 Then
            If Not THelper.anim_isPlayingPedAnim(PlayerPed, ActiveAnimDict, ActiveAnimName, 1.0#) Then
                FinishReleaseAnim()
                Exit Sub
            End If
        End If

        'Politely handle anims
        If ReleaseAnimState = 1 Then
            ' The play call is repeated until the animation reports playing; only then does the
            ' state move to 2.
            If Not THelper.anim_isPlayingPedAnim(PlayerPed, ActiveAnimDict, ActiveAnimName, 1.0#) Then
                THelper.anim_playPedAnim(PlayerPed, ActiveAnimDict, ActiveAnimName, 8.0, THelper.animFlags.normal, False, 1.0, ActiveStartPhase, True)
            Else
                If AnimSpeedFactor <> 1.0 Then
                    THelper.anim_setAnimSpeed(PlayerPed, ActiveAnimDict, ActiveAnimName, AnimSpeedFactor)
                End If
                ReleaseAnimState = 2
            End If

        ElseIf ReleaseAnimState = 2 Then
            ' Once the animation passes ActiveBlendPhase, the target is let go and thrown.
            If Not THelper.anim_isPlayingPedAnim(PlayerPed, ActiveAnimDict, ActiveAnimName, ActiveBlendPhase) Then

                ReleaseAnimState = 3
                If THelper.Exists(TargetEntity) Then
                    TargetEntity.Detach()
                    If THelper.isPed(TargetEntity) Then
                        CType(TargetEntity, Ped).Task.ClearAllImmediately()
                    End If
                    TargetEntity.ResetAlpha()
                    TargetEntity.IsVisible = True
                    Dim forceScale As Double = 1.0#
                    ' Peds, bikes and objects are thrown at 70% strength; cars get the full value.
                    If IsPedTarget OrElse IsBikeTarget OrElse IsObjectTarget Then
                        forceScale = 0.7
                    End If
                    ' The direction is ActiveLaunchOffset taken in the ped's frame. Its length is
                    ' 3 × scale × ActiveLaunchForce, so a ped with force 10 leaves at 3 × 0.7 × 10
                    ' = 21.
                    Dim releaseVelocity As Vector3 = Vector3.Normalize(PlayerPed.GetOffsetInWorldCoords(ActiveLaunchOffset) - PlayerPed.GetOffsetInWorldCoords(Vector3.Zero)) * 3.0! * CSng(forceScale) * CSng(ActiveLaunchForce)

                    ' Collision with the ped is restored, because the hold disabled it every tick.
                    THelper.setEntityNoCollisionEntity(TargetEntity, PlayerPed, False)
                    If THelper.isPed(TargetEntity) Then
                        THelper.setPedToRagdoll(CType(TargetEntity, Ped), 1000, 1000, 0, True, True, False)
                    End If

                    TargetEntity.Velocity = releaseVelocity
                    TargetEntity.ApplyForce(releaseVelocity)

                    If (IsBikeTarget OrElse IsObjectTarget) AndAlso Not THelper.isPed(TargetEntity) Then
                        ' Bikes and objects get an extra downward push so they arc down.
                        TargetEntity.ApplyForce(Vector3.WorldDown * 5.0!)
                    End If

                End If

            End If

        ElseIf ReleaseAnimState = 3 Then
            If Not THelper.anim_isPlayingPedAnim(PlayerPed, ActiveAnimDict, ActiveAnimName, ActiveEndPhase) Then
                FinishReleaseAnim()
                Exit Sub
            End If
        End If

    End Sub

    Private Sub FinishReleaseAnim()
        ' ReleaseAnimState is cleared first so IsTargetFree can turn true once DetachTarget drops the
        ' target.
        If ReleaseAnimState <= 0 Then Exit Sub

        ReleaseAnimState = 0
        THelper.anim_stopPedAnim(PlayerPed, ActiveAnimDict, ActiveAnimName, 2.0)
        ' DetachTarget also resets RagdollStage and clears TargetEntity.
        DetachTarget()

    End Sub

    ''' <summary>
    ''' Always returns the controller to idle. It stops the grab animations, frees the target and
    ''' ragdolls a ped target before dropping the reference.
    ''' </summary>
    Public Sub DetachTarget()
        RagdollStage = -1
        If THelper.Exists(PlayerPed) Then
            THelper.anim_stopPedAnim(PlayerPed, ClingAnimDict, ClingAnimName, 2.0)
            THelper.anim_stopPedAnim(PlayerPed, RagdollAnimDict, RagdollAnimName, 2.0)
        End If

        If THelper.Exists(TargetEntity) Then

            TargetEntity.Detach()

            If Not TargetEntity.IsVisible Then
                TargetEntity.IsVisible = True
            End If

            TargetEntity.ResetAlpha()
            If THelper.isPed(TargetEntity) Then
                THelper.setPedToRagdoll(CType(TargetEntity, Ped), 1000, 1000, 0, True, True, False)
            End If

        End If
        TargetEntity = Nothing

    End Sub

    ''' <summary>
    ''' True from ReleaseTarget until FinishReleaseAnim.
    ''' </summary>
    Public Function IsAnimating() As Boolean
        Return ReleaseAnimState > 0
    End Function

    ''' <summary>
    ''' Used on timeouts and lost attachments. IsDetachRequested tells the owner that the cycle
    ''' ended on its own.
    ''' </summary>
    Private Sub AbortRagdoll()
        ReleaseTarget(True)
        DetachTarget()
        IsDetachRequested = True

    End Sub

    ''' <summary>
    ''' Advances the grab and hold stages, then the push and launch, then the time-based push
    ''' cleanups. Any exception resets the whole cycle and drops the target.
    ''' </summary>
    Private Sub UpdateRagdoll()
        Try
            ' Read before this tick's transitions, so it reflects the stage the tick started in.
            IsHoldStage = RagdollStage = 4
            If THelper.Exists(TargetEntity) Then
                Dim Dir As Vector3 = Vector3.Normalize(TargetEntity.Position - PlayerPed.Position)

                If RagdollStage = 0 Then '1-Landing
                    ' A stage 0 approach times out after GrabTimeoutMs; IsTimedOut separates this
                    ' from other aborts.
                    If Now.Subtract(StageStartTime).TotalMilliseconds > GrabTimeoutMs Then
                        IsTimedOut = True
                        AbortRagdoll()
                        Exit Sub
                    End If
                    ' Peds and objects count as reached within ReachDistanceFactor metres. A
                    ' vehicle uses 30% of its dimension length, so a 5 m car is reached at 1.5 m.
                    Dim reachDistance As Double = 1.0 * ReachDistanceFactor

                    If THelper.isVehicle(TargetEntity) Then
                        reachDistance = TargetEntity.Model.GetDimensions.Length * 0.3
                    End If

                    Dim distance As Double = TargetEntity.Position.DistanceTo(PlayerPed.Position)

                    ' Inside the reach factor the point stays fixed. A ped that runs past the
                    ' target then ends up nearer the point than the target, which counts as
                    ' contact.
                    If distance > 1.0 * ReachDistanceFactor Then
                        ApproachPoint = TargetEntity.Position + Vector3.Normalize(TargetEntity.Position - PlayerPed.Position) * 0.5!
                    End If

                    Dim isInContact As Boolean = IsProximityOverride OrElse distance < reachDistance OrElse
                        ApproachPoint.DistanceTo(PlayerPed.Position) < distance OrElse
                        PlayerPed.IsTouching(TargetEntity) OrElse TargetEntity.IsTouching(PlayerPed)

                    If Not isInContact Then
                        ' When nothing closer matched, a 0.3-radius capsule two metres toward the
                        ' target also counts as contact if its first hit is the target.
                        Dim capsuleHit As RaycastResult = World.RaycastCapsule(PlayerPed.Position, PlayerPed.Position + Vector3.Normalize(TargetEntity.Position - PlayerPed.Position) * 2.0!, 0.3F, IntersectOptions.Everything, PlayerPed)
                        If capsuleHit.DitHitEntity AndAlso THelper.entityIs(capsuleHit.HitEntity, TargetEntity) Then
                            isInContact = True
                        End If
                    End If

                    If isInContact Then
                        IsProximityOverride = False
                        ' A grounded target is stopped together with the ped; an airborne one
                        ' carries the ped along at its own velocity.
                        If Not THelper.isEntInAir(TargetEntity) Then
                            PlayerPed.Velocity = Vector3.Zero
                            TargetEntity.Velocity = Vector3.Zero
                        Else
                            PlayerPed.Velocity = TargetEntity.Velocity
                        End If

                        PlayerPed.Task.ClearAllImmediately()
                        ' Peds, objects and all bikes share one cling animation, which impacts
                        ' early at 0.174. Cars use a second one that impacts at 0.617. Both play
                        ' at double speed.
                        If THelper.isPed(TargetEntity) OrElse THelper.isObject(TargetEntity) OrElse
                            TargetEntity.Model.IsBike OrElse TargetEntity.Model.IsBicycle OrElse TargetEntity.Model.IsQuadbike Then
                            ClingAnimDict = AnimNames.ck
                            ClingAnimName = AnimNames.cm
                            ClingImpactPhase = 0.174
                            ClingEndPhase = 0.598
                            ClingAnimSpeed = 2.0
                        Else
                            ClingAnimDict = AnimNames.co
                            ClingAnimName = AnimNames.cq
                            ClingImpactPhase = 0.617
                            ClingEndPhase = 0.94
                            ClingAnimSpeed = 2.0
                        End If
                        StageStartTime = Now
                        StopRecoveryAnim()
                        RagdollStage = 1
                        If IsSettled Then RagdollStage = 3

                    Else
                        ' A ped target cannot ragdoll while it is being chased, so it stays
                        ' upright for the cling.
                        If THelper.isPed(TargetEntity) Then
                            CType(TargetEntity, Ped).CanRagdoll = False
                        End If

                        ' Example: ForceCurrent 39.5 with step 1 becomes 40.5. The ramp only stops
                        ' once it reaches or passes ForceTarget.
                        If ForceCurrent < ForceTarget Then
                            ForceCurrent += 1.0 * ForceStep
                        End If

                        If NeedsExtraAnim Then PlayRecoveryAnim()

                        ' Within 5 m, the ped keeps the velocity it already has unless
                        ' NeedsExtraAnim asks for steering.
                        If PlayerPed.Position.DistanceTo(TargetEntity.Position) > 5.0F OrElse NeedsExtraAnim Then

                            Dim moveDir As Vector3 = Dir
                            Dim groundHit As RaycastResult = World.Raycast(PlayerPed.Position, PlayerPed.GetOffsetInWorldCoords(Vector3.RelativeFront * 2.0!) + Vector3.WorldDown * 3.0!, IntersectOptions.Map)
                            If groundHit.DitHitAnything AndAlso Not PlayerPed.IsRagdoll Then
                                ' Ground is probed two metres ahead and three metres down. The ped
                                ' at Z 10 over ground at 8.5 gives -(10 - 0.9 - 8.5) = -0.6, a
                                ' downward slope.
                                moveDir.Z = CSng((PlayerPed.Position.Z - 0.9 - groundHit.HitCoords.Z) * -1.0)
                            End If
                            ' Moves 10% of the remaining gap per tick, so a target of -0.6 from 0
                            ' gives -0.06 on the first tick.
                            SmoothedHeight += (moveDir.Z - SmoothedHeight) * 0.1
                            moveDir.Z = CSng(SmoothedHeight)

                            ' The horizontal direction is not renormalised after Z is replaced, so
                            ' slopes add to the overall speed.
                            PlayerPed.Velocity = moveDir * CSng(ForceCurrent) * CSng(SpeedScale)
                        End If

                        PlayerPed.Rotation = THelper.directionToRotation(Dir, 0.0#)
                        Exit Sub
                    End If

                ElseIf RagdollStage = 1 Then '2-Animating cling
                    ' With the default 3000 ms, a cling animation that never starts is abandoned
                    ' after 6000 ms.
                    If Now.Subtract(StageStartTime).TotalMilliseconds > GrabTimeoutMs * 2 Then
                        AbortRagdoll()
                        Exit Sub
                    End If

                    ' Replays until the animation reports playing, then moves on to stage 2.
                    If IsSettled OrElse Not THelper.anim_isPlayingPedAnim(PlayerPed, ClingAnimDict, ClingAnimName, 1.0#) Then
                        THelper.anim_playPedAnim(PlayerPed, ClingAnimDict, ClingAnimName, 8.0, THelper.animFlags.unk2_air, False, 1.0, 0.0#, True)
                    Else
                        RagdollStage = 2
                    End If

                ElseIf RagdollStage = 2 Then '2- Cling

                    ' Default speed is 2 × 1 × 1. Both scales multiply the cling's base speed.
                    THelper.anim_setAnimSpeed(PlayerPed, ClingAnimDict, ClingAnimName, ClingAnimSpeed * AnimSpeedScale * AnimSpeedFactor)
                    ' Keeps the ped sliding gently toward the target while the cling animation
                    ' plays.
                    PlayerPed.Velocity = Dir * CSng(ApproachSpeed) * CSng(SpeedScale)
                    PlayerPed.Rotation = THelper.directionToRotation(Dir, 0.0#)

                    ' Impact effects fire once, when the animation passes ClingImpactPhase.
                    ' Vehicles and objects get hand effects, and peds get a neck effect.
                    If IsSettled OrElse Not THelper.anim_isPlayingPedAnim(PlayerPed, ClingAnimDict, ClingAnimName, ClingImpactPhase) Then
                        If THelper.isVehicle(TargetEntity) OrElse THelper.isObject(TargetEntity) Then

                            THelper.playSoundFromEntity(-1, AnimNames.cs, TargetEntity, "")
                            THelper.ptfx_triggerOnPedBone(PlayerPed, Bone.SKEL_R_Hand, AnimNames.cu, AnimNames.ៗ, Vector3.Zero, Vector3.Zero, 1.0#, 1.0#)

                            If THelper.isVehicle(TargetEntity) Then
                                THelper.ptfx_triggerOnPedBone(PlayerPed, Bone.SKEL_L_Hand, AnimNames.cx, AnimNames.cz, Vector3.Zero, Vector3.Zero, 1.0#, 1.0#)
                            End If
                        Else
                            THelper.playSoundFromEntity(-1, AnimNames.db, TargetEntity, AnimNames.dd)
                            THelper.ptfx_triggerOnPedBone(TargetEntity, Bone.SKEL_Neck_1, AnimNames.df, AnimNames.dh, Vector3.Zero, Vector3.Zero, 1.0#, 1.0#)
                        End If

                        If TargetEntity.Model.IsBicycle OrElse TargetEntity.Model.IsBike Then

                            'Scare drivers
                            For Each nearbyVehicle As Vehicle In World.GetNearbyVehicles(GameplayCamera.Position, 20.0F)
                                Try
                                    If THelper.Exists(nearbyVehicle) Then

                                        For Each passenger As Ped In THelper.getVehPassengers(nearbyVehicle)
                                            Try
                                                If THelper.Exists(passenger) Then
                                                    Native.Function.Call(Hash.TASK_LEAVE_VEHICLE, New InputArgument() {passenger, nearbyVehicle, 16})
                                                    Script.Wait(0)
                                                    THelper.setPedToRagdoll(passenger, 1000, 1000, 0, True, True, False)
                                                End If
                                            Catch
                                            End Try
                                        Next

                                    End If
                                Catch
                                End Try
                            Next

                        End If
                        AttachLiftOffset = Vector3.Zero

                        ' A small upward nudge loosens the target before it is pulled up.
                        TargetEntity.ApplyForce(Vector3.WorldUp)

                        StageStartTime = Now
                        RagdollStage = 3
                    End If
                ElseIf RagdollStage = 3 Then '3- Jump
                    ' Waits for ClingEndPhase, pulling the target up in the meantime. Then it
                    ' attaches the target and enters the hold stage.
                    If IsSettled OrElse Not THelper.anim_isPlayingPedAnim(PlayerPed, ClingAnimDict, ClingAnimName, ClingEndPhase) Then

                        IsSettled = False
                        PlayerPed.Task.ClearAnimation(ClingAnimDict, ClingAnimName)
                        If THelper.isPed(TargetEntity) Then
                            CType(TargetEntity, Ped).Task.ClearAllImmediately()
                        End If

                        ' Detached before AttachTarget so any earlier attachment is replaced, not
                        ' layered.
                        TargetEntity.Detach()

                        TargetEntity.ResetAlpha()

                        AttachTarget()

                        ' Marks the hold as needing its pose refreshed after the new attachment.
                        NeedsAnimReset = True

                        THelper.setEntityNoCollisionEntity(TargetEntity, PlayerPed, True)

                        'Can be detached by AttachTarget() just before
                        If Not TargetEntity.IsAttached Then
                            ' Without CanRestoreAfterDetach, a failed attach ends the cycle
                            ' instead of retrying in stage 4.
                            If Not CanRestoreAfterDetach Then
                                AbortRagdoll()
                                Exit Sub
                            End If
                        End If

                        PlayerPed.Velocity = Vector3.WorldDown 'Avoid ped turns to air

                        RagdollStage = 4

                        AttachTime = Now
                    Else
                        If THelper.Exists(TargetEntity) Then
                            ' Sets the velocity to the gap from the target to a point 1.9 ahead of
                            ' the right hand and 2.2 up, so the target closes the distance in
                            ' about a second of the current speed.
                            TargetEntity.Velocity = PlayerPed.GetBoneCoord(Bone.SKEL_R_Hand) + THelper.RotationToDirection(PlayerPed.Rotation) * 1.9! + Vector3.WorldUp * 2.2! - TargetEntity.Position
                        End If
                    End If
                ElseIf RagdollStage = 4 Then
                    ' Stage 4 holds the target. Each tick it reapplies the alpha and visibility,
                    ' picks the normal or fast hold animation, plays the gesture and hold
                    ' animations, and reattaches if the target fell off.
                    If TargetAlpha <> 255 Then
                        TargetEntity.Alpha = TargetAlpha
                    End If

                    If Not TargetEntity.IsVisible Then
                        TargetEntity.IsVisible = True
                    End If

                    Dim isRecentPush As Boolean = Now.Subtract(LastPushTime).TotalMilliseconds < 200

                    ' Peds and cars switch to the fast pose above 4 m/s; bikes and objects switch
                    ' only after a recent push.
                    IsMovingFast = (PlayerPed.Velocity.Length > 4.0F AndAlso Not IsBikeTarget AndAlso Not IsObjectTarget) OrElse isRecentPush

                    If IsMovingFast OrElse isRecentPush Then
                        Dim animDict As String = AnimNames.dj
                        Dim animName As String = AnimNames.dl

                        ' Ped targets, and bikes or objects right after a push, hold with no ped
                        ' animation at all.
                        If THelper.isPed(TargetEntity) OrElse (isRecentPush AndAlso (IsBikeTarget OrElse IsObjectTarget)) Then
                            animDict = ""
                            animName = ""
                        End If

                        ' A change of hold animation needs a reattach, because attach offsets
                        ' depend on IsMovingFast and the pose.
                        If RagdollAnimName <> animName OrElse RagdollAnimDict <> animDict Then
                            'Different anim - Stop prev before loading new dic
                            THelper.anim_stopPedAnim(PlayerPed, RagdollAnimDict, RagdollAnimName, 2.0)
                            NeedsAnimReset = True
                            AttachTarget()
                        End If
                        RagdollAnimDict = animDict
                        RagdollAnimName = animName

                    Else

                        Dim prevDict As String = RagdollAnimDict
                        Dim prevName As String = RagdollAnimName
                        ' Back at normal speed, the default hold animation for the target kind is
                        ' restored. Only a change triggers a reattach.
                        SelectTargetAnims()

                        If RagdollAnimName <> prevName OrElse RagdollAnimDict <> prevDict Then
                            'Different anim - Stop prev before loading new dic
                            THelper.anim_stopPedAnim(PlayerPed, prevDict, prevName, 2.0)
                            NeedsAnimReset = True
                            AttachTarget()
                        End If
                    End If

                    ' A ped held without ragdoll gets its own looping animation, restarted
                    ' whenever it stops.
                    If DontUseRagdoll AndAlso THelper.isPed(TargetEntity) AndAlso ReleaseAnimState = 0 Then
                        If Not THelper.anim_isPlayingPedAnim(TargetEntity, AnimNames.dn, AnimNames.dq, 1.0#) Then
                            THelper.anim_playPedAnim(CType(TargetEntity, Ped), AnimNames.ds, AnimNames.du, 8.0, 9, False, 1.0, 0.0#, True)
                        End If
                    End If

                    Dim gestureDict As String = AnimNames.dw
                    Dim gestureName As String = AnimNames.ᠵ
                    Dim gestureFlags As THelper.animFlags = 9

                    If Now.Subtract(LastTargetCheckTime).TotalMilliseconds < 200 Then
                        Dim gestureSpeed As Double = 0.05
                        Dim gestureStartTime As Double = 0.899

                        ' Waits 200 ms after StopPendingAnim before starting the gesture.
                        If Now.Subtract(AnimStopTime).TotalMilliseconds > 200 Then
                            If Not THelper.anim_isPlayingPedAnim(PlayerPed, gestureDict, gestureName, 1.0#) Then
                                ' The gesture starts near its end, at 0.899, and is then slowed to
                                ' 0.05 times AnimSpeedFactor.
                                THelper.anim_playPedAnim(PlayerPed, gestureDict, gestureName, 3.0, gestureFlags, False, 1.0, gestureStartTime, True)
                                IsGestureAnimPlaying = True
                                IsPendingAnimPlaying = True
                            Else
                                If gestureSpeed <> 1.0 Then
                                    THelper.anim_setAnimSpeed(PlayerPed, gestureDict, gestureName, gestureSpeed * AnimSpeedFactor)
                                End If
                            End If
                        End If

                    Else
                        If IsGestureAnimPlaying Then
                            IsGestureAnimPlaying = False
                            THelper.anim_stopPedAnim(PlayerPed, gestureDict, gestureName, 2.0)
                        End If
                    End If

                    ' Peds are held without a ped animation unless IsAlwaysAnimating is set. Other
                    ' targets get the hold animation, frozen at AnimTimeOffset by setting
                    ' near-zero speed and the phase every tick.
                    If (IsAlwaysAnimating OrElse Not THelper.isPed(TargetEntity)) AndAlso Now.Subtract(AnimStopTime).TotalMilliseconds > 200 Then
                        If RagdollAnimDict <> "" AndAlso ReleaseAnimState = 0 Then
                            If Not THelper.anim_isPlayingPedAnim(PlayerPed, RagdollAnimDict, RagdollAnimName, 1.0#) Then
                                THelper.anim_playPedAnim(PlayerPed, RagdollAnimDict, RagdollAnimName, 8.0, 57, False, 1.0, 0.0#, True)
                                IsPendingAnimPlaying = True
                            Else
                                If AnimTimeOffset <> -1 Then
                                    THelper.anim_setAnimSpeed(PlayerPed, RagdollAnimDict, RagdollAnimName, 0.001)
                                    THelper.anim_setAnimTime(PlayerPed, RagdollAnimDict, RagdollAnimName, AnimTimeOffset)
                                End If
                            End If
                        End If
                    End If

                    ' A target that came loose during the hold is either given up or reattached.
                    ' Reattaching waits while a release animation is running.
                    If Not TargetEntity.IsAttached Then
                        If Not CanRestoreAfterDetach Then
                            AbortRagdoll()
                            Exit Sub
                        End If
                        If ReleaseAnimState = 0 Then
                            NeedsAnimReset = True
                            AttachTarget()
                        End If
                    Else
                        If ShouldRestoreCollision Then
                            THelper.setCollision(TargetEntity, True, True)
                        End If
                    End If

                End If

                ' Keeps the ped and target from colliding on every tick while a target exists. The
                ' release and the delayed launch cleanup undo this.
                THelper.setEntityNoCollisionEntity(TargetEntity, PlayerPed, True)

                ' Runs regardless of RagdollStage, which PushTarget set to -1.
                If IsPushActive Then
                    If PushStage = 1 Then
                        If Not THelper.anim_isPlayingPedAnim(PlayerPed, PushAnimDict, PushAnimName, 1.0#) Then
                            ' The push animation is only started when the ped can take an
                            ' animation task; otherwise it is tried again next tick.
                            If THelper.canTaskPlayAnim(PlayerPed.Handle, 1.0#) Then
                                THelper.anim_playPedAnim(PlayerPed, PushAnimDict, PushAnimName, 8.0, THelper.animFlags.unk2_air, False, 1.0, PushAnimStartTime, True)
                            End If
                        Else
                            PushStage = 2
                        End If
                    ElseIf PushStage = 2 Then

                        THelper.anim_setAnimSpeed(PlayerPed, PushAnimDict, PushAnimName, PushAnimSpeed)
                        ' At PushAnimEndPhase, the target is detached and launched toward the push
                        ' point.
                        If Not THelper.anim_isPlayingPedAnim(PlayerPed, PushAnimDict, PushAnimName, PushAnimEndPhase) Then

                            IsPushActive = False
                            PushStage = 0
                            IsLaunched = True

                            LaunchTime = Now()
                            IsCollisionRestorePending = True

                            If THelper.Exists(TargetEntity) Then
                                TargetEntity.Detach()
                                TargetEntity.Velocity = Vector3.Zero
                                TargetEntity.ResetAlpha()
                                If Not TargetEntity.IsVisible Then
                                    TargetEntity.IsVisible = True
                                End If

                                ' Takes the target entity's position now, so the throw aims at
                                ' where it moved to.
                                If THelper.Exists(PushTargetEntity) Then PushTargetPos = PushTargetEntity.Position

                                LaunchDirection = Vector3.Normalize(PushTargetPos - TargetEntity.GetOffsetInWorldCoords(Vector3.Zero))
                                IsImpulseApplied = True

                                If THelper.isPed(TargetEntity) Then
                                    THelper.playSoundFromEntity(-1, AnimNames.dz, TargetEntity, AnimNames.eb)
                                Else
                                    THelper.playSoundFromEntity(-1, AnimNames.ed, TargetEntity, "")
                                End If

                                ImpactEntity = TargetEntity
                                ' Example: a ped target with start speed 5, multiplier 1 and
                                ' coefficient 1 gives (50 + 5) × 1 × 1 = 55. A vehicle is also
                                ' scaled by its mass coefficient unless IsMassIgnored is set.
                                Dim power As Double = 50
                                If THelper.isPed(TargetEntity) Then
                                    power = (50 + PushStartSpeed) * PedPushMultiplier
                                    THelper.setPedToRagdoll(CType(TargetEntity, Ped), 1000, 1000, 0, True, True, False)
                                Else
                                    power = (50 + PushStartSpeed) * VehiclePushMultiplier
                                    If Not IsMassIgnored Then
                                        power *= THelper.getMassCoef(TargetEntity)
                                    End If
                                End If

                                power *= ForceCoefficient

                                ' The speed cap is raised to at least 200 so the launch velocity
                                ' is not clipped.
                                Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, New InputArgument() {TargetEntity, System.Math.Max(200.0#, power)})
                                LaunchVelocity = LaunchDirection * CSng(power)

                                TargetEntity.Velocity = LaunchVelocity
                                Dim keepSpeed As New THelper.TKeepSpeed(TargetEntity, LaunchVelocity, 500, Bone.SKEL_ROOT, "")

                                ' Starts the five-second impact window that UpdateImpact uses.
                                ImpactTime = Now
                            End If

                        Else
                            'Speed & checkpoint sync for flight
                            ' Between 0.058 and 0.082 of the anim, it slows to 0.35 and a
                            ' ragdolled ped is pulled toward a point behind and right of the
                            ' player. Outside the window the normal speed returns.
                            If System.Math.Abs(THelper.anim_getAnimTime(PlayerPed, PushAnimDict, PushAnimName) - 0.07) < 0.012 Then
                                IsFlightSynced = True

                                THelper.anim_setAnimSpeed(PlayerPed, PushAnimDict, PushAnimName, 0.35)

                                If THelper.isPed(TargetEntity) AndAlso CType(TargetEntity, Ped).IsRagdoll Then
                                    ' Two metres back, two metres right and half a metre down from
                                    ' the ped. Only a ragdolled ped target is pulled toward it.
                                    Dim pullPoint As Vector3 = PlayerPed.GetOffsetInWorldCoords(Vector3.RelativeBack * 2.0! + Vector3.RelativeRight * 2.0! + Vector3.RelativeTop * -0.5!)
                                    TargetEntity.ApplyForce(Vector3.Normalize(pullPoint - PlayerPed.Position) * 10.0!)
                                End If
                                IsFallApplied = True

                            Else
                                THelper.anim_setAnimSpeed(PlayerPed, PushAnimDict, PushAnimName, PushAnimSpeed)

                                If IsFlightSynced Then IsFlightSynced = False

                            End If

                        End If

                    End If

                ElseIf IsLaunched Then
                    THelper.anim_setAnimSpeed(PlayerPed, PushAnimDict, PushAnimName, LaunchAnimSpeed)

                    If THelper.Exists(TargetEntity) Then
                        Dim keepTime As Double = 50

                        If THelper.isPed(TargetEntity) Then
                            keepTime = 100.0#
                        End If
                        If Now.Subtract(LaunchTime).TotalMilliseconds < keepTime Then
                            TargetEntity.IsVisible = True
                            ImpactEntity = TargetEntity
                        Else
                            TargetEntity = Nothing
                            PushTargetPos = Vector3.Zero
                            PushTargetEntity = Nothing
                            IsLaunched = False
                            IsPushActive = False
                        End If
                    Else
                        TargetEntity = Nothing
                        PushTargetPos = Vector3.Zero
                        PushTargetEntity = Nothing
                        IsLaunched = False
                        IsPushActive = False
                    End If

                Else
                    ' Outside a push or flight, a held ped target more than a second past
                    ' LaunchTime is kept in an unending ragdoll.
                    If RagdollStage > 2 AndAlso Now.Subtract(LaunchTime).TotalMilliseconds > 1000 Then
                        If THelper.isPed(TargetEntity) Then
                            THelper.setPedToRagdoll(CType(TargetEntity, Ped), -1, -1, 0, True, True, False)
                        End If
                    End If
                End If

            End If

            ' Collision between ped and thrown entity returns one second after the push began, so
            ' the throw does not clip the thrower.
            If IsCollisionRestorePending AndAlso Now.Subtract(PushStartTime).TotalMilliseconds > 1000 Then
                IsCollisionRestorePending = False
                If THelper.Exists(ImpactEntity) Then
                    THelper.setEntityNoCollisionEntity(ImpactEntity, PlayerPed, False)
                End If
            End If

            ' Ends the push animation early at PushAnimClearPhase, but not before 100 ms. The
            ' ped's velocity is cut to a quarter so it does not drift after the throw.
            If IsPushAnimPending AndAlso Now.Subtract(PushStartTime).TotalMilliseconds > 100 AndAlso
                Not THelper.anim_isPlayingPedAnim(PlayerPed, PushAnimDict, PushAnimName, PushAnimClearPhase) Then
                IsPushAnimPending = False
                PlayerPed.Task.ClearAnimation(PushAnimDict, PushAnimName)
                PlayerPed.Velocity = PlayerPed.Velocity * 0.25!
            End If

        Catch ex As Exception
            RagdollStage = -1
            IsPushActive = False
            IsLaunched = False
            Try
                If THelper.Exists(TargetEntity) Then
                    TargetEntity.Detach()
                    TargetEntity.ResetAlpha()
                End If
            Catch
            End Try
            TargetEntity = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Attaches TargetEntity for the hold. Peds, bikes and objects go to the hidden helper vehicle
    ''' when it exists; peds without one, and cars, go to the ped's Spine3 bone. The offsets depend
    ''' on size, HoldOffset and IsMovingFast.
    ''' </summary>
    Public Sub AttachTarget()
        ' Fallback size used when the model dimensions cannot be read.
        Dim dimensions As Vector3 = New Vector3(0.5!, 0!, 0!)
        Try
            dimensions = TargetEntity.Model.GetDimensions
        Catch
        End Try

        ' Peds first re-hook the helper vehicle with the ped offset. If the helper is not ready,
        ' the attach is skipped for this call.
        If IsPedTarget Then
            If Not CheckVehicleState(False) Then
                Exit Sub
            End If
            AttachVehicleToPed()
        End If

        If (IsPedTarget OrElse IsBikeTarget OrElse IsObjectTarget) AndAlso THelper.Exists(HelperVehicle) Then
            If THelper.isPed(TargetEntity) Then
                ' A ragdolled ped is attached physically by AttachBone. The 10 ms wait lets the
                ' ragdoll start first.
                If Not DontUseRagdoll Then
                    THelper.setPedToRagdoll(CType(TargetEntity, Ped), -1, -1, 0, True, True, False)

                    Script.Wait(10)
                    THelper.attachEntToEntPhysically(TargetEntity, HelperVehicle, THelper.getPedBoneIndex(CType(TargetEntity, Ped), CInt(AttachBone)), 0, Vector3.Zero, Vector3.Zero, Vector3.Zero, False, 0.0#, False, False, False, 0)
                Else
                    ' Without ragdoll, the ped is rigidly pinned to the right-hand IK bone,
                    ' rotated 90 and 170 degrees, and plays a long pain sound.
                    THelper.attachEntToEnt(TargetEntity, PlayerPed, 0, PlayerPed.GetBoneIndex(Bone.IK_R_Hand), PedAttachOffset, New Vector3(90.0!, 0.0!, 170.0!), False, False, False, True, True)
                    THelper.playPainSound(CType(TargetEntity, Ped), THelper.TPainType.pain_long)
                End If

            Else
                Dim attachOffset As Vector3 = Vector3.Zero

                If THelper.isVehicle(TargetEntity) Then
                    ' Bikes hang from the bone named AttachBoneName, lowered 0.2 and tilted 45
                    ' degrees. Objects attach physically at their origin.
                    attachOffset = TargetEntity.GetOffsetFromWorldCoords(THelper.getEntityBoneCoord(TargetEntity, THelper.getEntityBoneIndexByName(TargetEntity, AttachBoneName)))
                    THelper.attachEntToEnt(TargetEntity, HelperVehicle, 0, 0, attachOffset + New Vector3(0!, 0!, -0.2!), New Vector3(45.0!, 0!, 0!), False, False, False, False, True)
                Else
                    THelper.attachEntToEntPhysically(TargetEntity, HelperVehicle, 0, 0, attachOffset, Vector3.Zero, Vector3.Zero, False, 0.0#, False, False, False, 0)
                End If
            End If
        Else
            If THelper.isPed(TargetEntity) Then

                ' The offset along the spine bone is half the ped's height plus the lift. A
                ' 2-unit-tall ped gives 1.0.
                THelper.attachEntToEnt(TargetEntity, PlayerPed, 0, THelper.getPedBoneIndex(PlayerPed, Bone.SKEL_Spine3), New Vector3(CSng(AttachLiftOffset.Z + dimensions.Z * 0.5), 0!, 0!) + HoldOffset, New Vector3(0!, 90.0!, 0!), False, False, False, False, True)

            Else
                TargetEntity.Rotation = Vector3.Zero

                Dim heightDiff As Double = 0
                If THelper.isVehicle(TargetEntity) Then
                    ' The gap between the root bone and a named bone raises the car so it sits
                    ' clear of the ped. Example: 0.5 and 1.3 give 0.8, for an offset of 1.75.
                    Dim rootHeight As Single = Native.Function.Call(Of Vector3)(Hash.GET_WORLD_POSITION_OF_ENTITY_BONE, New InputArgument() {TargetEntity, 0}).Z
                    Dim bootHeight As Single = Native.Function.Call(Of Vector3)(Hash.GET_WORLD_POSITION_OF_ENTITY_BONE, New InputArgument() {TargetEntity, Native.Function.Call(Of Integer)(Hash.GET_ENTITY_BONE_INDEX_BY_NAME, New InputArgument() {TargetEntity, AnimNames.ef})}).Z
                    heightDiff = System.Math.Abs(rootHeight - bootHeight)
                End If

                ' The fast hold drops HoldOffset so the car sits straight on the spine line.
                If IsMovingFast Then
                    THelper.attachEntToEnt(TargetEntity, PlayerPed, 0, THelper.getPedBoneIndex(PlayerPed, Bone.SKEL_Spine3), New Vector3(CSng(0.95 + heightDiff), 0!, 0!) + SideAttachOffset, New Vector3(0!, 90.0!, 0!), False, False, False, False, True)
                Else
                    THelper.attachEntToEnt(TargetEntity, PlayerPed, 0, THelper.getPedBoneIndex(PlayerPed, Bone.SKEL_Spine3), New Vector3(CSng(0.95 + heightDiff), 0!, 0!) + HoldOffset + SideAttachOffset, New Vector3(0!, 90.0!, 0!), False, False, False, False, True)
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Starts the recovery animation only if it is not already playing, so calling it every
    ''' approach tick does not restart it.
    ''' </summary>
    Private Sub PlayRecoveryAnim()
        If Not THelper.anim_isPlayingPedAnim(PlayerPed, RecoveryAnimDict, RecoveryAnimName, 1.0#) Then
            THelper.anim_playPedAnim(PlayerPed, RecoveryAnimDict, RecoveryAnimName, 8.0, THelper.animFlags.normal, False, 1.0, 0.0#, True)
            If AnimSpeedFactor <> 1.0 Then
                THelper.anim_setAnimSpeed(PlayerPed, RecoveryAnimDict, RecoveryAnimName, AnimSpeedFactor)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Called on contact, so a recovery animation from the approach does not overlap the cling.
    ''' </summary>
    Private Sub StopRecoveryAnim()
        THelper.anim_stopPedAnim(PlayerPed, RecoveryAnimDict, RecoveryAnimName, 2.0)

    End Sub

#Region "Push"
    ''' <summary>
    ''' While a launched entity flies free at more than 10 m/s, each ped or vehicle within 15 m that
    ''' touches it is damaged and recorded once. The window closes five seconds after ImpactTime.
    ''' </summary>
    Private Sub UpdateImpact()
        If THelper.Exists(ImpactEntity) AndAlso Not ImpactEntity.IsAttached() AndAlso ImpactEntity.Velocity.Length > 10.0! Then
            For Each nearbyPed As Ped In World.GetNearbyPeds(ImpactEntity.Position, 15.0F)
                If THelper.Exists(nearbyPed) AndAlso Not HitEntityHandles.Contains(nearbyPed.Handle) AndAlso
                    nearbyPed.Handle <> PlayerPed.Handle AndAlso Not nearbyPed.IsInVehicle Then

                    ' Peds in vehicles are skipped here; only their vehicle can be hit.
                    Dim pedIsTouching As Boolean = (nearbyPed.IsTouching(ImpactEntity) OrElse ImpactEntity.IsTouching(nearbyPed)) AndAlso Not nearbyPed.IsInVehicle

                    If Not pedIsTouching Then
                        ' A 0.75 capsule around the ped catches near misses that the touch test
                        ' skips. Airborne peds get 1.5.
                        Dim contactRadius As Double = 0.75
                        If THelper.isEntInAir(nearbyPed, 1.5, IntersectOptions.Everything, 0.5) Then
                            'Contact with air
                            contactRadius = 1.5
                        End If

                        Dim contactHit As RaycastResult = World.RaycastCapsule(nearbyPed.Position, nearbyPed.Position, CSng(contactRadius), IntersectOptions.Everything, nearbyPed)
                        If contactHit.DitHitEntity AndAlso THelper.entityIs(contactHit.HitEntity, ImpactEntity) Then pedIsTouching = True
                    End If

                    If pedIsTouching Then

                        ' Recording the handle first stops the same ped being hit again on later
                        ' ticks.
                        HitEntityHandles.Add(nearbyPed.Handle)

                        If nearbyPed.IsAttached Then
                            nearbyPed.Detach()
                        End If

                        ' Base damage is a random value from 10 up to 50, scaled by the ped's
                        ' coefficient and DamageMultiplier.
                        THelper.damagePedAux(nearbyPed, CInt(THelper.TRandom().Next(10, 50) * THelper.targetDamCoef(nearbyPed) * DamageMultiplier), PlayerPed)
                        ' CanRagdoll ends up true, so the ragdoll below also applies to peds that
                        ' had it switched off, as stage 0 does to ped targets.
                        nearbyPed.CanRagdoll = False
                        nearbyPed.CanRagdoll = True

                        THelper.setPedToRagdoll(nearbyPed, 2000, 2000, 0, True, True, False)

                    End If
                End If
            Next

            ' Vehicles count only on a real touch. The damage is applied at the impact point in
            ' the vehicle's own frame.
            For Each nearbyVehicle As Vehicle In World.GetNearbyVehicles(ImpactEntity.Position, 15.0F)
                If THelper.Exists(nearbyVehicle) AndAlso Not HitEntityHandles.Contains(nearbyVehicle.Handle) AndAlso
                    (nearbyVehicle.IsTouching(ImpactEntity) OrElse ImpactEntity.IsTouching(nearbyVehicle)) Then

                    HitEntityHandles.Add(nearbyVehicle.Handle)

                    Dim impactOffset As Vector3 = nearbyVehicle.GetOffsetFromWorldCoords(ImpactEntity.Position)
                    Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, New InputArgument() {nearbyVehicle, impactOffset.X, impactOffset.Y, impactOffset.Z, 1000.0#, 1000.0#, 1})
                End If
            Next

        End If

        ' Closes the window 5 s after ImpactTime, whether or not the entity still flies fast.
        If Now.Subtract(ImpactTime).TotalMilliseconds > 5000 Then
            ImpactEntity = Nothing
            ' A raised damage multiplier lasts only for one throw's window.
            DamageMultiplier = 1.0#
            HitEntityHandles.Clear()
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Removes invisible entities of PropModelName within 5 m of pos. Each entity has its own Try,
    ''' so one failure does not stop the sweep.
    ''' </summary>
    Public Shared Sub DeleteHiddenProps(pos As Vector3)
        Dim propModel As New Model(PropModelName)

        propModel.Request()

        Try
            For Each nearbyEntity As Entity In World.GetNearbyEntities(pos, 5.0F)
                Try
                    If THelper.Exists(nearbyEntity) AndAlso nearbyEntity.Model.Hash = propModel.Hash AndAlso Not nearbyEntity.IsVisible Then
                        nearbyEntity.Delete()
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

#Region "Bike/car"
    ''' <summary>
    ''' Spawns and prepares the helper vehicle across ticks, with HelperVehicleState tracking
    ''' progress. CheckVehicleState reports it ready only once this returns the state to 0 with the
    ''' vehicle existing.
    ''' </summary>
    Private Sub UpdateHelperVehicle()
        If HelperVehicleState > 0 Then
            If HelperVehicleState = 1 Then

                HelperVehicleModel.Request()
                ' Created at a point from getCreationPos and hidden only once it exists, in the
                ' next state.
                HelperVehicle = World.CreateVehicle(HelperVehicleModel, THelper.getCreationPos(15.0#, 15.0#, True))
                HelperVehicleState = 2
                HelperVehicleTime = Now
            ElseIf HelperVehicleState = 2 Then
                'Wait spawn - Then hide
                If THelper.Exists(HelperVehicle) Then
                    HelperVehicleState = 3
                    'Make vehicle invisible to avoid "flash" while mounting
                    HelperVehicle.IsVisible = False
                    HelperVehicle.Alpha = 0
                    AttachVehicleToPed()

                    HelperVehicleTime = Now
                Else
                    ' If the vehicle never appears, the state returns to 0. CheckVehicleState then
                    ' requests a new spawn on the next tick.
                    If Now.Subtract(HelperVehicleTime).TotalMilliseconds > 200 Then
                        HelperVehicleState = 0
                    End If
                End If

            ElseIf HelperVehicleState = 3 Then
                If Now.Subtract(HelperVehicleTime).TotalMilliseconds > 10 Then
                    HelperVehicleState = 0
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' True only when the helper vehicle exists and no spawn step is pending. Otherwise, a missing
    ''' vehicle with an idle state starts a spawn. With bJustReAttach, the ready vehicle is hidden
    ''' again and re-hooked to the hand.
    ''' </summary>
    Public Function CheckVehicleState(bJustReAttach As Boolean) As Boolean

        If Not THelper.Exists(HelperVehicle) Then
            If HelperVehicleState = 0 Then
                HelperVehicleState = 1
            End If
        Else
            If HelperVehicleState = 0 Then

                If bJustReAttach Then
                    HelperVehicle.IsVisible = False
                    HelperVehicle.Alpha = 0
                    If THelper.Exists(TargetEntity) Then TargetEntity.IsVisible = True

                    AttachVehicleToPed()

                End If

                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Hooks the helper vehicle to the ped's right hand at (0.09, 0, 0.17), plus PedAttachOffset
    ''' for ped targets or VehicleAttachOffset for all other targets.
    ''' </summary>
    Public Sub AttachVehicleToPed()

        If THelper.Exists(HelperVehicle) Then

            If THelper.isPed(TargetEntity) Then
                HelperVehicle.AttachTo(PlayerPed, THelper.getPedBoneIndex(PlayerPed, Bone.SKEL_R_Hand), New Vector3(0.09!, 0!, 0.17!) + PedAttachOffset, Vector3.Zero)
            Else
                HelperVehicle.AttachTo(PlayerPed, THelper.getPedBoneIndex(PlayerPed, Bone.SKEL_R_Hand), New Vector3(0.09!, 0!, 0.17!) + VehicleAttachOffset, Vector3.Zero)
            End If

        End If

    End Sub

#End Region

End Class
