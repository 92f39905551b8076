Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

''' <summary>
''' Helpers shared by the script, its menu and the activation check: input, entities, animations, screen
''' effects, sounds, melee, screen settings and the log.
''' </summary>
Public Module THelper

#Region "Input"

    ''' <summary>
    ''' The game's control indices.
    ''' </summary>
    Public Enum controls
        INPUT_SPRINT = 21
        INPUT_JUMP = 22
        INPUT_ENTER = 23
        INPUT_ATTACK = 24
        INPUT_AIM = 25
        INPUT_PHONE = 27
        INPUT_MOVE_UP_ONLY = 32
        INPUT_MOVE_DOWN_ONLY = 33
        INPUT_MOVE_LEFT_ONLY = 34
        INPUT_MOVE_RIGHT_ONLY = 35
        INPUT_SELECT_WEAPON = 37
        INPUT_PICKUP = 38
        INPUT_COVER = 44
        INPUT_RELOAD = 45
        INPUT_TALK = 46
        INPUT_CONTEXT = 51
        INPUT_VEH_EXIT = 75
        INPUT_VEH_NEXT_RADIO = 81
        INPUT_VEH_PREV_RADIO = 82
        INPUT_VEH_RADIO_WHEEL = 85
        INPUT_MELEE_ATTACK_LIGHT = 140
        INPUT_PARACHUTE_DEPLOY = 144
        INPUT_PARACHUTE_DETACH = 145
        INPUT_SELECT_WEAPON_UNARMED = 157
        INPUT_SELECT_WEAPON_MELEE = 158
        INPUT_SELECT_WEAPON_HANDGUN = 159
        INPUT_SELECT_WEAPON_SHOTGUN = 160
        INPUT_SELECT_WEAPON_SMG = 161
        INPUT_SELECT_WEAPON_AUTO_RIFLE = 162
        INPUT_SELECT_WEAPON_SNIPER = 163
        INPUT_SELECT_WEAPON_HEAVY = 164
        INPUT_SELECT_WEAPON_SPECIAL = 165
        INPUT_CELLPHONE_UP = 172
        INPUT_CELLPHONE_DOWN = 173
        INPUT_FRONTEND_PAUSE = 199
        INPUT_INTERACTION_MENU = 244
    End Enum

    Public Function isButtonPressed(ByVal control As controls) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_CONTROL_PRESSED, 0, CInt(control))
    End Function

    ''' <summary>
    ''' Also true while the control is disabled, since the menu disables some controls and still reads them.
    ''' </summary>
    Public Function isButtonJustPressed(ByVal control As controls) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_CONTROL_JUST_PRESSED, 0, CInt(control)) OrElse
            Native.Function.Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_JUST_PRESSED, 0, CInt(control))
    End Function

    ''' <summary>
    ''' Disables or enables a control for this frame.
    ''' </summary>
    Public Sub toggleControl(ByVal control As controls, ByVal bEnable As Boolean)
        If bEnable Then
            Native.Function.Call(Hash.ENABLE_CONTROL_ACTION, 0, CInt(control), True)
        Else
            Native.Function.Call(Hash.DISABLE_CONTROL_ACTION, 0, CInt(control), True)
        End If
    End Sub

    ''' <summary>
    ''' The game's own controls that the menu's up and down keys would also trigger (the phone).
    ''' </summary>
    Public Sub toggleMenuControl(ByVal bEnable As Boolean)
        toggleControl(controls.INPUT_PHONE, bEnable)
        toggleControl(controls.INPUT_CELLPHONE_UP, bEnable)
        toggleControl(controls.INPUT_CELLPHONE_DOWN, bEnable)
    End Sub

    Public Function usingController() As Boolean
        ' The game reports input group 2 as disabled while keyboard and mouse are in use.
        Return Not Native.Function.Call(Of Boolean)(Hash._IS_INPUT_DISABLED, 2)
    End Function

    Public Function _iskeyPressed(ByVal key As Keys) As Boolean
        Return Game.IsKeyPressed(key)
    End Function

#End Region

