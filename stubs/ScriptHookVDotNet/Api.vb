' Stand-in of the game and its script host (ScriptHookVDotNet v2 API shapes): the API types the mod uses.
' Every member acts on the plain world kept by ScriptHost.Host (World.vb); nothing here is the real game.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA.Math
Imports ScriptHost

Namespace GTA.Math
    Public Structure Vector3
        Public X, Y, Z As Single
        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property Zero As Vector3 = New Vector3(0, 0, 0)
        Public Shared ReadOnly Property WorldUp As Vector3 = New Vector3(0, 0, 1)
        Public Shared ReadOnly Property WorldDown As Vector3 = New Vector3(0, 0, -1)
        Public Shared ReadOnly Property WorldNorth As Vector3 = New Vector3(0, 1, 0)
        Public Shared ReadOnly Property WorldEast As Vector3 = New Vector3(1, 0, 0)
        Public Shared ReadOnly Property RelativeRight As Vector3 = New Vector3(1, 0, 0)
        Public Shared ReadOnly Property RelativeLeft As Vector3 = New Vector3(-1, 0, 0)
        Public Shared ReadOnly Property RelativeFront As Vector3 = New Vector3(0, 1, 0)
        Public Shared ReadOnly Property RelativeBack As Vector3 = New Vector3(0, -1, 0)
        Public Shared ReadOnly Property RelativeTop As Vector3 = New Vector3(0, 0, 1)
        Public Shared ReadOnly Property RelativeBottom As Vector3 = New Vector3(0, 0, -1)
        Public Function Length() As Single
            Return CSng(System.Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function
        Public Function DistanceTo(position As Vector3) As Single
            Return (position - Me).Length()
        End Function
        Public Function DistanceTo2D(position As Vector3) As Single
            Return New Vector3(position.X - X, position.Y - Y, 0).Length()
        End Function
        Public Function Around(distance As Single) As Vector3
            Dim a = Host.Rnd.NextDouble() * 2 * System.Math.PI
            Return Me + New Vector3(CSng(System.Math.Cos(a)), CSng(System.Math.Sin(a)), 0) * distance
        End Function
        Public Shared Function Normalize(vector As Vector3) As Vector3
            Dim l = vector.Length()
            Return If(l = 0, Zero, vector * (1 / l))
        End Function
        Public Shared Function Dot(a As Vector3, b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function
        Public Shared Function Cross(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function
        Public Shared Operator +(left As Vector3, right As Vector3) As Vector3
            Return New Vector3(left.X + right.X, left.Y + right.Y, left.Z + right.Z)
        End Operator
        Public Shared Operator -(left As Vector3, right As Vector3) As Vector3
            Return New Vector3(left.X - right.X, left.Y - right.Y, left.Z - right.Z)
        End Operator
        Public Shared Operator -(value As Vector3) As Vector3
            Return New Vector3(-value.X, -value.Y, -value.Z)
        End Operator
        Public Shared Operator *(value As Vector3, scale As Single) As Vector3
            Return New Vector3(value.X * scale, value.Y * scale, value.Z * scale)
        End Operator
        Public Shared Operator *(scale As Single, value As Vector3) As Vector3
            Return value * scale
        End Operator
        Public Shared Operator /(value As Vector3, scale As Single) As Vector3
            Return value * (1 / scale)
        End Operator
        Public Shared Operator =(left As Vector3, right As Vector3) As Boolean
            Return left.X = right.X AndAlso left.Y = right.Y AndAlso left.Z = right.Z
        End Operator
        Public Shared Operator <>(left As Vector3, right As Vector3) As Boolean
            Return Not left = right
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.00} {1:0.00} {2:0.00}", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector2
        Public X, Y As Single
        Public Sub New(x As Single, y As Single)
            Me.X = x : Me.Y = y
        End Sub
    End Structure
End Namespace

Namespace GTA.Native
    Public Class InputArgument
        Friend Value As Object
        Public Sub New(value As Object)
            Me.Value = value
        End Sub
        Public Shared Widening Operator CType(value As Boolean) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Byte) As InputArgument
            Return New InputArgument(CInt(value))
        End Operator
        Public Shared Widening Operator CType(value As Integer) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Single) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Double) As InputArgument
            Return New InputArgument(CSng(value))
        End Operator
        Public Shared Widening Operator CType(value As String) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Entity) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Ped) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Vehicle) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Prop) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Player) As InputArgument
            Return New InputArgument(value)
        End Operator
    End Class

    Public Class OutputArgument
        Inherits InputArgument
        Friend Result As Object
        Public Sub New()
            MyBase.New(Nothing)
        End Sub
        Public Function GetResult(Of T)() As T
            Return [Function].Convert(Of T)(Result)
        End Function
    End Class

    Public NotInheritable Class [Function]
        Public Shared Sub [Call](hash As Hash, ParamArray arguments As InputArgument())
            Host.W.CallNative(hash, arguments)
        End Sub
        Public Shared Function [Call](Of T)(hash As Hash, ParamArray arguments As InputArgument()) As T
            Return Convert(Of T)(Host.W.CallNative(hash, arguments))
        End Function
        Friend Shared Function Convert(Of T)(r As Object) As T
            If r Is Nothing Then Return Nothing
            If TypeOf r Is T Then Return DirectCast(r, T)
            If GetType(T) Is GetType(InputArgument) Then Return DirectCast(CObj(New InputArgument(r)), T)
            If GetType(T).IsEnum Then Return DirectCast([Enum].ToObject(GetType(T), r), T)
            Return DirectCast(System.Convert.ChangeType(r, GetType(T)), T)
        End Function
    End Class
