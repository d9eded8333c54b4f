Imports GTA
Imports GTA.Math

Partial Public Class AnimationScript
    Inherits Script

    Partial Private Class PedController

        ''' <summary>
        ''' pIsPlayer marks the player's own controller: it skips the stuck checks and its
        ''' RagdollController follows the current player character.
        ''' </summary>
        Public Sub New(pPed As GTA.Ped, pIsPlayer As Boolean)
            Ped = pPed
            IgnoreStuckCheck = pIsPlayer
            Controller = New RagdollController(pPed, pIsPlayer)

            ' Weight, MaxX and MinX apply to the player, Rank, MaxY and MinY to AI peds.
            Config = New AreaRecord
            Config.Weight = 200
            Config.MaxX = 1.0
            Config.MinX = 1.0
            Config.Rank = 200
            Config.MaxY = 1.0
            Config.MinY = 1.0

            PoseTimer = _menuConfig
            SprintTimer = _menuConfig

            TrackedEntities = New List(Of Entity)
            BoneEffects = New List(Of BoneEffect)
            BoneList = New List(Of Bone)
            ImpactRecords = New List(Of DebrisSpawn)
            NearbyEntities = New List(Of Entity)
            ThreatList = New List(Of Entity)
            ActiveRopes = New List(Of Rope)
            CaptureRopes = New List(Of Rope)
            GrabRecords = New List(Of GrabRecord)
            CaptureRecords = New List(Of CaptureRecord)
            AnimQueue = New List(Of String)
            SoundQueue = New List(Of String)

            FallDamageScale = 1.0
            CurrentIdlePose = TIdlePose.stand
            CurrentSprint = TSprintLevel.run
            StepCount = -1
            AbortDistance = 1
            SpeedMultiplier = 15
            ' No chase has run yet: the first TryMoveTowardTarget opens its 2000 ms window.
            IsResetRequested = True

            IdleAnimName = "suit@run"
            IdleAnimDict = "run"
            WalkAnimName = AnimNames.SprintStopDict
            WalkAnimDict = AnimNames.SprintStopAnim
            VehicleAnimName = "suit@chase"
            VehicleDict = "run"

            MaxTravelSpeed = 50
            MinTravelSpeed = -10
            MaxSideSpeed = 20
            MaxLiftSpeed = 20
        End Sub

        ''' <summary>
        ''' Advances a running action (ActionCode) through its drop levels; action 201 lands, the
        ''' others run the plain sequence.
        ''' </summary>
        Private Sub UpdateTasks()
            If ActionCode = 0 OrElse DropLevel = 0 Then Exit Sub
            If ActionCode = 201 Then
                UpdateLanding()
            Else
                RunSequenceStep()
            End If
        End Sub

        ''' <summary>
        ''' Advances the rope pull started by TryGrab: AttachMode 1 (a target below) falls onto it,
        ''' 2 holds the ropes and is pulled.
        ''' </summary>
        Private Sub UpdatePullAnim()
            If AnimationMode = 0 Then Exit Sub
            If AttachMode = 1 Then
                RunFallPhase()
            Else
                RunHoldPhase()
            End If
        End Sub

        Private Sub UpdateAttackVariant2()
            UpdateLungeAttack()
        End Sub

        Private Sub UpdateAttackVariant3()
            UpdateLungeAttack()
        End Sub

        Partial Private Class GrabRecord
            Public Sub New(pOrigin As Vector3, pShooter As GTA.Ped, pDirection As Vector3, pTarget As Entity)
                Origin = pOrigin
                Position = pOrigin
                Shooter = pShooter
                Direction = pDirection
                Target = pTarget
                Damage = 25
                IsFiring = True
            End Sub
        End Class

        Partial Private Class BoneEffect
            ''' <summary>
            ''' Three markers burst from the bone around one random direction.
            ''' </summary>
            Public Sub New(pBone As GTA.Bone, pPed As GTA.Ped)
                Bone = pBone
                _ped = pPed
                _scale = 1.0
                _startTime = Now
                direction = RandomUnit()
                trails = New List(Of TrailMarker)
                For i As Integer = 1 To 3
                    trails.Add(New TrailMarker(Me, RandomUnit() * 0.3F, 0.5 + AnimationScript.randomGenerator.NextDouble() * 0.5))
                Next
            End Sub

            Private Shared Function RandomUnit() As Vector3
                Dim r As Random = AnimationScript.randomGenerator
                Return Vector3.Normalize(New Vector3(CSng(r.NextDouble() - 0.5), CSng(r.NextDouble() - 0.5), CSng(r.NextDouble() - 0.5)))
            End Function

            Partial Private Class TrailMarker
                Public Sub New(pOwner As BoneEffect, pOffset As Vector3, pLength As Double)
                    _owner = pOwner
                    _offset = pOffset
                    _length = pLength
                    phase = 1
                End Sub
            End Class
        End Class

        Partial Private Class DebrisSpawn
            ''' <summary>
            ''' The spike grows 2.2 (two pulses) from pPosition, leaning away from the owner's
            ''' AlertPosition, and stays out for durationMs.
            ''' </summary>
            Public Sub New(pPosition As Vector3, pOwner As PedController)
                owner = pOwner
                position = pPosition
                direction = Vector3.Normalize(Vector3.WorldUp * 3.0F + pPosition - pOwner.AlertPosition)
                rightDirection = Vector3.Normalize(direction + Vector3.RelativeRight * 0.3F)
                targetPosition = pPosition + direction * 2.2F
                markerSize = New Vector3(0.15F, 0.15F, 1.0F)
                shade = AnimationScript.randomGenerator.Next(20, 60)
                durationMs = 1000
                isSweeping = True
                _intensity = 1.0
                hitTargets = New List(Of AttachedPedRagdoll)
                waveStartTime = Now
                _lastEffectTime = Now
            End Sub

            Partial Private Class AttachedPedRagdoll
                Public Sub New(pPed As GTA.Ped, pOwner As DebrisSpawn)
                    TargetPed = pPed
                    Owner = pOwner
                    State = 1
                    IsActive = True
                    ForceScale = 1.0
                End Sub
            End Class
        End Class

    End Class

    Partial Private Class ActionItem
        Public Sub New(pController As PedController)
            Controller = pController
            AllyPeds = New List(Of Ped)
            AttackOptions = New List(Of AIAttacks)
            Reach = 6
        End Sub
    End Class

End Class