#Region "Entities and maths"

    Public Function Exists(ByVal ent As Entity) As Boolean
        Return ent IsNot Nothing AndAlso ent.Exists()
    End Function

    Public Function isPed(ByVal ent As Entity) As Boolean
        Return TypeOf ent Is Ped
    End Function

    Public Function isVehicle(ByVal ent As Entity) As Boolean
        Return TypeOf ent Is Vehicle
    End Function

    ''' <summary>
    ''' Unit direction of a rotation in degrees (pitch X, heading Z).
    ''' </summary>
    Public Function RotationToDirection(ByVal rotation As Vector3) As Vector3
        Dim z As Double = rotation.Z * System.Math.PI / 180
        Dim x As Double = rotation.X * System.Math.PI / 180
        Dim horizontal As Double = System.Math.Abs(System.Math.Cos(x))
        Return New Vector3(CSng(-System.Math.Sin(z) * horizontal), CSng(System.Math.Cos(z) * horizontal), CSng(System.Math.Sin(x)))
    End Function

    ''' <summary>
    ''' Heading in degrees, 0 to 360, that faces the direction on the ground plane.
    ''' </summary>
    Public Function directionToHeading(ByVal direction As Vector3) As Double
        Return (System.Math.Atan2(-direction.X, direction.Y) * 180 / System.Math.PI + 360) Mod 360
    End Function

    Public Function getGroundPos(ByVal position As Vector3) As Vector3
        Dim groundZ As New OutputArgument()
        Native.Function.Call(Hash.GET_GROUND_Z_FOR_3D_COORD, position.X, position.Y, position.Z, groundZ, False)
        Return New Vector3(position.X, position.Y, groundZ.GetResult(Of Single)())
    End Function

    ''' <summary>
    ''' In the air, and more than height above the ground.
    ''' </summary>
    Public Function isEntInAir(ByVal ent As Entity, ByVal height As Double) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_ENTITY_IN_AIR, ent) AndAlso ent.Position.Z - getGroundPos(ent.Position).Z > height
    End Function

    Public Sub setEntityProofs(ByVal ent As Entity, ByVal bBullet As Boolean, ByVal bFire As Boolean, ByVal bExplosion As Boolean, ByVal bCollision As Boolean,
                               ByVal bMelee As Boolean, ByVal bSteam As Boolean, ByVal bUnknown As Boolean, ByVal bDrown As Boolean)
        Native.Function.Call(Hash.SET_ENTITY_PROOFS, ent, bBullet, bFire, bExplosion, bCollision, bMelee, bSteam, bUnknown, bDrown)
    End Sub

    Public Sub damagePed(ByVal ped As Ped, ByVal amount As Integer, ByVal bArmourFirst As Boolean)
        Native.Function.Call(Hash.APPLY_DAMAGE_TO_PED, ped, amount, bArmourFirst)
    End Sub

    ''' <summary>
    ''' Whether an explosion of any type is going on within radius of the position.
    ''' </summary>
    Public Function realExplosionInArea(ByVal position As Vector3, ByVal radius As Double) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_EXPLOSION_IN_SPHERE, -1, position.X, position.Y, position.Z, radius)
    End Function

    ''' <summary>
    ''' World position of the entity's bone, or Vector3.Zero when it has no bone of that name.
    ''' </summary>
    Public Function getEntityBoneCoord(ByVal ent As Entity, ByVal boneName As String) As Vector3
        Dim boneIndex As Integer = Native.Function.Call(Of Integer)(Hash.GET_ENTITY_BONE_INDEX_BY_NAME, ent, boneName)
        If boneIndex = -1 Then Return Vector3.Zero
        Return Native.Function.Call(Of Vector3)(Hash.GET_WORLD_POSITION_OF_ENTITY_BONE, ent, boneIndex)
    End Function

    Public Sub draw3dLine(ByVal fromPos As Vector3, ByVal toPos As Vector3, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal a As Integer)
        Native.Function.Call(Hash.DRAW_LINE, fromPos.X, fromPos.Y, fromPos.Z, toPos.X, toPos.Y, toPos.Z, r, g, b, a)
    End Sub

#End Region

#Region "Animations"

    Public Enum animFlags
        normal = 0
        [repeat] = 1
    End Enum

    Public Class TAnimDict
        Public dict As String

        Public Sub New(ByVal sDict As String, ByVal bRequest As Boolean)
            dict = sDict
            If bRequest Then Native.Function.Call(Hash.REQUEST_ANIM_DICT, sDict)
        End Sub
    End Class

    Private lastAnimPlayTime As Date = Date.MinValue

    ''' <summary>
    ''' Plays the animation on the ped (the player when none is given) from startPhase, a fraction of the
    ''' animation.
    ''' </summary>
    Public Sub anim_playPedAnim(ByVal dict As String, ByVal anim As String, ByVal blendSpeed As Double, ByVal flags As animFlags, ByVal bLockPosition As Boolean,
                                Optional ByVal ped As Ped = Nothing, Optional ByVal startPhase As Double = 0)
        If ped Is Nothing Then ped = Game.Player.Character
        Native.Function.Call(Hash.TASK_PLAY_ANIM, ped, dict, anim, blendSpeed, -blendSpeed, -1, CInt(flags), startPhase, bLockPosition, bLockPosition, bLockPosition)
        lastAnimPlayTime = Now
    End Sub

    Public Sub anim_stopPedAnim(ByVal dict As String, ByVal anim As String, ByVal blendOutSpeed As Double, Optional ByVal ped As Ped = Nothing)
        If ped Is Nothing Then ped = Game.Player.Character
        Native.Function.Call(Hash.STOP_ANIM_TASK, ped, dict, anim, blendOutSpeed)
    End Sub

    Public Function anim_isPlayingPedAnim(ByVal dict As String, ByVal anim As String, ByVal taskFlag As Integer, Optional ByVal ped As Ped = Nothing) As Boolean
        If ped Is Nothing Then ped = Game.Player.Character
        Return Native.Function.Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, ped, dict, anim, taskFlag)
    End Function

    Public Sub anim_setAnimSpeed(ByVal dict As String, ByVal anim As String, ByVal speed As Double, Optional ByVal ped As Ped = Nothing)
        If ped Is Nothing Then ped = Game.Player.Character
        Native.Function.Call(Hash.SET_ENTITY_ANIM_SPEED, ped, dict, anim, speed)
    End Sub

    ''' <summary>
    ''' Milliseconds since anim_playPedAnim last played an animation.
    ''' </summary>
    Public Function timeSinceLastAnimPlay() As Double
        Return Now.Subtract(lastAnimPlayTime).TotalMilliseconds
    End Function