End Namespace

Namespace GTA
    Public Class Script
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event KeyUp As KeyEventHandler
        Public Event Aborted As EventHandler
        Public Property Interval As Integer
        Friend LastTick As DateTime
        Public Shared Sub Wait(ms As Integer)
            Host.W.WaitFor(ms)
        End Sub
        Friend Sub Raise(kind As String, Optional e As KeyEventArgs = Nothing)
            Select Case kind
                Case "tick" : RaiseEvent Tick(Me, EventArgs.Empty)
                Case "keydown" : RaiseEvent KeyDown(Me, e)
                Case "keyup" : RaiseEvent KeyUp(Me, e)
                Case "aborted" : RaiseEvent Aborted(Me, EventArgs.Empty)
            End Select
        End Sub
    End Class

    Public Class Entity
        Public ReadOnly Property Handle As Integer
        Public Sub New(handle As Integer)
            Me.Handle = handle
        End Sub
        ' The entity's state in the world (a detached blank when it no longer exists).
        Friend ReadOnly Property S As EntityState
            Get
                Return If(Host.W.Ent(Handle), New EntityState With {.Health = 0, .Visible = False})
            End Get
        End Property
        Public Function Exists() As Boolean
            Return Host.W.Ent(Handle) IsNot Nothing
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Entity AndAlso DirectCast(obj, Entity).Handle = Handle
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Handle
        End Function
        Public Property Position As Vector3
            Get
                Return S.Position
            End Get
            Set(value As Vector3)
                S.Position = value
            End Set
        End Property
        Public Property Rotation As Vector3
            Get
                Return S.Rotation
            End Get
            Set(value As Vector3)
                S.Rotation = value
            End Set
        End Property
        Public Property Heading As Single
            Get
                Return S.Rotation.Z
            End Get
            Set(value As Single)
                S.Rotation = New Vector3(S.Rotation.X, S.Rotation.Y, value)
            End Set
        End Property
        Public ReadOnly Property ForwardVector As Vector3
            Get
                Return Host.Rotate(Vector3.RelativeFront, S.Rotation)
            End Get
        End Property
        Public Property Velocity As Vector3
            Get
                Return S.Velocity
            End Get
            Set(value As Vector3)
                S.Velocity = value : S.Driven = True
            End Set
        End Property
        Public WriteOnly Property MaxSpeed As Single
            Set(value As Single)
                S.MaxSpeed = value
            End Set
        End Property
        Public Property Health As Integer
            Get
                Return S.Health
            End Get
            Set(value As Integer)
                S.Health = value
            End Set
        End Property
        Public Property MaxHealth As Integer
            Get
                Return S.MaxHealth
            End Get
            Set(value As Integer)
                S.MaxHealth = value
            End Set
        End Property
        Public ReadOnly Property IsAlive As Boolean
            Get
                Return S.Health > 0
            End Get
        End Property
        Public ReadOnly Property IsDead As Boolean
            Get
                Return Exists() AndAlso S.Health <= 0
            End Get
        End Property
        Public ReadOnly Property Model As Model
            Get
                Return New Model(S.Model)
            End Get
        End Property
        Public Property IsVisible As Boolean
            Get
                Return S.Visible
            End Get
            Set(value As Boolean)
                S.Visible = value
            End Set
        End Property
        Public Property Alpha As Integer
            Get
                Return S.Alpha
            End Get
            Set(value As Integer)
                S.Alpha = value
            End Set
        End Property
        Public Sub ResetAlpha()
            S.Alpha = 255
        End Sub
        Public Property FreezePosition As Boolean
            Get
                Return S.Frozen
            End Get
            Set(value As Boolean)
                S.Frozen = value
            End Set
        End Property
        Public ReadOnly Property IsInAir As Boolean
            Get
                Return S.AttachedTo = 0 AndAlso S.Vehicle = 0 AndAlso Host.W.HeightAboveGround(S) > 0.2
            End Get
        End Property
        Public ReadOnly Property IsInWater As Boolean
            Get
                ' Always False in this stub, unlike the game, where it reports whether the entity
                ' is in water.
                Return False
            End Get
        End Property
        Public ReadOnly Property IsOnFire As Boolean
            Get
                ' Always False in this stub, unlike the game, where it reports whether the entity
                ' is burning.
                Return False
            End Get
        End Property
        Public Function IsTouching(entity As Entity) As Boolean
            ' Counts any two existing entities closer than 1.2 units as touching, unlike the game,
            ' which tests actual contact between them.
            Return entity IsNot Nothing AndAlso entity.Exists() AndAlso Exists() AndAlso Position.DistanceTo(entity.Position) < 1.2
        End Function
        Public Sub ApplyForce(direction As Vector3)
            S.Velocity += direction : S.Driven = True
        End Sub
        ''' <summary>
        ''' The rotation argument is ignored here, so only the velocity changes, unlike the game,
        ''' which also applies the force at that rotational offset.
        ''' </summary>
        Public Sub ApplyForce(direction As Vector3, rotation As Vector3)
            S.Velocity += direction : S.Driven = True
        End Sub
        Public Sub AttachTo(entity As Entity, boneIndex As Integer)
            AttachTo(entity, boneIndex, Vector3.Zero, Vector3.Zero)
        End Sub
        Public Sub AttachTo(entity As Entity, boneIndex As Integer, position As Vector3, rotation As Vector3)
            Host.W.Attach(S, entity.Handle, boneIndex, position, rotation)
        End Sub
        Public Sub Detach()
            S.AttachedTo = 0
        End Sub
        Public Function IsAttached() As Boolean
            Return Host.W.Ent(S.AttachedTo) IsNot Nothing
        End Function
        Public Function IsAttachedTo(entity As Entity) As Boolean
            Return entity IsNot Nothing AndAlso IsAttached() AndAlso S.AttachedTo = entity.Handle
        End Function
        Public Function GetOffsetInWorldCoords(offset As Vector3) As Vector3
            Return Host.ToWorld(S, offset)
        End Function
        Public Function GetOffsetFromWorldCoords(worldCoords As Vector3) As Vector3
            Return Host.ToLocal(S, worldCoords)
        End Function
        Public Function GetBoneCoord(boneName As String) As Vector3
            Return Host.BonePos(S, Host.BoneByName(boneName), Vector3.Zero)
        End Function
        Public Sub Delete()
            Host.W.Remove(Handle)
        End Sub
    End Class

    Public Class Ped
        Inherits Entity
        Public Sub New(handle As Integer)
            MyBase.New(handle)
        End Sub
        Public ReadOnly Property Task As New Tasks(Me)
        Public ReadOnly Property Weapons As New WeaponCollection(Me)
        Public Property CanRagdoll As Boolean
            Get
                Return S.CanRagdoll
            End Get
            Set(value As Boolean)
                S.CanRagdoll = value
            End Set
        End Property
        Public ReadOnly Property IsRagdoll As Boolean
            Get
                Return S.RagdollUntil > Now
            End Get
        End Property
        ''' <summary>
        ''' These setters and the two subs below have empty bodies in this stub, unlike the game,
        ''' which sets the ped's behaviour flags, clears blood and removes the helmet.
        ''' </summary>
        Public WriteOnly Property AlwaysKeepTask As Boolean
            Set(value As Boolean)
            End Set
        End Property
        Public WriteOnly Property BlockPermanentEvents As Boolean
            Set(value As Boolean)
            End Set
        End Property
        Public WriteOnly Property CanSufferCriticalHits As Boolean
            Set(value As Boolean)
            End Set
        End Property
        Public WriteOnly Property CanWrithe As Boolean
            Set(value As Boolean)
            End Set
        End Property
        Public Sub ClearBloodDamage()
        End Sub
        Public Sub RemoveHelmet(instantly As Boolean)
        End Sub
        Public Sub Kill()
            S.Health = 0
        End Sub
        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                Dim v = Host.W.Ent(S.Vehicle)
                Return If(v Is Nothing, Nothing, New Vehicle(v.Handle))
            End Get
        End Property
        Public Function IsInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function
        Public Overloads Function GetBoneCoord(boneID As Bone) As Vector3
            Return Host.BonePos(S, boneID, Vector3.Zero)
        End Function
        Public Overloads Function GetBoneCoord(boneID As Bone, offset As Vector3) As Vector3
            Return Host.BonePos(S, boneID, offset)
        End Function
        Public Function GetBoneIndex(boneID As Bone) As Integer
            ' Returns the bone id itself, unlike the game, which looks up a separate skeleton
            ' index for that id, so code that mixes ids and indexes behaves differently here.
            Return boneID
        End Function
        Public ReadOnly Property IsPlayer As Boolean
            Get
                Return Handle = Host.PlayerHandle
            End Get
        End Property
        Public ReadOnly Property IsHuman As Boolean
            Get
                ' Any existing ped counts as human in this stub, unlike the game, which returns
                ' False for animals.
                Return Exists()
            End Get
        End Property
        Public ReadOnly Property IsFalling As Boolean
            Get
                Return IsInAir AndAlso S.Falling AndAlso S.Velocity.Z < -1
            End Get
        End Property
        ' The stand-in world has no climbing, vaulting, getting up, entering vehicles or melee.
        Public ReadOnly Property IsClimbing As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsVaulting As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsGettingUp As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsGettingIntoAVehicle As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsInMeleeCombat As Boolean
            Get
                Return False
            End Get
        End Property
        Public Function IsInCombatAgainst(target As Ped) As Boolean
            Return False
        End Function
    End Class

    Public Class Vehicle
        Inherits Entity
        Public Sub New(handle As Integer)
            MyBase.New(handle)
        End Sub
        Public Function GetPedOnSeat(seat As VehicleSeat) As Ped
            Dim p = Host.W.Entities.Find(Function(e) e.Vehicle = Handle AndAlso e.Seat = seat)
            Return If(p Is Nothing, Nothing, New Ped(p.Handle))
        End Function
        Public Sub Explode()
            S.Health = 0
        End Sub
        Public Sub BreakDoor(door As VehicleDoor)
            S.Broken.Add("door " & door)
        End Sub
        Public Sub SmashWindow(window As VehicleWindow)
            S.Broken.Add("window " & window)
        End Sub
    End Class

    Public Class Prop
        Inherits Entity
        Public Sub New(handle As Integer)
            MyBase.New(handle)
        End Sub
    End Class

    Public Class Tasks
        Private ReadOnly ped As Ped
        Friend Sub New(ped As Ped)
            Me.ped = ped
        End Sub
        Public Sub ClearAllImmediately()
            ped.S.Anims.Clear()
            ped.S.RunTarget = Nothing
        End Sub
        Public Sub ClearAnimation(animSet As String, animName As String)
            ped.S.Anims.Remove(EntityState.Key(animSet, animName))
        End Sub
        Public Sub LookAt(position As Vector3)
            ped.S.LookAt = position
        End Sub
        Public Sub RunTo(position As Vector3)
            ped.S.RunTarget = position
        End Sub
        Public Sub TurnTo(position As Vector3)
            ped.Heading = Host.DirectionHeading(position - ped.Position)
        End Sub
        Public Sub WarpOutOfVehicle(vehicle As Vehicle)
            Host.W.LeaveVehicle(ped.S)
        End Sub
    End Class

    Public Class Player
        Public ReadOnly Property Handle As Integer = 0
        Private ReadOnly ped As New Ped(Host.PlayerHandle)
        Public ReadOnly Property Character As Ped
            Get
                Return ped
            End Get
        End Property
        Public Property WantedLevel As Integer
            Get
                Return Host.W.WantedLevel
            End Get
            Set(value As Integer)
                Host.W.WantedLevel = value
            End Set
        End Property
    End Class

    Public Class WeaponCollection
        Private ReadOnly ped As Ped
        Friend Sub New(ped As Ped)
            Me.ped = ped
        End Sub
        Public ReadOnly Property Current As Weapon
            Get
                Return New Weapon With {.Hash = ped.S.Weapon}
            End Get
        End Property
        Public Function [Select](weaponHash As WeaponHash) As Boolean
            ped.S.Weapon = weaponHash
            Return True
        End Function
    End Class

    Public Class Weapon
        Public Property Hash As WeaponHash
    End Class

    Public Structure Model
        Public ReadOnly Property Hash As Integer
        Public Sub New(hash As Integer)
            Me.Hash = hash
        End Sub
        Public Sub New(name As String)
            Me.Hash = Host.Joaat(name)
        End Sub
        ''' <summary>
        ''' Request does nothing and IsLoaded is fixed at True, unlike the game, where a model
        ''' streams in after a request and IsLoaded stays False until it has loaded.
        ''' </summary>
        Public Sub Request()
        End Sub
        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Hash <> 0
            End Get
        End Property
        ' The stand-in knows no vehicle classes: every model is an ordinary car.
        Public ReadOnly Property IsBicycle As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsBike As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsBoat As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsHelicopter As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsPlane As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsQuadbike As Boolean
            Get
                Return False
            End Get
        End Property
        Public Function GetDimensions() As Vector3
            Dim d As Vector3
            Return If(Host.ModelSizes.TryGetValue(Hash, d), d, New Vector3(1, 1, 1))
        End Function
    End Structure

    Public Class RaycastResult
        Public Property DitHitAnything As Boolean
        Public Property HitCoords As Vector3
        Public Property SurfaceNormal As Vector3
        Public Property HitEntity As Entity
        Public ReadOnly Property DitHitEntity As Boolean
            Get
                Return HitEntity IsNot Nothing
            End Get
        End Property
    End Class

    Public Class Rope
        Public ReadOnly Property Handle As Integer
        Public Sub New(handle As Integer)
            Me.Handle = handle
        End Sub
        Public Sub Delete()
            Host.W.Ropes.Remove(Handle)
        End Sub
        Public Sub DetachEntity(entity As Entity)
            If Host.W.Ropes.ContainsKey(Handle) Then Host.W.Ropes(Handle).Remove(entity.Handle)
        End Sub
    End Class

    Public Class Blip
        Public ReadOnly Property Handle As Integer
        Public Sub New(handle As Integer)
            Me.Handle = handle
        End Sub
        ''' <summary>
        ''' Empty body: the blip is not removed here, unlike the game, which deletes it from the
        ''' map.
        ''' </summary>
        Public Sub Remove()
        End Sub
    End Class

    Public Class Notification
        Friend Item As ScreenItem
        Public Sub Hide()
            Item.Until = Now
        End Sub
    End Class

    Public NotInheritable Class UI
        Public Shared Sub ShowSubtitle(message As String)
            ShowSubtitle(message, 2500)
        End Sub
        Public Shared Sub ShowSubtitle(message As String, duration As Integer)
            Host.W.Subtitle = New ScreenItem With {.Text = "subtitle: " & message, .Until = Now.AddMilliseconds(duration)}
        End Sub
        Public Shared Function Notify(message As String) As Notification
            Dim n As New Notification With {.Item = New ScreenItem With {.Text = "notify: " & message, .Until = Now.AddSeconds(5)}}
            Host.W.Notes.Add(n.Item)
            Return n
        End Function
        Public Shared Function Notify(message As String, blinking As Boolean) As Notification
            ' The blinking flag is ignored and an ordinary notification is shown.
            Return Notify(message)
        End Function
    End Class

    Public NotInheritable Class Game
        Public Shared ReadOnly Property Player As New Player
        Public Shared Function IsKeyPressed(key As Keys) As Boolean
            Return Host.W.HeldKeys.Contains(key)
        End Function
        Public Shared ReadOnly Property GameTime As Integer
            Get
                Return CInt((Now - Host.W.Started).TotalMilliseconds)
            End Get
        End Property
        Public Shared Sub FadeScreenIn(time As Integer)
            ' The fade time is ignored here: the screen state flips at once, unlike the game,
            ' which fades over that many milliseconds.
            Host.W.FadedOut = False
        End Sub
        Public Shared Sub FadeScreenOut(time As Integer)
            Host.W.FadedOut = True
        End Sub
        Public Shared Function GetUserInput(startText As String, maxLength As Integer) As String
            ' No keyboard is shown and startText is ignored: the answer comes from
            ' Host.W.TypedAnswer(). A maxLength of zero or less leaves the answer uncut.
            Dim s = Host.W.TypedAnswer()
            Return If(s.Length > maxLength AndAlso maxLength > 0, s.Substring(0, maxLength), s)
        End Function
    End Class

    Public NotInheritable Class World
        Public Shared Function CreatePed(model As Model, position As Vector3, Optional heading As Single = 0) As Ped
            Return DirectCast(Host.W.Wrap(Host.W.Create("ped", model.Hash, position, heading)), Ped)
        End Function
        Public Shared Function CreateVehicle(model As Model, position As Vector3, Optional heading As Single = 0) As Vehicle
            Return DirectCast(Host.W.Wrap(Host.W.Create("vehicle", model.Hash, position, heading)), Vehicle)
        End Function
        Public Shared Function CreateProp(model As Model, position As Vector3, dynamic As Boolean, placeOnGround As Boolean) As Prop
            If placeOnGround Then position.Z = Host.W.GroundZ(position)
            Return DirectCast(Host.W.Wrap(Host.W.Create("prop", model.Hash, position, 0)), Prop)
        End Function
        Public Shared Function AddRope(type As RopeType, position As Vector3, rotation As Vector3, length As Single, minLength As Single, breakable As Boolean) As Rope
            ' Every argument is ignored here: the rope has no type, position or length, unlike the
            ' game, which creates the rope from them.
            Return New Rope(Host.W.AddRope())
        End Function
        Public Shared Sub DrawMarker(type As MarkerType, pos As Vector3, dir As Vector3, rot As Vector3, scale As Vector3, color As Color)
            ' Only the type and position are recorded, while direction, rotation, scale and colour
            ' are ignored, unlike the game, which draws the marker for one frame.
            Host.W.Drawn.Add("marker " & type.ToString() & " " & pos.ToString())
        End Sub
        Public Shared Function GetDistance(origin As Vector3, destination As Vector3) As Single
            Return origin.DistanceTo(destination)
        End Function
        Public Shared Function GetNearbyEntities(position As Vector3, radius As Single) As Entity()
            Return Host.W.Nearby(Of Entity)(position, radius, "")
        End Function
        Public Shared Function GetNearbyPeds(position As Vector3, radius As Single) As Ped()
            Return Host.W.Nearby(Of Ped)(position, radius, "ped")
        End Function
        Public Shared Function GetNearbyVehicles(position As Vector3, radius As Single) As Vehicle()
            Return Host.W.Nearby(Of Vehicle)(position, radius, "vehicle")
        End Function
        Public Shared Function GetNextPositionOnStreet(position As Vector3) As Vector3
            ' Keeps X and Y and only drops Z to the ground, unlike the game, which moves the point
            ' to the nearest street.
            Return New Vector3(position.X, position.Y, Host.W.GroundZ(position))
        End Function
        Public Shared Function Raycast(source As Vector3, target As Vector3, options As IntersectOptions, Optional ignoreEntity As Entity = Nothing) As RaycastResult
            Return Host.W.Raycast(source, target, 0, options, ignoreEntity)
        End Function
        Public Shared Function RaycastCapsule(source As Vector3, target As Vector3, radius As Single, options As IntersectOptions, Optional ignoreEntity As Entity = Nothing) As RaycastResult
            Return Host.W.Raycast(source, target, radius, options, ignoreEntity)
        End Function
    End Class

    Public NotInheritable Class GameplayCamera
        Public Shared ReadOnly Property Position As Vector3
            Get
                Return Host.W.CamPosition()
            End Get
        End Property
        Public Shared ReadOnly Property Direction As Vector3
            Get
                Return Host.W.CamDirection()
            End Get
        End Property
        Public Shared ReadOnly Property Rotation As Vector3
            Get
                Return Host.DirectionRotation(Direction)
            End Get
        End Property
        Public Shared Property RelativeHeading As Single
            Get
                Return Host.W.CamRelativeHeading
            End Get
            Set(value As Single)
                Host.W.CamRelativeHeading = value
            End Set
        End Property
        Public Shared Sub Shake(shakeType As CameraShake, amplitude As Single)
            ' The amplitude is ignored in this stub, and only the shake's name is stored.
            Host.W.CamShake = shakeType.ToString()
        End Sub
        Public Shared Sub StopShaking()
            Host.W.CamShake = Nothing
        End Sub
    End Class

    ' Bone ids of the game's ped skeleton (the ids the mod also passes as numbers).
    Public Enum Bone
        SKEL_ROOT = 0
        SKEL_Pelvis = 11816
        SKEL_L_Thigh = 58271
        SKEL_L_Calf = 63931
        SKEL_L_Foot = 14201
        IK_L_Foot = 65245
        MH_L_Knee = 46078
        SKEL_R_Thigh = 51826
        SKEL_R_Calf = 36864
        SKEL_R_Foot = 52301
        IK_R_Foot = 35502
        MH_R_Knee = 16335
        SKEL_Spine_Root = 57597
        SKEL_Spine0 = 23553
        SKEL_Spine1 = 24816
        SKEL_Spine2 = 24817
        SKEL_Spine3 = 24818
        SKEL_L_Clavicle = 64729
        SKEL_L_UpperArm = 45509
        SKEL_L_Forearm = 61163
        SKEL_L_Hand = 18905
        IK_L_Hand = 36029
        SKEL_R_Clavicle = 10706
        SKEL_R_UpperArm = 40269
        SKEL_R_Forearm = 28252
        SKEL_R_Hand = 57005
        IK_R_Hand = 6286
        SKEL_Neck_1 = 39317
        SKEL_Head = 31086
        IK_Head = 12844
    End Enum

    Public Enum WeaponHash As UInteger
        Unarmed = 2725352035UI
    End Enum

    Public Enum IntersectOptions
        Everything = -1
        Map = 1
        Mission_Entities = 2
        Peds1 = 12
        Objects = 16
        Vegetation = 256
    End Enum

    Public Enum MarkerType
        UpsideDownCone = 0
        WolfHead = 31
    End Enum

    Public Enum VehicleSeat
        None = -3
        Any = -2
        Driver = -1
        Passenger = 0
        LeftRear = 1
        RightRear = 2
    End Enum

    Public Enum VehicleWindow
        FrontRightWindow = 1
        FrontLeftWindow = 0
        BackRightWindow = 3
        BackLeftWindow = 2
    End Enum

    Public Enum VehicleDoor
        FrontLeftDoor = 0
        FrontRightDoor = 1
        BackLeftDoor = 2
        BackRightDoor = 3
        Hood = 4
        Trunk = 5
    End Enum

    Public Enum RopeType
        ThickRope = 4
        ThinMetalWire = 5
    End Enum

    Public Enum CameraShake
        MediumExplosion = 5
    End Enum
End Namespace
