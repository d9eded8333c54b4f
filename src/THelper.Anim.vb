Imports GTA
Imports GTA.Native

Partial Public Module THelper

    ''' <summary>
    ''' TASK_PLAY_ANIM flags (bits); several names are aliases of one bit.
    ''' </summary>
    <Flags>
    Public Enum animFlags As Integer
        normal = 0
        [repeat] = 1
        ANIM_FLAG_REPEAT = 1
        unk0 = 1
        unk1_Controllable = 2
        unk2_air = 4
        unk2_walking = 4
        ANIM_FLAG_REPOSITION_WHEN_FINISHED = 4
        unk3 = 8
        upperBody = 16
        AF_UPPERBODY = 16
        UpperBodyOnly = 16
        secondaryTask = 32
        AF_SECONDARY = 32
        ANIM_FLAG_SECONDARY = 32
        ANIM_FLAG_ENABLE_PLAYER_CONTROL = 32
        AllowRotation = 32
        unk5_Upperb = 32
        unk5_cuffing = 32
        FlagReuseLast = 64
        unk14 = 16384
    End Enum

    ''' <summary>
    ''' Plays a clip on the ped from startTime (0 to 1) at speed; lockPos locks its position on all
    ''' axes, and waitDict waits up to a second for the dictionary to load first.
    ''' </summary>
    Public Sub anim_playPedAnim(ByVal ped As Ped, ByVal animDict As String, ByVal animName As String, ByVal blendIn As Double, ByVal flags As animFlags, ByVal lockPos As Boolean, ByVal speed As Double, ByVal startTime As Double, ByVal waitDict As Boolean)
        If Not Exists(ped) Then Exit Sub
        anim_requestDict(animDict, waitDict, False)
        [Function].Call(Hash.TASK_PLAY_ANIM, ped, animDict, animName, blendIn, -blendIn, -1, CInt(flags), startTime, lockPos, lockPos, lockPos)
        If speed <> 1 Then anim_setAnimSpeed(ped, animDict, animName, speed)
    End Sub

    ''' <summary>
    ''' The clip plays on the entity and has not yet reached the phase maxTime (1 = anywhere before
    ''' its end; a clip held on its last frame no longer counts as playing).
    ''' </summary>
    Public Function anim_isPlayingPedAnim(ByVal ped As Entity, ByVal animDict As String, ByVal animName As String, ByVal maxTime As Double) As Boolean
        Return Exists(ped) AndAlso [Function].Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, ped, animDict, animName, 3) AndAlso anim_getAnimTime(ped, animDict, animName) < maxTime
    End Function

    Public Function anim_getAnimTime(ByVal ped As Entity, ByVal animDict As String, ByVal animName As String) As Double
        Return [Function].Call(Of Single)(Hash.GET_ENTITY_ANIM_CURRENT_TIME, ped, animDict, animName)
    End Function

    Public Sub anim_setAnimTime(ByVal ped As Entity, ByVal animDict As String, ByVal animName As String, ByVal time As Double)
        [Function].Call(Hash.SET_ENTITY_ANIM_CURRENT_TIME, ped, animDict, animName, time)
    End Sub

    Public Sub anim_setAnimSpeed(ByVal ped As Entity, ByVal animDict As String, ByVal animName As String, ByVal speed As Double)
        [Function].Call(Hash.SET_ENTITY_ANIM_SPEED, ped, animDict, animName, speed)
    End Sub

    Public Sub anim_stopPedAnim(ByVal ped As Entity, ByVal animDict As String, ByVal animName As String, ByVal blendOut As Double)
        [Function].Call(Hash.STOP_ANIM_TASK, ped, animDict, animName, blendOut)
    End Sub

    ' Stops the ped's secondary (upper body) clips.
    Public Sub stopPedPlayingUpperAnim(ByVal ped As Entity, ByVal blendOut As Double)
        [Function].Call(Hash.CLEAR_PED_SECONDARY_TASK, ped)
    End Sub

    ' Requests the dictionary; when wait, waits up to a second for it. True once loaded.
    Public Function anim_requestDict(ByVal animDict As String, ByVal wait As Boolean, ByVal p2 As Boolean) As Boolean
        [Function].Call(Hash.REQUEST_ANIM_DICT, animDict)
        Dim start As Date = Now
        While wait AndAlso Not [Function].Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, animDict) AndAlso Now.Subtract(start).TotalMilliseconds < 1000
            Script.Wait(0)
        End While
        Return [Function].Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, animDict)
    End Function

    ' A ped can take an animation task: alive, not ragdolling and less than maxHeight above the ground.
    Public Function canTaskPlayAnim(ByVal pedHandle As Integer, ByVal maxHeight As Double) As Boolean
        Dim ped As New Ped(pedHandle)
        Return Exists(ped) AndAlso ped.IsAlive AndAlso Not ped.IsRagdoll AndAlso [Function].Call(Of Single)(Hash.GET_ENTITY_HEIGHT_ABOVE_GROUND, ped) < maxHeight
    End Function

    Public Sub requestPedMovementClipset(ByVal clipset As String)
        [Function].Call(Hash.REQUEST_ANIM_SET, clipset)
    End Sub

    Public Function movementClipsetLoaded(ByVal clipset As String) As Boolean
        Return [Function].Call(Of Boolean)(Hash.HAS_ANIM_SET_LOADED, clipset)
    End Function

    Public Sub setPedMovementClipset(ByVal ped As Ped, ByVal clipset As String, ByVal blend As Double)
        [Function].Call(Hash.SET_PED_MOVEMENT_CLIPSET, ped, clipset, blend)
    End Sub

    ''' <summary>
    ''' One clip of a ped that anim_playRange moves back and forth between two phases, a step per
    ''' call (times startSpeed), held at a near-still speed; it is started first when not playing.
    ''' </summary>
    Public Class TAnimPlayer
        Public startSpeed As Double = 1
        Private ReadOnly animDict, animName As String
        Private ReadOnly flags As animFlags
        Private ReadOnly blendIn As Double
        Private animTime As Double
        Private forward As Boolean = True

        Public Sub New(ByVal ped As Ped, ByVal animDict As String, ByVal animName As String, ByVal flags As animFlags, ByVal blendIn As Double, ByVal startTime As Double, ByVal name As String)
            Me.animDict = animDict
            Me.animName = animName
            Me.flags = flags
            Me.blendIn = blendIn
            animTime = startTime
        End Sub

        Public Sub anim_playRange(ByVal ped As Ped, ByVal fromTime As Double, ByVal toTime As Double, ByVal stepSize As Double, ByVal animSpeed As Double)
            If Not anim_isPlayingPedAnim(ped, animDict, animName, 1) Then
                anim_playPedAnim(ped, animDict, animName, blendIn, flags, False, animSpeed, animTime, True)
                Exit Sub
            End If
            animTime += If(forward, 1, -1) * stepSize * startSpeed
            If animTime >= toTime Then
                animTime = toTime
                forward = False
            ElseIf animTime <= fromTime Then
                animTime = fromTime
                forward = True
            End If
            anim_setAnimSpeed(ped, animDict, animName, animSpeed)
            anim_setAnimTime(ped, animDict, animName, animTime)
        End Sub

        Public Sub stopAnim(ByVal ped As Ped, ByVal blendOut As Double)
            anim_stopPedAnim(ped, animDict, animName, blendOut)
        End Sub
    End Class

End Module
