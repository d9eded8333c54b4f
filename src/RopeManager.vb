' Creates ropes in the game world and ties them to entities through the scripting API.
' CreateRopeBetween measures two points and turns the direction between them into a rotation with
' THelper. It then hands everything to CreateRope, which builds the rope with World.AddRope.
' AttachRope binds an existing rope's ends to two entities, and HookRope fixes a rope to one
' entity. No state is kept between calls, so callers hold the returned Rope and pass it back in.
Imports GTA
Imports GTA.Native
Imports GTA.Math

Public Class RopeManager

    ''' <summary>
    ''' The integer type is cast straight to RopeType, so it must be a value that enum accepts.
    ''' </summary>
    Function CreateRope(ByVal position_x As Double, ByVal position_y As Double, ByVal position_z As Double, ByVal angle_x As Double, ByVal angle_y As Double, ByVal angle_z As Double, ByVal length As Double, ByVal type As Integer, ByVal max_length As Double, ByVal min_length As Double, ByVal p10 As Double, ByVal p11 As Boolean, ByVal p12 As Boolean, ByVal p13 As Boolean, ByVal p14 As Double, ByVal breakable As Boolean, ByRef p16 As InputArgument) As Rope
        Return World.AddRope(CType(type, RopeType), New Vector3(position_x, position_y, position_z), New Vector3(angle_x, angle_y, angle_z), length, min_length, breakable)
    End Function

    ''' Function To Add Rope
    Function CreateRopeBetween(ByVal pos1 As Vector3, ByVal pos2 As Vector3, Optional ByVal distanceCoef As Double = 1.0, Optional ByVal forcedDist As Double = 0.0, Optional ByVal bActivatePhysics As Boolean = True, Optional ByVal pRopeType As Integer = 4) As Rope
        ' The length starts as the straight-line distance scaled by distanceCoef; for example,
        ' points 5 apart with a coefficient of 1.2 give 6.
        Dim distance As Double = World.GetDistance(pos1, pos2) * distanceCoef
        ' A positive forcedDist overrides the measured length; otherwise a zero or negative
        ' result, as with equal points or a coefficient of 0, is raised to 1.
        If forcedDist > 0.0 Then
            distance = forcedDist
        Else
            If distance <= 0.0 Then
                distance = 1.0
            End If
        End If
        Dim nul As New InputArgument(0)
        [Function].Call(Hash.ROPE_LOAD_TEXTURES)
        ' The rope's rotation is taken from the unit direction that points from pos1 towards pos2.
        Dim rot = THelper.directionToRotation(Vector3.Normalize(pos2 - pos1), 0.0)

        ' The rope is anchored at pos1 and uses the computed distance as its length.
        Dim rope = CreateRope(pos1.X, pos1.Y, pos1.Z, rot.X, rot.Y, rot.Z, distance, pRopeType, distance, 0.0, 0.0F, False, False, False, 10.0F, False, nul)
        ' The script yields for 10 ms between creating the rope and activating physics on its
        ' handle.
        Script.Wait(10)
        If bActivatePhysics Then
            [Function].Call(Hash.ACTIVATE_PHYSICS, rope.Handle)
        End If
        Return rope
    End Function

    Function AttachRope(ByVal rope As Rope, ByVal e1 As Entity, ByVal e2 As Entity, Optional ByVal distCoef As Double = 1.0, Optional ByVal forcedDist As Double = 0.0, Optional ByVal offset_E1 As Vector3 = Nothing, Optional ByVal offset_E2 As Vector3 = Nothing, Optional ByVal boneNameE1 As String = Nothing, Optional ByVal boneNameE2 As String = Nothing) As Rope
        Dim pos1 = e1.Position
        Dim pos2 = e2.Position

        ' For a ped, the start point becomes the coordinate that GET_PED_BONE_COORDS returns for
        ' bone 0. Four natives known only by hash are then called on the ped, and health below
        ' zero triggers a revive that resets health to 100.
        If THelper.isPed(e1) Then
            pos1 = [Function].Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, e1, 0, 0, 0, 0)
            [Function].Call(CType(6604407477447426083UL, Hash), e1, False)
            [Function].Call(CType(16994173916529397932UL, Hash), e1, False)
            [Function].Call(CType(12498487530917625361UL, Hash), e1, True, True)
            [Function].Call(CType(9201271453299690075UL, Hash), e1, False)

            If e1.Health < 0 Then
                [Function].Call(Hash.REVIVE_INJURED_PED, e1)
                e1.Health = 100
            End If
        End If
        If THelper.isPed(e2) Then
            pos2 = [Function].Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, e2, 0, 0, 0, 0)
            [Function].Call(CType(6604407477447426083UL, Hash), e2, False)
            [Function].Call(CType(16994173916529397932UL, Hash), e2, False)
            [Function].Call(CType(12498487530917625361UL, Hash), e2, True, True)
            [Function].Call(CType(9201271453299690075UL, Hash), e2, False)

            If e2.Health < 0 Then
                [Function].Call(Hash.REVIVE_INJURED_PED, e2)
                e2.Health = 100
            End If
        End If
        ' A non-empty bone name replaces the position with that bone's world coordinate and zeroes
        ' the offset, so the offset step below keeps the bone position.
        If boneNameE1 <> Nothing AndAlso boneNameE1 <> "" Then
            If THelper.isPed(e1) Then
                pos1 = CType(e1, Ped).GetBoneCoord(boneNameE1)
            Else
                pos1 = e1.GetBoneCoord(boneNameE1)
            End If
            offset_E1 = New Vector3(0, 0, 0)
        End If
        If boneNameE2 <> Nothing AndAlso boneNameE2 <> "" Then
            If THelper.isPed(e2) Then
                pos2 = CType(e2, Ped).GetBoneCoord(boneNameE2)
            Else
                pos2 = e2.GetBoneCoord(boneNameE2)
            End If
            offset_E2 = New Vector3(0, 0, 0)
        End If

        ' Unlike CreateRopeBetween, the unforced length has a floor of 10; entities 4 apart with a
        ' coefficient of 1 get 10, while entities 15 apart get 15.
        Dim distance As Double = World.GetDistance(pos1, pos2) * distCoef

        If forcedDist > 0.0 Then
            distance = forcedDist
        Else
            If distance <= 10.0 Then
                distance = 10.0
            End If
        End If

        ' The default offset is the zero vector, so only a non-zero offset moves the anchor to
        ' that point relative to the entity, replacing any ped or bone position.
        If offset_E1 <> Nothing Then
            pos1 = [Function].Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, e1, offset_E1.X, offset_E1.Y, offset_E1.Z)
        End If

        If offset_E2 <> Nothing Then
            pos2 = [Function].Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, e2, offset_E2.X, offset_E2.Y, offset_E2.Z)
        End If

        ' Both entities are bound to the rope at their anchor points with the computed length, and
        ' the bone names are passed through as they are, even when they are Nothing.
        [Function].Call(Hash.ATTACH_ENTITIES_TO_ROPE, rope.Handle, e1, e2, pos1.X, pos1.Y, pos1.Z, pos2.X, pos2.Y, pos2.Z, distance, False, False, New InputArgument(boneNameE1), New InputArgument(boneNameE2))
        Return rope
    End Function

    ''' <summary>
    ''' Attaches the rope to ent at hookPos, then calls one further native, known only by its hash,
    ''' on the rope handle.
    ''' </summary>
    Sub HookRope(ByVal rope As Rope, ByVal ent As Entity, ByVal hookPos As Vector3, Optional ByVal pLastParam As Boolean = False)
        [Function].Call(Hash.ATTACH_ROPE_TO_ENTITY, rope.Handle, ent, hookPos.X, hookPos.Y, hookPos.Z, pLastParam)
        [Function].Call(CType(6020487492214106537UL, Hash), rope.Handle)
    End Sub
End Class
