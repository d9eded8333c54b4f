' Game names used by PedController's capture: animation dictionaries and clips, sounds and effects.
' Names given to one clip in different places (checked, played, held, stopped) hold one value.

Public NotInheritable Class eAnimDictionaries
    Public Const mp_arresting As String = "mp_arresting"
    ' The captive's idle clip.
    Public Const _bfu As String = mp_arresting
    Public Const _mec_armoured As String = mp_arresting

    Public NotInheritable Class _ig
        Public Const pb2_cations As String = "ig_pb2_cations"
        ' The arm-against-wall clip, held and played back and forth while the victim is pulled.
        Public Const pb2_manacles As String = _mp_character.dom_arm_against_wall
    End Class

    Public NotInheritable Class _mp_character
        Public Const dom_arm_against_wall As String = "mp_character_dom_arm_against_wall"
        ' The two clips of the capture, stopped when it ends.
        Public Const pb_cop0 As String = _ig.pb2_cations
        Public Const pb_cop0_2 As String = dom_arm_against_wall
    End Class
End Class

Public NotInheritable Class eAnimClips
    Public Const _mec_armoured_death As String = mp_arresting.idle

    Public NotInheritable Class _ig
        Public Const pb2_shove As String = "pb2_shove"
        Public Const pb2_manacles_var_4 As String = _mp_character.dom_arm_against_wall
        Public Const pb2_manacles_var_1 As String = _mp_character.dom_arm_against_wall
    End Class

    Public NotInheritable Class _mp_character
        Public Const dom_arm_against_wall As String = "dom_arm_against_wall"
        Public Const pb_cop0_on_loop As String = _ig.pb2_shove
        Public Const pb_cop0_2_on_loop As String = dom_arm_against_wall
    End Class

    Public NotInheritable Class _mov_ped_bind
        Public Const idle As String = mp_arresting.idle
    End Class

    Public NotInheritable Class mp_arresting
        Public Const idle As String = "idle"
    End Class
End Class

Public NotInheritable Class eSounds
    Public Const cuffing_pulled_Out As String = "cuffing_pulled_out"
    Public Const cuffing_Veh_pullOut As String = "cuffing_veh_pull_out"
End Class

Public NotInheritable Class game_sound
    Public Const cuffing_pulled_Out_setname As String = "cuffing_sounds"
    ' Sound file name parts: prefix, a number from 1 to 3, suffix (under the mod's folder).
    Public Const grab_attach_pullout_pref As String = "grab_attach_pullout_"
    Public Const grab_attach_pullout_suff As String = ".wav"
End Class

Public NotInheritable Class game_VFX
    Public NotInheritable Class trevor3_out_car_window_impact
        Public Const asset As String = "scr_trevor3"
        Public Const fx_name As String = "trevor3_out_car_window_impact"
    End Class
End Class