#End Region

#Region "Screen effects"

    Public Sub changeTimeCycle(ByVal name As String, ByVal strength As Double)
        Native.Function.Call(Hash.SET_TIMECYCLE_MODIFIER, name)
        setTimeCycleForce(strength)
    End Sub

    Public Sub setTimeCycleForce(ByVal strength As Double)
        Native.Function.Call(Hash.SET_TIMECYCLE_MODIFIER_STRENGTH, strength)
    End Sub

    Public Sub clearTimeCycle()
        Native.Function.Call(Hash.CLEAR_TIMECYCLE_MODIFIER)
    End Sub

    Public Sub ptfx_requestAsset(ByVal asset As String)
        Native.Function.Call(Hash.REQUEST_NAMED_PTFX_ASSET, asset)
    End Sub

    Public Sub ptfx_triggerOnEntity(ByVal ent As Entity, ByVal effect As String, ByVal asset As String, ByVal offset As Vector3, ByVal rotation As Vector3, ByVal scale As Double)
        Native.Function.Call(Hash._SET_PTFX_ASSET_NEXT_CALL, asset)
        Native.Function.Call(Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, effect, ent, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, scale, False, False, False)
    End Sub

#End Region

#Region "Sounds"

    Public Sub getSoundID(ByRef id As Integer)
        id = Native.Function.Call(Of Integer)(Hash.GET_SOUND_ID)
    End Sub

    Public Sub releaseSoundID(ByVal id As Integer, ByVal bStop As Boolean)
        If bStop Then Native.Function.Call(Hash.STOP_SOUND, id)
        Native.Function.Call(Hash.RELEASE_SOUND_ID, id)
    End Sub

    ''' <summary>
    ''' Plays a game sound from the entity; id -1 plays it without keeping an id.
    ''' </summary>
    Public Sub playSoundFromEntity(ByVal id As Integer, ByVal sound As String, ByVal ent As Entity, ByVal soundSet As String)
        Native.Function.Call(Hash.PLAY_SOUND_FROM_ENTITY, id, sound, ent, soundSet, False, 0)
    End Sub

    ''' <summary>
    ''' Plays a sound file through Windows Media Player. The volume is volumeCoef of maxVolume, falling
    ''' linearly to 0 at range from the gameplay camera; with bAutoStop it stops after maxDurationMs.
    ''' </summary>
    Public Sub play3DSound(ByVal sFile As String, ByVal position As Vector3, ByVal bLoop As Boolean, ByVal bAutoStop As Boolean, ByVal volumeCoef As Double,
                           ByVal range As Double, ByVal maxDurationMs As Integer, ByVal maxVolume As Integer)
        Dim distanceCoef As Double = System.Math.Max(0, 1 - GameplayCamera.Position.DistanceTo(position) / range)
        Dim player As Object = CreateObject("WMPlayer.OCX")
        player.settings.volume = CInt(maxVolume * volumeCoef * distanceCoef)
        player.settings.setMode("loop", bLoop)
        player.URL = IO.Path.GetFullPath(sFile)
        player.controls.play()
        If bAutoStop Then Threading.Tasks.Task.Delay(maxDurationMs).ContinueWith(Sub(t) player.controls.stop())
    End Sub

#End Region

#Region "Melee"

    Private Const meleeDamage As Integer = 50
    Private Const meleeHitForce As Single = 5

    ''' <summary>
    ''' The attacks handleMelee sets up, each running one until it sets bEnded.
    ''' </summary>
    Public meleeAttacks As New List(Of TMeleeAttack)
    ''' <summary>
    ''' What the running attack has already hit.
    ''' </summary>
    Public meleeAttacksVictims As New List(Of Entity)
    Private nearbyPeds As New List(Of Ped)
    Private nearbyVehicles As New List(Of Vehicle)

    Public Class TMeleeAttack
        Public anim As String
        ''' <summary>Blend speed of the animation.</summary>
        Public startSpeed As Double
        ''' <summary>Fractions of the animation: where it starts, hits and ends.</summary>
        Public startTime As Double
        Public hitTime As Double
        Public endTime As Double
        Public playSpeed As Double
        ''' <summary>Push direction; X and Y are taken relative to the attacker.</summary>
        Public hitDir As Vector3
        Public hitForceCoef As Double
        ''' <summary>Milliseconds without the animation playing before the attack gives up.</summary>
        Public timeOut As Integer
        Public bDamageCars As Boolean
        Public extraAttackerPush As Double
        Public radius As Double
        Public bEnded As Boolean = True

        Private attacker As Ped
        Private animDict As TAnimDict
        Private target As Entity
        Private bHitDone As Boolean
        Private lastPlayingTime As Date

        Public Sub New(ByVal pAttacker As Ped)
            attacker = pAttacker
        End Sub

        Public Sub setAnimSet(ByVal dict As String)
            animDict = New TAnimDict(dict, True)
        End Sub

        ''' <summary>
        ''' Turns the attacker to the target plus offset, when there is a target, and starts the animation.
        ''' </summary>
        Public Sub attack(ByVal pTarget As Entity, ByVal offset As Vector3)
            target = pTarget
            If Exists(target) Then attacker.Heading = CSng(directionToHeading(target.Position + offset - attacker.Position))
            bEnded = False
            bHitDone = False
            meleeAttacksVictims.Clear()
            anim_playPedAnim(animDict.dict, anim, startSpeed, animFlags.normal, False, attacker, startTime)
            anim_setAnimSpeed(animDict.dict, anim, playSpeed, attacker)
            lastPlayingTime = Now
        End Sub

        Friend Sub tick()
            If bEnded Then Return

            If anim_isPlayingPedAnim(animDict.dict, anim, 3, attacker) Then
                lastPlayingTime = Now
                anim_setAnimSpeed(animDict.dict, anim, playSpeed, attacker)

                Dim animTime As Double = Native.Function.Call(Of Single)(Hash.GET_ENTITY_ANIM_CURRENT_TIME, attacker, animDict.dict, anim)

                If Not bHitDone AndAlso animTime >= hitTime Then hit()

                If animTime >= endTime Then
                    anim_stopPedAnim(animDict.dict, anim, startSpeed, attacker)
                    bEnded = True
                End If
            ElseIf Now.Subtract(lastPlayingTime).TotalMilliseconds > timeOut Then
                bEnded = True
            End If
        End Sub

        ''' <summary>
        ''' Damages and pushes the target and what stands within radius in front of the attacker, each once.
        ''' </summary>
        Private Sub hit()
            bHitDone = True

            Dim forward As Vector3 = RotationToDirection(attacker.Rotation)
            Dim push As Vector3 = (attacker.GetOffsetInWorldCoords(hitDir) - attacker.Position) * CSng(hitForceCoef) * meleeHitForce
            Dim victims As New List(Of Entity)

            If Exists(target) Then victims.Add(target)
            victims.AddRange(World.GetNearbyEntities(attacker.Position, radius))

            For Each victim As Entity In victims
                Dim toVictim As Vector3 = victim.Position - attacker.Position
                Dim inFront As Boolean = toVictim.X * forward.X + toVictim.Y * forward.Y > 0

                If victim Is attacker OrElse meleeAttacksVictims.Contains(victim) OrElse Not (inFront OrElse victim Is target) Then Continue For
                If Not (isPed(victim) OrElse (bDamageCars AndAlso isVehicle(victim))) Then Continue For

                meleeAttacksVictims.Add(victim)
                If isPed(victim) Then damagePed(CType(victim, Ped), meleeDamage, False) Else victim.Health -= meleeDamage
                pushEntity(victim, push)
            Next

            pushEntity(attacker, forward * CSng(extraAttackerPush * 0.01))
        End Sub
    End Class

    Private Sub pushEntity(ByVal ent As Entity, ByVal force As Vector3)
        Native.Function.Call(Hash.APPLY_FORCE_TO_ENTITY, ent, 1, force.X, force.Y, force.Z, 0, 0, 0, 0, False, True, True, False, True)
    End Sub

    ''' <summary>
    ''' Advances the running attacks.
    ''' </summary>
    Public Sub meleeAttacksTick()
        For Each attack As TMeleeAttack In meleeAttacks
            attack.tick()
        Next
    End Sub

    ''' <summary>
    ''' Refreshes the peds and vehicles within radius of the ped that getTargetedEntity chooses from.
    ''' </summary>
    Public Sub reloadEntitiesAround(ByVal ped As Ped, ByVal radius As Double, ByVal bPeds As Boolean, ByVal bVehicles As Boolean)
        nearbyPeds.Clear()
        nearbyVehicles.Clear()
        If bPeds Then nearbyPeds.AddRange(World.GetNearbyPeds(ped.Position, radius).Where(Function(p) p IsNot ped))
        If bVehicles Then nearbyVehicles.AddRange(World.GetNearbyVehicles(ped.Position, radius))
    End Sub

    ''' <summary>
    ''' The nearest of the entities found by reloadEntitiesAround that the source ped (the player when none is
    ''' given) faces, within 45 degrees and maxDistance; Nothing when there is none.
    ''' </summary>
    Public Function getTargetedEntity(ByVal source As Ped, ByVal maxDistance As Double, ByVal bPeds As Boolean, ByVal bVehicles As Boolean,
                                      ByVal bOnlyAlive As Boolean, ByVal ignore As Entity) As Entity
        If source Is Nothing Then source = Game.Player.Character

        Dim candidates As New List(Of Entity)
        If bPeds Then candidates.AddRange(nearbyPeds)
        If bVehicles Then candidates.AddRange(nearbyVehicles)

        Dim forward As Vector3 = RotationToDirection(source.Rotation)
        Dim best As Entity = Nothing
        Dim bestDistance As Double = maxDistance

        For Each ent As Entity In candidates
            If Not Exists(ent) OrElse ent Is source OrElse ent Is ignore OrElse (bOnlyAlive AndAlso Not ent.IsAlive) Then Continue For

            Dim toEnt As Vector3 = ent.Position - source.Position
            toEnt.Z = 0
            Dim distance As Double = toEnt.Length()

            If distance <= bestDistance AndAlso distance > 0 AndAlso (toEnt.X * forward.X + toEnt.Y * forward.Y) / distance > System.Math.Cos(System.Math.PI / 4) Then
                best = ent
                bestDistance = distance
            End If
        Next

        Return best
    End Function

#End Region

#Region "Settings and log"

    Private screenHeightCoef As Double = 1
    Private screenWidthCoef As Double = 1
    Private bUseCustomScreenCoef As Boolean = False

    Public Function getScreenHeightCoef() As Double
        Return screenHeightCoef
    End Function

    Public Function getScreenwidthCoef() As Double
        Return screenWidthCoef
    End Function

    Public Sub setScreenHeightCoef(ByVal value As Double)
        screenHeightCoef = value
    End Sub

    Public Sub setScreenWidthCoef(ByVal value As Double)
        screenWidthCoef = value
    End Sub

    Public Sub setbUseCustomScreenCoef(ByVal value As Boolean)
        bUseCustomScreenCoef = value
    End Sub

    ''' <summary>
    ''' Appends the line to scripts\&lt;assembly name&gt;.log (or starts the log anew with bOverwrite) and shows
    ''' it as a notice and/or a subtitle.
    ''' </summary>
    Public Sub logMsg(ByVal sMsg As String, Optional ByVal bNotify As Boolean = False, Optional ByVal bSubtitle As Boolean = False, Optional ByVal bOverwrite As Boolean = False)
        Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & sMsg & Environment.NewLine
        Dim logFile As String = ".\scripts\" & Reflection.Assembly.GetExecutingAssembly().GetName().Name & ".log"

        If bOverwrite Then IO.File.WriteAllText(logFile, line) Else IO.File.AppendAllText(logFile, line)
        If bNotify Then UI.Notify(sMsg)
        If bSubtitle Then UI.ShowSubtitle(sMsg)
    End Sub

#End Region

End Module
