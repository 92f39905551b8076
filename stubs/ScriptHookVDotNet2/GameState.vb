' Stand-in for the game itself (GTA V): the plain world that the GTA stand-in reads and writes, the frame
' loop that ticks the scripts and moves entities, and the natives the script reads, answered from that world.
Imports System.Windows.Forms
Imports GTA.Math
Imports GTA.Native

Namespace GTA

    Public NotInheritable Class GameState

        Public Class AnimState
            Public Time As Single
            Public Speed As Single = 1
            Public Looped As Boolean
        End Class

        Public Class Explosion
            Public Position As Vector3
            Public Type As ExplosionType
            Public Time As Date
        End Class

        Public Shared ReadOnly GroundZ As Single = 0
        ''' <summary>Height of a standing ped's origin above the ground.</summary>
        Public Shared ReadOnly PedHeight As Single = 1

        Public Shared Scripts As New List(Of Script)
        Public Shared Entities As New List(Of Entity)
        Public Shared Cameras As New List(Of Camera)
        Public Shared Player As Player
        Public Shared HeldKeys As New HashSet(Of Keys)
        Public Shared UsingController As Boolean
        Public Shared CamViewMode As Integer = 1
        Public Shared TimeSinceLastDeath As Integer = -1
        Public Shared TimeSinceLastArrest As Integer = -1
        Public Shared Fires As New List(Of Vector3)
        Public Shared Explosions As New List(Of Explosion)
        ''' <summary>What the game shows: notices, subtitles, text drawn in the last frame, sounds started.</summary>
        Public Shared Notifications As New List(Of String)
        Public Shared Subtitles As New List(Of String)
        Public Shared DrawnText As New List(Of String)
        Public Shared Sounds As New List(Of String)
        ''' <summary>Every native call, oldest first (the last 20000).</summary>
        Public Shared Calls As New List(Of KeyValuePair(Of Hash, Object()))
        Public Shared TimeCycle As String = ""
        Public Shared TimeCycleStrength As Single

        ''' <summary>The game's default keyboard bindings of the controls the script reads.</summary>
        Public Shared ReadOnly Bindings As New Dictionary(Of Integer, Keys) From {
            {21, Keys.ShiftKey}, {22, Keys.Space}, {23, Keys.F}, {24, Keys.LButton}, {25, Keys.RButton}, {32, Keys.W},
            {33, Keys.S}, {34, Keys.A}, {35, Keys.D}, {45, Keys.R}, {51, Keys.E}, {75, Keys.F}}

        Private Shared previousKeys As New HashSet(Of Keys)
        Private Shared disabledControls As New HashSet(Of Integer)
        Private Shared lastFrame As Date = Now
        Private Shared textPending As String = ""
        Private Shared nextSoundId As Integer = 1

        Shared Sub New()
            Reset()
        End Sub

        ''' <summary>An empty world with a new player standing at the origin.</summary>
        Public Shared Sub Reset()
            For Each list As Collections.IList In New Collections.IList() {Scripts, Entities, Cameras, Fires, Explosions, Notifications, Subtitles, DrawnText, Sounds, Calls}
                list.Clear()
            Next
            HeldKeys.Clear() : previousKeys.Clear() : disabledControls.Clear()
            UsingController = False : CamViewMode = 1 : TimeSinceLastDeath = -1 : TimeSinceLastArrest = -1
            Game.TimeScale = 1 : World.RenderingCamera = Nothing : GameplayCamera.Rotation = Vector3.Zero
            TimeCycle = "" : TimeCycleStrength = 0
            Player = New Player()
            lastFrame = Now
        End Sub

        ''' <summary>One game frame: ticks every script, then moves entities and animations by the time passed
        ''' times the time scale.</summary>
        Public Shared Sub Frame()
            Dim dt As Single = CSng(System.Math.Min(0.1, Now.Subtract(lastFrame).TotalSeconds)) * Game.TimeScale
            lastFrame = Now
            DrawnText.Clear()
            For Each s As Script In Scripts.ToArray()
                s.RaiseTick()
            Next
            For Each e As Entity In Entities
                e.Position += e.Velocity * dt
                Dim rest As Single = GroundZ + If(TypeOf e Is Ped, PedHeight, 0)
                If e.Position.Z > rest Then e.Velocity.Z -= 9.8F * dt
                If e.Position.Z < rest Then
                    e.Position.Z = rest
                    If e.Velocity.Z < 0 Then e.Velocity.Z = 0
                End If
                ' Peds on the ground come to a stop within about 0.2 s of game time unless moved again.
                If TypeOf e Is Ped AndAlso e.Position.Z <= rest Then e.Velocity *= System.Math.Max(0, 1 - 5 * dt)
                For Each key As String In e.Anims.Keys.ToArray()
                    Dim a As AnimState = e.Anims(key)
                    a.Time += dt * a.Speed
                    If a.Time >= 1 Then
                        If a.Looped Then a.Time -= 1 Else e.Anims.Remove(key)
                    End If
                Next
            Next
            previousKeys = New HashSet(Of Keys)(HeldKeys)
            disabledControls.Clear()
        End Sub

        ''' <summary>Holds or releases a key, raising the scripts' KeyDown/KeyUp events as the game does.</summary>
        Public Shared Sub SetKey(key As Keys, down As Boolean)
            If down Then HeldKeys.Add(key) Else HeldKeys.Remove(key)
            Dim modifiers As Keys = Keys.None
            If HeldKeys.Contains(Keys.ShiftKey) Then modifiers = modifiers Or Keys.Shift
            If HeldKeys.Contains(Keys.ControlKey) OrElse HeldKeys.Contains(Keys.LControlKey) Then modifiers = modifiers Or Keys.Control
            For Each s As Script In Scripts.ToArray()
                s.RaiseKey(New KeyEventArgs(key Or modifiers), down)
            Next
        End Sub

        Private Shared Function ControlDown(control As Integer, keys As HashSet(Of Keys)) As Boolean
            Return Bindings.ContainsKey(control) AndAlso keys.Contains(Bindings(control))
        End Function

        Private Shared Function JustPressed(control As Integer) As Boolean
            Return ControlDown(control, HeldKeys) AndAlso Not ControlDown(control, previousKeys)
        End Function

        Private Shared Function AnimKey(args As Object()) As String
            Return CStr(args(1)) & "/" & CStr(args(2))
        End Function

        Friend Shared Function CallNative(hash As Hash, arguments As InputArgument()) As Object
            Dim args As Object() = arguments.Select(Function(a) a.Value).ToArray()
            Calls.Add(New KeyValuePair(Of Hash, Object())(hash, args))
            If Calls.Count > 20000 Then Calls.RemoveRange(0, 10000)
            Dim ent As Entity = If(args.Length > 0, TryCast(args(0), Entity), Nothing)
            Select Case hash
                Case Hash.IS_CONTROL_PRESSED
                    Return ControlDown(CInt(args(1)), HeldKeys) AndAlso Not disabledControls.Contains(CInt(args(1)))
                Case Hash.IS_CONTROL_JUST_PRESSED
                    Return JustPressed(CInt(args(1))) AndAlso Not disabledControls.Contains(CInt(args(1)))
                Case Hash.IS_DISABLED_CONTROL_JUST_PRESSED
                    ' The answer also requires the control to be disabled, whereas the game
                    ' answers this native for a just-pressed control whether or not it is
                    ' disabled.
                    Return JustPressed(CInt(args(1))) AndAlso disabledControls.Contains(CInt(args(1)))
                Case Hash.DISABLE_CONTROL_ACTION
                    disabledControls.Add(CInt(args(1)))
                Case Hash.ENABLE_CONTROL_ACTION
                    disabledControls.Remove(CInt(args(1)))
                Case Hash._IS_INPUT_DISABLED
                    Return Not UsingController
                Case Hash.GET_GROUND_Z_FOR_3D_COORD
                    ' Every coordinate gets the same ground height GroundZ, so the world is flat;
                    ' the game gives the terrain height below the coordinate.
                    DirectCast(args(3), OutputArgument).Result = GroundZ
                    Return True
                Case Hash.IS_ENTITY_IN_AIR
                    Return ent.Position.Z > GroundZ + If(TypeOf ent Is Ped, PedHeight, 0) + 0.2
                Case Hash.APPLY_DAMAGE_TO_PED
                    ent.Health -= CInt(args(1))
                Case Hash.APPLY_FORCE_TO_ENTITY
                    ent.Velocity += New Vector3(CSng(args(2)), CSng(args(3)), CSng(args(4)))
                Case Hash.IS_EXPLOSION_IN_SPHERE
                    Dim centre As New Vector3(CSng(args(1)), CSng(args(2)), CSng(args(3)))
                    Return Explosions.Any(Function(x) Now.Subtract(x.Time).TotalSeconds < 5 AndAlso x.Position.DistanceTo(centre) <= CSng(args(4)))
                Case Hash.GET_NUMBER_OF_FIRES_IN_RANGE
                    Dim centre As New Vector3(CSng(args(0)), CSng(args(1)), CSng(args(2)))
                    Return Fires.Where(Function(f) f.DistanceTo(centre) <= CSng(args(3))).Count()
                Case Hash.GET_ENTITY_BONE_INDEX_BY_NAME
                    Return ent.Bones.Keys.ToList().IndexOf(CStr(args(1)))
                Case Hash.GET_WORLD_POSITION_OF_ENTITY_BONE
                    Dim index As Integer = CInt(args(1))
                    If index < 0 OrElse index >= ent.Bones.Count Then Return Vector3.Zero
                    Return ent.GetOffsetInWorldCoords(ent.Bones.Values(index))
                Case Hash.TASK_PLAY_ANIM
                    ent.Anims(AnimKey(args)) = New AnimState With {.Time = CSng(args(7)), .Looped = (CInt(args(6)) And 1) = 1}
                Case Hash.STOP_ANIM_TASK
                    ent.Anims.Remove(AnimKey(args))
                Case Hash.IS_ENTITY_PLAYING_ANIM
                    Return ent.Anims.ContainsKey(AnimKey(args))
                Case Hash.SET_ENTITY_ANIM_SPEED
                    If ent.Anims.ContainsKey(AnimKey(args)) Then ent.Anims(AnimKey(args)).Speed = CSng(args(3))
                Case Hash.GET_ENTITY_ANIM_CURRENT_TIME
                    If ent.Anims.ContainsKey(AnimKey(args)) Then Return ent.Anims(AnimKey(args)).Time
                    Return 0.0F
                Case Hash.SET_ENTITY_ANIM_CURRENT_TIME
                    If ent.Anims.ContainsKey(AnimKey(args)) Then ent.Anims(AnimKey(args)).Time = CSng(args(3))
                Case Hash.GET_SOUND_ID
                    nextSoundId += 1
                    Return nextSoundId
                Case Hash.PLAY_SOUND_FROM_ENTITY
                    Sounds.Add(CStr(args(1)))
                Case Hash.SET_TIMECYCLE_MODIFIER
                    TimeCycle = CStr(args(0))
                Case Hash.SET_TIMECYCLE_MODIFIER_STRENGTH
                    TimeCycleStrength = CSng(args(0))
                Case Hash.CLEAR_TIMECYCLE_MODIFIER
                    TimeCycle = ""
                Case Hash.GET_CURRENT_PED_WEAPON
                    DirectCast(args(1), OutputArgument).Result = CInt(DirectCast(ent, Ped).Weapons.Current.Hash)
                    Return True
                Case Hash.GET_WEAPONTYPE_GROUP
                    ' A group is found only for a weapon that some ped here is currently holding,
                    ' and any other weapon gives 0, whereas the game knows the group of every
                    ' weapon type.
                    Dim weapon As Weapon = (From p In Entities.OfType(Of Ped)() Where p.Weapons.Current.Hash = CInt(args(0)) Select p.Weapons.Current).FirstOrDefault()
                    Return If(weapon Is Nothing, 0, CInt(weapon.Group))
                Case Hash.GET_FOLLOW_PED_CAM_VIEW_MODE
                    Return CamViewMode
                Case Hash.GET_TIME_SINCE_LAST_DEATH
                    Return TimeSinceLastDeath
                Case Hash.GET_TIME_SINCE_LAST_ARREST
                    Return TimeSinceLastArrest
                Case Hash.HAS_WEAPON_ASSET_LOADED
                    ' The asset counts as loaded at once, whereas the game streams weapon assets
                    ' in and can answer False until they arrive.
                    Return True
                Case Hash._ADD_TEXT_COMPONENT_STRING
                    textPending = CStr(args(0))
                Case Hash._DRAW_TEXT
                    DrawnText.Add(textPending)
            End Select
            ' Natives not handled above change nothing and give Nothing, where the game would act
            ' on them or return a real value.
            Return Nothing
        End Function

    End Class

End Namespace
