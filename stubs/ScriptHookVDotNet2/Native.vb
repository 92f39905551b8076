' Stand-in for ScriptHookVDotNet 2's GTA.Native: native calls go to GameState.CallNative, which records
' them and answers the ones the script reads from the stand-in world.
Namespace GTA.Native

    ''' <summary>The natives the script names, valued as the game's native hashes.</summary>
    Public Enum Hash As ULong
        APPLY_DAMAGE_TO_PED = &H697157CED63F18D4UL
        APPLY_FORCE_TO_ENTITY = &HC5F68BE9613E2D18UL
        CLEAR_TIMECYCLE_MODIFIER = &HF07E7745A236711UL
        DISABLE_CONTROL_ACTION = &HFE99B66D079CF6BCUL
        DRAW_LINE = &H6B7256074AE34680UL
        DRAW_RECT = &H3A618A217E5154F0UL
        DRAW_SPRITE = &HE7FFAE5EBF23D890UL
        ENABLE_CONTROL_ACTION = &H351220255D64C155UL
        GET_CURRENT_PED_WEAPON = &H3A87E44BB9A01D54UL
        GET_ENTITY_ANIM_CURRENT_TIME = &H346D81500D088F42UL
        GET_ENTITY_BONE_INDEX_BY_NAME = &HFB71170B7E76ACBAUL
        GET_FOLLOW_PED_CAM_VIEW_MODE = &H8D4D46230B2C353AUL
        GET_GROUND_Z_FOR_3D_COORD = &HC906A7DAB05C8D2BUL
        GET_NUMBER_OF_FIRES_IN_RANGE = &H50CAD495A460B305UL
        GET_SOUND_ID = &H430386FE9BF80B45UL
        GET_TIME_SINCE_LAST_ARREST = &H5063F92F07C2A316UL
        GET_TIME_SINCE_LAST_DEATH = &HC7034807558DDFCAUL
        GET_WEAPONTYPE_GROUP = &HC3287EE3050FB74CUL
        GET_WORLD_POSITION_OF_ENTITY_BONE = &H44A8FCB8ED227738UL
        HAS_WEAPON_ASSET_LOADED = &H36E353271F0E90EEUL
        IS_CONTROL_JUST_PRESSED = &H580417101DDB492FUL
        IS_CONTROL_PRESSED = &HF3A21BCD95725A4AUL
        IS_DISABLED_CONTROL_JUST_PRESSED = &H91AEF906BCA88877UL
        IS_ENTITY_IN_AIR = &H886E37EC497200B6UL
        IS_ENTITY_PLAYING_ANIM = &H1F0B79228E461EC9UL
        IS_EXPLOSION_IN_SPHERE = &HAB0F816885B0E483UL
        _IS_INPUT_DISABLED = &HA571D46727E2B718UL
        MAKE_PED_RELOAD = &H20AE33F3AC9C0033UL
        PLAY_SOUND_FROM_ENTITY = &HE65F427EB70AB1EDUL
        RELEASE_SOUND_ID = &H353FC880830B88FAUL
        REQUEST_ANIM_DICT = &HD3BD40951412FEF6UL
        REQUEST_NAMED_PTFX_ASSET = &HB80D8756B4668AB6UL
        REQUEST_STREAMED_TEXTURE_DICT = &HDFA2EF8E04127DD5UL
        REQUEST_WEAPON_ASSET = &H5443438F033E29C3UL
        SET_ENTITY_ANIM_CURRENT_TIME = &H4487C259F0F70977UL
        SET_ENTITY_ANIM_SPEED = &H28D1A16553C51776UL
        SET_ENTITY_MAX_SPEED = &HE46A3FCBDE2A1B1UL
        SET_ENTITY_PROOFS = &HFAEE099C6F890BB8UL
        SET_PED_MOVE_RATE_OVERRIDE = &H85BF80FA50A39D1UL
        SET_PED_SHOOTS_AT_COORD = &H96A05E4FB321B1BAUL
        SET_RUN_SPRINT_MULTIPLIER_FOR_PLAYER = &H6DB47AA77FD94E09UL
        SET_TIMECYCLE_MODIFIER = &H2C933ABF17A1DF41UL
        SET_TIMECYCLE_MODIFIER_STRENGTH = &H82E7FFCD5B2326B3UL
        SHOOT_SINGLE_BULLET_BETWEEN_COORDS = &H867654CBC7606F2CUL
        START_PARTICLE_FX_NON_LOOPED_ON_ENTITY = &HD53A3B8DA0809D2UL
        STOP_ANIM_TASK = &H97FF36A1D40EA00AUL
        STOP_SOUND = &HA3B0C41BA5CC0BB5UL
        TASK_PLAY_ANIM = &HEA47FE3719165B94UL
        _ADD_TEXT_COMPONENT_STRING = &H6C188BE134E074AAUL
        _DRAW_TEXT = &HCD015E5BB0D96A57UL
        _SET_PTFX_ASSET_NEXT_CALL = &H6C38AF3693A69A91UL
    End Enum

    Public Class InputArgument
        Public ReadOnly Value As Object

        Public Sub New(value As Object)
            Me.Value = value
        End Sub

        Public Shared Widening Operator CType(v As Boolean) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Integer) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Long) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Single) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Double) As InputArgument
            Return New InputArgument(CSng(v))
        End Operator
        Public Shared Widening Operator CType(v As String) As InputArgument
            Return New InputArgument(v)
        End Operator
        ''' <summary>
        ''' The Entity object itself is passed, so GameState.CallNative can read and change it,
        ''' whereas ScriptHookVDotNet passes the entity's handle.
        ''' </summary>
        Public Shared Widening Operator CType(v As Entity) As InputArgument
            Return New InputArgument(v)
        End Operator
        ''' <summary>
        ''' The Player object is likewise passed as itself rather than as its handle.
        ''' </summary>
        Public Shared Widening Operator CType(v As Player) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As OutputArgument) As InputArgument
            Return New InputArgument(v)
        End Operator
    End Class

    Public Class OutputArgument
        Public Result As Object

        Public Function GetResult(Of T)() As T
            Return [Function].ConvertTo(Of T)(Result)
        End Function
    End Class

    Public NotInheritable Class [Function]
        Public Shared Sub [Call](hash As Hash, ParamArray arguments As InputArgument())
            GameState.CallNative(hash, arguments)
        End Sub

        Public Shared Function [Call](Of T)(hash As Hash, ParamArray arguments As InputArgument()) As T
            ' A native that GameState.CallNative does not answer gives Nothing, which ConvertTo
            ' turns into the default of T (0, False or Nothing) instead of a game value.
            Return ConvertTo(Of T)(GameState.CallNative(hash, arguments))
        End Function

        Friend Shared Function ConvertTo(Of T)(value As Object) As T
            If value Is Nothing Then Return Nothing
            If TypeOf value Is T Then Return DirectCast(value, T)
            Return DirectCast(Convert.ChangeType(value, GetType(T)), T)
        End Function
    End Class

End Namespace
