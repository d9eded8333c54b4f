Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Module THelper

    ''' <summary>
    ''' Values go to ADD_DECAL as plain integers through addDecal, so only ids the game knows may be
    ''' added here.
    ''' </summary>
    Public Enum TDecalTypes As Integer
        weapImpact_melee_concrete = 4200
        bang_concrete_bang = 5000
        bang_concrete_bang2 = 5010
    End Enum

    ''' <summary>
    ''' Passed as its integer to the explosion natives by addExplosion.
    ''' </summary>
    Public Enum TExplosionType As Integer
        Car = 7
    End Enum

    ' PLAY_PAIN ids.
    Public Enum TPainType As Integer
        pain_punch_1 = 1
        pain_long = 7
        pain_stomach = 8
    End Enum


    ' An invisible, frozen prop far below the world: effects and props are put at world positions
    ' through offsets from it (ptfxPropAuxGetOffset).
    Private auxProp As Prop
    ''' <summary>
    ''' Position and time of each explosion made by addExplosion; realExplosionInArea prunes entries
    ''' older than a second and uses the rest to ignore the mod's own blasts.
    ''' </summary>
    Private ReadOnly ownExplosions As New List(Of KeyValuePair(Of Vector3, Date))

    ' How the mod's sound files are played (play3DSound), shown by the options menu.
    Public Function getPlaysoundMethodStr() As String
        Return "3D (MediaPlayer)"
    End Function

    Public ReadOnly Property ptfxPropAux As Prop
        Get
            Return auxProp
        End Get
    End Property

    ' Creates the aux prop when missing; True when it exists.
    Public Function checkPTFXPropAux() As Boolean
        ' Placed 100 units below the world origin, then frozen, hidden and stripped of collision
        ' so nothing meets it; when creation fails, the next call tries again.
        If Not Exists(auxProp) Then
            Dim mdl As New Model("prop_golf_ball")
            mdl.Request()
            auxProp = World.CreateProp(mdl, Vector3.WorldDown * 100, False, False)
            If Exists(auxProp) Then
                auxProp.FreezePosition = True
                auxProp.IsVisible = False
                setCollision(auxProp, False, False)
            End If
        End If
        Return Exists(auxProp)
    End Function

    Public Function ptfxPropAuxGetOffset(ByVal pos As Vector3) As Vector3
        ' Without the prop, the world position itself comes back, not an offset.
        If Not checkPTFXPropAux() Then Return pos
        Return auxProp.GetOffsetFromWorldCoords(pos)
    End Function

    Public Sub ptfx_requestAsset(ByVal asset As String)
        [Function].Call(Hash.REQUEST_NAMED_PTFX_ASSET, asset)
    End Sub

    Private Sub ptfxUseAsset(ByVal asset As String)
        ptfx_requestAsset(asset)
        ' The asset must be named right before each particle call, which is why every start routes
        ' through here rather than requesting the asset once.
        [Function].Call(Hash._SET_PTFX_ASSET_NEXT_CALL, asset)
    End Sub

    Public Sub ptfx_triggerOnEntity(ByVal ent As Entity, ByVal asset As String, ByVal fxName As String, ByVal offset As Vector3, ByVal rotation As Vector3, ByVal scale As Double, ByVal p6 As Double)
        ptfxUseAsset(asset)
        ' The effect plays once and returns no handle; the three False values are the
        ' axis-inversion flags.
        [Function].Call(Hash._START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, fxName, ent, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, scale, False, False, False)
    End Sub

    Public Sub ptfx_triggerOnPedBone(ByVal ped As Entity, ByVal boneId As Integer, ByVal asset As String, ByVal fxName As String, ByVal offset As Vector3, ByVal rotation As Vector3, ByVal scale As Double, ByVal p7 As Double)
        ptfxUseAsset(asset)
        ' Same as ptfx_triggerOnEntity, but the bone id goes after the rotation.
        [Function].Call(Hash.START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE, fxName, ped, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, boneId, scale, False, False, False)
    End Sub

    ' Looped effects: the handle is kept for ptfx_setOffset, ptfx_setColorValues and ptfx_remove.
    Public Function ptfx_startOnEntity(ByVal ent As Entity, ByVal asset As String, ByVal fxName As String, ByVal offset As Vector3, ByVal rotation As Vector3, ByVal scale As Double, ByVal p6 As Double, ByVal p7 As Boolean) As Integer
        ptfxUseAsset(asset)
        ' addTempFX treats a returned 0 as no effect and ignores it.
        Return [Function].Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY, fxName, ent, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, scale, False, False, False)
    End Function

    Public Function ptfx_startOnPedBone(ByVal ped As Entity, ByVal boneId As Integer, ByVal asset As String, ByVal fxName As String, ByVal offset As Vector3, ByVal rotation As Vector3, ByVal scale As Double, ByVal p7 As Double) As Integer
        ptfxUseAsset(asset)
        Return [Function].Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_PED_BONE, fxName, ped, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, boneId, scale, False, False, False)
    End Function

    Public Sub ptfx_setOffset(ByVal handle As Integer, ByVal offset As Vector3, ByVal rotation As Vector3)
        ' Offset and rotation are relative to the entity or bone the loop was started on.
        [Function].Call(Hash.SET_PARTICLE_FX_LOOPED_OFFSETS, handle, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z)
    End Sub

    Public Sub ptfx_setColorValues(ByVal handle As Integer, ByVal r As Double, ByVal g As Double, ByVal b As Double)
        [Function].Call(Hash.SET_PARTICLE_FX_LOOPED_COLOUR, handle, r, g, b, False)
    End Sub

    Public Sub ptfx_remove(ByVal handle As Integer, ByVal p1 As Boolean)
        [Function].Call(Hash.REMOVE_PARTICLE_FX, handle, p1)
    End Sub

    ''' <summary>
    ''' Removes the looped effect after duration ms, or as soon as its owner is gone or dead when
    ''' removeWithOwner. p3 and p4 are -1 at every call site.
    ''' </summary>
    Public Sub addTempFX(ByVal handle As Integer, ByVal owner As Entity, ByVal duration As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal removeWithOwner As Boolean)
        ' A failed start (handle 0) queues nothing.
        If handle = 0 Then Exit Sub
        Dim due As Date = Now.AddMilliseconds(duration)
        ' The closure runs each helper tick; True keeps it queued, and False drops it after
        ' removing the effect. For example, with duration 3000 and the owner dying at 1 s, the
        ' effect goes at 1 s when removeWithOwner is set, otherwise at 3 s.
        helperTicks.Add(Function()
                            If Now < due AndAlso Not (removeWithOwner AndAlso Not (Exists(owner) AndAlso owner.IsAlive)) Then Return True
                            ptfx_remove(handle, False)
                            Return False
                        End Function)
    End Sub

    Public Sub addDecal(ByVal pos As Vector3, ByVal type As TDecalTypes, ByVal width As Double, ByVal height As Double, ByVal timeout As Double, ByVal r As Double, ByVal g As Double, ByVal b As Double, ByVal a As Double)
        ' The decal is projected along (0, 0, -1), straight down, with its side along world Y, so
        ' it lands on the surface under pos.
        [Function].Call(Hash.ADD_DECAL, CInt(type), pos.X, pos.Y, pos.Z, 0.0F, 0.0F, -1.0F, 0.0F, 1.0F, 0.0F, width, height, r, g, b, a, timeout, False, False, False)
    End Sub

    Public Sub addExplosion(ByVal pos As Vector3, ByVal type As TExplosionType, ByVal radius As Double, ByVal cameraShake As Double, ByVal audible As Boolean, ByVal invisible As Boolean, ByVal owner As Entity)
        ' Recorded before the explosion is made, so a realExplosionInArea check in the same tick
        ' already skips it.
        ownExplosions.Add(New KeyValuePair(Of Vector3, Date)(pos, Now))
        If Exists(owner) Then
            ' With an existing owner the blast is credited to it; otherwise it has no owner.
            [Function].Call(Hash.ADD_OWNED_EXPLOSION, owner, pos.X, pos.Y, pos.Z, CInt(type), radius, audible, invisible, cameraShake)
        Else
            [Function].Call(Hash.ADD_EXPLOSION, pos.X, pos.Y, pos.Z, CInt(type), radius, audible, invisible, cameraShake)
        End If
    End Sub

    ' An explosion in the sphere that is not one of the mod's own from the last second.
    Public Function realExplosionInArea(ByVal pos As Vector3, ByVal radius As Double) As Boolean
        ownExplosions.RemoveAll(Function(e) Now.Subtract(e.Value).TotalMilliseconds > 1000)
        ' Any recent own explosion within radius masks the whole check: with one 3 m away and
        ' radius 5, the result is False even if another blast is also there.
        If ownExplosions.Exists(Function(e) e.Key.DistanceTo(pos) <= radius) Then Return False
        ' -1 matches every explosion type.
        Return [Function].Call(Of Boolean)(Hash.IS_EXPLOSION_IN_SPHERE, -1, pos.X, pos.Y, pos.Z, radius)
    End Function

    ' soundId -1: a sound nobody stops; soundSet "": the game's default set.
    Public Sub playSoundFromEntity(ByVal soundId As Integer, ByVal soundName As String, ByVal ent As Entity, ByVal soundSet As String)
        If soundSet = "" Then
            ' An empty set name is sent as 0 rather than as a string.
            [Function].Call(Hash.PLAY_SOUND_FROM_ENTITY, soundId, soundName, ent, 0, False, 0)
        Else
            [Function].Call(Hash.PLAY_SOUND_FROM_ENTITY, soundId, soundName, ent, soundSet, False, 0)
        End If
    End Sub

    Public Sub playPainSound(ByVal ped As Entity, ByVal painType As TPainType)
        ' The pain id is sent as its integer, with the remaining arguments fixed at zero.
        [Function].Call(Hash.PLAY_PAIN, ped, CInt(painType), 0.0F, 0)
    End Sub

    Public Sub getSoundID(ByRef soundId As Integer)
        ' The new id comes back through the ByRef argument; keep it for stopSound.
        soundId = [Function].Call(Of Integer)(Hash.GET_SOUND_ID)
    End Sub

    Public Sub stopSound(ByVal soundId As Integer)
        [Function].Call(Hash.STOP_SOUND, soundId)
    End Sub

End Module
