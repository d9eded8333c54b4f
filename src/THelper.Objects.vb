Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Module THelper

    ''' <summary>
    ''' Keeps an entity at a velocity for duration ms (each tick, through helpersTick), so the game
    ''' does not slow a thrown or launched entity at once.
    ''' </summary>
    Public Class TKeepSpeed
        Private ReadOnly ent As Entity
        Private ReadOnly velocity As Vector3
        Private ReadOnly endTime As Date

        Public Sub New(ByVal ent As Entity, ByVal velocity As Vector3, ByVal duration As Integer, ByVal bone As Bone, ByVal name As String)
            Me.ent = ent
            Me.velocity = velocity
            endTime = Now.AddMilliseconds(duration)
            helperTicks.Add(AddressOf keepTick)
        End Sub

        Private Function keepTick() As Boolean
            If Now > endTime OrElse Not Exists(ent) OrElse ent.IsAttached() Then Return False
            ent.Velocity = velocity
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Follows a thrown entity until it hits something (or stops, or 10 s pass). At the hit it
    ''' stops, and it and a ped it hits are hurt by the speed, on behalf of the thrower; a hit ped
    ''' is knocked over, a hit vehicle dented.
    ''' </summary>
    Public Class TWatchThrowEnt
        Private ReadOnly ent As Entity
        Private ReadOnly thrower As Ped
        Private ReadOnly startTime As Date = Now

        Public Sub New(ByVal ent As Entity, ByVal thrower As Ped)
            Me.ent = ent
            Me.thrower = thrower
            helperTicks.Add(AddressOf watchTick)
        End Sub

        Private Function watchTick() As Boolean
            If Not Exists(ent) OrElse ent.IsAttached() OrElse Now.Subtract(startTime).TotalSeconds > 10 Then Return False
            Dim velocity As Vector3 = ent.Velocity
            Dim speed As Double = velocity.Length()
            If speed < 1 Then Return False
            ' Looks a tenth of a second ahead.
            Dim ray As RaycastResult = World.RaycastCapsule(ent.Position, ent.Position + velocity * 0.1F, 0.3F, IntersectOptions.Everything, ent)
            If Not ray.DitHitAnything OrElse entityIs(ray.HitEntity, thrower) Then Return True
            Dim damage As Integer = CInt(speed * 0.5)
            If isPed(ray.HitEntity) Then
                setPedToRagdoll(ray.HitEntity, 2000, 2000, 0, True, True, False)
                ray.HitEntity.Velocity = velocity * 0.5F
                damagePedAux(ray.HitEntity, damage, thrower)
            ElseIf isVehicle(ray.HitEntity) Then
                damageVehicleVisual(ray.HitEntity, ray.HitCoords, speed * 2, speed * 2, 0, 1, 0)
            End If
            ent.Velocity = Vector3.Zero
            If isPed(ent) Then damagePedAux(ent, damage, thrower)
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Derails the trains near the player that the player has damaged (checked twice a second).
    ''' </summary>
    Public Class TDerailTrain
        Private lastCheck As Date

        Public Sub New()
            helperTicks.Add(AddressOf derailTick)
        End Sub

        Private Function derailTick() As Boolean
            If Now.Subtract(lastCheck).TotalMilliseconds < 500 Then Return True
            lastCheck = Now
            Dim player As Ped = Game.Player.Character
            For Each veh In World.GetNearbyVehicles(player.Position, 100)
                If [Function].Call(Of Boolean)(Hash.IS_THIS_MODEL_A_TRAIN, veh.Model.Hash) AndAlso hasEntityBeenDamagedByEnt(veh, player, 1) Then
                    [Function].Call(Hash.SET_RENDER_TRAIN_AS_DERAILED, veh, True)
                End If
            Next
            Return True
        End Function
    End Class

    Public Class TPowers
    End Class

    Public Class TXYHelper
    End Class

End Module
