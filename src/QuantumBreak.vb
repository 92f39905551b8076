' Runs a GTA V time-stop mode for the player. While it is active, the world runs at a slowed
' Game.TimeScale and the script moves, turns and animates the player, and fires for them, at a
' compensating rate, so the player keeps acting near normal speed. onTick waits for the one-time
' delayed setup in LoadFiles, services the menu, advances the shared tickCounter and then calls
' timeStopTick. timeStopTick does the per-tick work and hands off to handleMelee, handleShooting,
' findWeaponProp and the nested TrackedEntity and TimedExplosive helpers. toggleTimeStop is the
' one switch for entering and leaving the mode, and it resets the shared entity lists, explosive
' lists and scripted camera on every call. Periodic jobs test tickCounter with "Mod N = 0" as
' coarse timers, and settings chosen in the menu are written back to ini files at once.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Windows.Forms

Public Class QuantumBreak
    Inherits Script

    ''' <summary>
    ''' Only seeds fields here. All game-dependent setup waits for LoadFiles, which uses startTime
    ''' to hold off until 200 ms after construction.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        scriptTitle = "Quantum Break v1.0"
        scriptId = "quantumbreak"
        scriptCode = "xxxxxxxxxx"
        reservedText = ""
        lastMenuCheck = Now
        menuKey = Keys.N
        menuKeyTwo = Keys.LControlKey
        tickStep = 5
        needsInit = True
        tickCounter = 0
        currentAnim = ""
        genericAnimDict = Nothing
        scriptCamera = Nothing
        proofsActive = False
        timeStopActive = False
        handleList = New List(Of Integer)
        startTime = Now
    End Sub

    ''' <summary>
    ''' Holds a velocity snapshot of a nearby entity, used during time stop to put velocities back
    ''' when the world is slowed further. resetVel marks that a fresh snapshot exists.
    ''' resetVelInSlowMo marks that the snapshot was just reapplied in a slowdown, so the next
    ''' snapshot pass reapplies it once more instead of sampling.
    ''' </summary>
    Private Class TrackedEntity

        Public ent As Entity = Nothing
        Public velocity As Vector3
        Public resetVel As Boolean = False
        Public resetVelInSlowMo As Boolean = False

        ''' <summary>
        ''' Construction registers the instance in the shared trackedEntities list, so callers just
        ''' use New and discard the reference. The entity's Velocity is read at once, so e must not
        ''' be Nothing.
        ''' </summary>
        Public Sub New(ByVal e As Entity)

            ent = e
            velocity = ent.Velocity

            trackedEntities.Add(Me)
        End Sub

    End Class

    ''' <summary>
    ''' Takes over thrown explosive props found near the player during time stop and detonates them
    ''' by script. Type 0 explodes 8000 ms after being found. Type 1, the model matching
    ''' proximityModel, waits 3000 ms, arms when a ped comes close and explodes 1000 ms after
    ''' arming.
    ''' </summary>
    Private Class TimedExplosive

        Public obj As Prop = Nothing
        Public [type] As Short
        Private createdTime As Date
        Private armed As Boolean = False

        ''' <summary>
        ''' The instance adds itself to explosives only when the prop exists and no tracked
        ''' explosive already has the same handle. This lets the periodic rescan in timeStopTick
        ''' construct one for every nearby prop without creating duplicates.
        ''' </summary>
        Public Sub New(ByVal pObj As Prop)

            obj = pObj

            If Exists(obj) Then

                For Each v As TimedExplosive In explosives

                    ' A stale entry whose prop is gone may throw while being compared; such an
                    ' entry is just skipped.
                    Try
                        If Exists(v.obj) AndAlso v.obj.Handle = obj.Handle Then Return
                    Catch ex As Exception

                    End Try
                Next

                ' The countdown starts when the scan first picks up the prop, not when the prop
                ' was thrown.
                createdTime = Now

                If obj.Model.Hash = proximityModel Then
                    [type] = 1
                Else
                    [type] = 0
                End If

                explosives.Add(Me)
            End If
        End Sub

        ''' <summary>
        ''' timeStopTick calls this once per tick, walking the list from end to start. Removal goes
        ''' through the exception path: explode throws after detonating, and the Catch drops the
        ''' instance from explosives. Any other failure, such as a vanished prop, removes it the
        ''' same way.
        ''' </summary>
        Public Sub tick()

            Try
                If [type] = 0 Then

                    If Now.Subtract(createdTime).TotalMilliseconds > 8000 Then
                        explode()
                    End If

                Else
                    If Not armed Then

                        If Now.Subtract(createdTime).TotalMilliseconds > 3000 Then

                            ' tickCounter moves by 5 per tick and wraps after 1000, so this
                            ' proximity probe runs about once every 20 ticks.
                            If tickCounter Mod 100 = 0 Then

                                For Each nearbyPed In World.GetNearbyPeds(obj.Position, 3)

                                    If Exists(nearbyPed) Then

                                        ' A ped in a vehicle anywhere within the 3-unit search
                                        ' triggers the mine, but a ped on foot must be closer than
                                        ' 2 units.
                                        If Exists(nearbyPed.CurrentVehicle) OrElse nearbyPed.Position.DistanceTo(obj.Position) < 2 Then
                                            explode()
                                            ' Arming returns here; one more ped must not set it off.
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Else
                        ' explode reset createdTime when it armed the mine, so this counts 1000 ms
                        ' from the arming moment.
                        If Now.Subtract(createdTime).TotalMilliseconds > 1000 Then explode()

                    End If
                End If
            Catch ex As Exception

                explosives.Remove(Me)
            End Try
        End Sub

        ''' <summary>
        ''' For type 1, the first call only arms the mine, restamps the time and returns normally.
        ''' Only a real detonation reaches the end of this method. The prop is then moved away, and
        ''' the deliberate exception ends the instance through the Catch in tick.
        ''' </summary>
        Private Sub explode()

            If [type] = 0 Then
                World.AddExplosion(obj.GetOffsetInWorldCoords(Vector3.Zero), ExplosionType.Grenade, 1, 1)
            Else
                If [type] = 1 Then

                    If armed Then
                        World.AddExplosion(obj.GetOffsetInWorldCoords(Vector3.Zero), ExplosionType.StickyBomb, 1, 1)

                    Else
                        armed = True
                        createdTime = Now

                        Return
                    End If
                End If
            End If

            If Exists(obj) Then
                ' Moves the prop to a randomized distant position, WorldDown.Around(20) scaled by
                ' 500, instead of deleting it.
                obj.Position = Vector3.WorldDown.Around(20) * 500
            End If

            ' Nothing reads the message text; the throw exists only to reach the Catch in tick.
            Throw New Exception("done")
        End Sub

    End Class

#Region "Declarations"

    ''' <summary>
    ''' The dictionary of the current movement anim. timeStopTick reassigns it each tick to
    ''' genericAnimDict or strafeAnimDict, and it is also used when stopping the previous anim.
    ''' </summary>
    Private currentAnimDict As THelper.TAnimDict

    Private genericAnimDict As THelper.TAnimDict
    Private strafeAnimDict As THelper.TAnimDict
    Private needsInit As Boolean = True
    Private proofsActive As Boolean
    Private timeStopActive As Boolean
    Private scriptCamera As Camera
    Private menuKey As Keys
    Private menuKeyTwo As Keys
    Private settingsIni As CustomIniFile
    Private sharedIni As CustomIniFile
    Private tickStep As Short
    Private currentAnim As String
    Public mMenu As TMenu
    Private reservedText As String
    Private scriptId As String
    Private scriptTitle As String

    Private scriptCode As String

    ''' <summary>
    ''' A shared coarse timer that goes up by tickStep each tick and resets to 0 once above 1000. It
    ''' runs 5, 10, … 1000, 0 over 201 ticks, so a test like Mod 200 = 0 fires six times per cycle,
    ''' with 1000 and 0 on back-to-back ticks.
    ''' </summary>
    Private Shared tickCounter As Short
    Private lastMenuCheck As Date

    ''' <summary>
    ''' Stamped on every tick that time stop passes its exit checks. The player keeps the proofs set
    ''' in timeStopTick until 1000 ms after the last stamp.
    ''' </summary>
    Private lastTimeStopTick As Date
    ''' <summary>
    ''' Set by aim, shoot and reload input. For 500 ms after this stamp, timeStopTick raises the
    ''' time scale to 0.5.
    ''' </summary>
    Private lastActionTime As Date
    Private lastShotTime As Date
    Private lastEffectTime As Date
    Private startTime As Date
    Private Shared rng As Random

    Private handleList As List(Of Integer)
    ''' <summary>
    ''' Set by jump and by a manual reload. For 2000 ms afterwards, scripted movement and ground
    ''' holding are suspended.
    ''' </summary>
    Private lastMoveActionTime As Date
    Private moveSpeed As Double = 0
    ''' <summary>
    ''' Tracks the unnamed native that is set to 1 during slowdowns and sprinting. It goes back to 0
    ''' once 3000 ms pass without either one renewing effectFlagStart.
    ''' </summary>
    Private effectFlagActive As Boolean = False
    Private effectFlagStart As Date
    ''' <summary>
    ''' Rebuilt from nearby entities at intervals in timeStopTick and cleared on every toggle. It is
    ''' shared so TrackedEntity's constructor can add itself.
    ''' </summary>
    Private Shared trackedEntities As New List(Of TrackedEntity)
    ''' <summary>
    ''' Shared for the same reason as trackedEntities. TimedExplosive adds itself, then removes
    ''' itself on detonation or error.
    ''' </summary>
    Private Shared explosives As New List(Of TimedExplosive)
    ''' <summary>
    ''' A shuffled order of meleeAttacks. Each new melee takes the head, and the queue is refilled
    ''' only when empty.
    ''' </summary>
    Private meleeQueue As New List(Of THelper.TMeleeAttack)
    Private currentMelee As THelper.TMeleeAttack = Nothing
    ''' <summary>
    ''' The game time scale applied on the previous tick. A melee cannot start while it is 0.5.
    ''' </summary>
    Private lastTimeScale As Double = 0.1
    ''' <summary>
    ''' Base strength of the time-cycle effect during time stop. timeStopTick adds the fading boost
    ''' and the positive part of the pulse to it.
    ''' </summary>
    Private timeCycleStrength As Double = 0.7
    Private timeCycleBoost As Double = 0.5
    Private timeCyclePulse As Double = 0

    ''' <summary>
    ''' timeCyclePulse swings between about -1 and this maximum, moving 0.01 per tick. Negative
    ''' values count as 0 when applied, so only a short stretch of each swing strengthens the
    ''' effect.
    ''' </summary>
    Private timeCyclePulseMax As Double = 0.2
    Private timeCyclePulseStep As Double = 0.01
    Private breathSoundId As Integer = -1
    ''' <summary>
    ''' Extra heading in degrees on top of the camera heading. It is set to ±35 for sprint turns,
    ''' and headingOffset closes 10% of the gap to it each tick.
    ''' </summary>
    Private headingOffsetTarget As Double = 0
    Private headingOffset As Double = 0
    Private messageLines As New List(Of String)

    Private messageKeys As New List(Of String)

    Private lastMessageTime As Date
    Private messageDuration As Short = 1000
    Private messageQueue As New List(Of String)
    Private fireStartTime As Date
    Private explosionStartTime As Date
    ''' <summary>
    ''' Model hashes compared with Prop.Model.Hash to pick explosive props out of the nearby-prop
    ''' scan.
    ''' </summary>
    Private Shared proximityModel As Integer = 1876445962
    Private Shared timedModel As Integer = 290600267
    Private showBetaWarning As Boolean = True
    Private betaWarningVisible As Boolean = False
    Private modEnabled As Boolean = False
    ''' <summary>
    ''' Only 0.1 and 0.2 pass validateTimeScale, and the menu toggles between those two.
    ''' </summary>
    Private desiredTimeScale As Double = 0.1

    Private timeStopKey As Keys = Keys.T

    Private aimTarget As Vector3
    Private fireInterval As Double = 200
    ''' <summary>
    ''' Cached prop of the weapon attached to the player. findWeaponProp refreshes it, and it is
    ''' used to compare the weapon's direction with the camera's.
    ''' </summary>
    Private weaponProp As Prop = Nothing
    Private lastWeaponType As Integer

    Private weaponPropCheckTime As Date
    ''' <summary>
    ''' When time stop last ended. For 1000 ms after this, the inactive branch of timeStopTick keeps
    ''' stopping movement anims.
    ''' </summary>
    Private timeStopEndTime As Date
    Private startSounds As New List(Of String)
    Private stopSound As String = ".\scripts\Quantum Break files\off.mp3"

#End Region

    ''' <summary>
    ''' This id is both the key the script answers to in the shared menu ini and the name of the
    ''' file written in LoadFiles.
    ''' </summary>
    Private Function getScriptname() As String
        Return scriptId
    End Function

    ''' <summary>
    ''' In follow-cam view mode 4 the scripted camera is removed and the game camera is used.
    ''' Otherwise the first call creates a scripted camera, and later calls make it the rendering
    ''' camera and copy the gameplay camera's position and rotation onto it. Creation and activation
    ''' therefore happen on different ticks. handleShooting shakes and jitters this camera.
    ''' </summary>
    Private Sub updateCamera()

        Dim viewMode As Integer = Native.Function.Call(Of Integer)(Hash.GET_FOLLOW_PED_CAM_VIEW_MODE)

        If viewMode = 4 Then
            destroyScriptCamera()
        Else
            If scriptCamera Is Nothing Then
                scriptCamera = World.CreateCamera(GameplayCamera.Position, GameplayCamera.Rotation, GameplayCamera.FieldOfView)
            Else
                If World.RenderingCamera <> scriptCamera Then World.RenderingCamera = scriptCamera
                scriptCamera.Position = GameplayCamera.Position
                scriptCamera.Rotation = GameplayCamera.Rotation
            End If
        End If
    End Sub

    ''' <summary>
    ''' Polls at most once per second. Another script asks for this menu by writing this script's id
    ''' into the shared menu key. The key is cleared first so each request is handled once, and the
    ''' menu is closed and then shown to reopen it.
    ''' </summary>
    Private Sub checkMenuRequest()

        If Now.Subtract(lastMenuCheck).TotalMilliseconds > 1000 Then

            lastMenuCheck = Now

            If sharedIni.settingsGetString("menu", "display", "", True) = getScriptname() Then
                sharedIni.WriteINI("menu", "display", "")
                mMenu.closeMenu()
                mMenu.showMenu()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no scripted camera exists. Otherwise it destroys the camera and hands
    ''' rendering back to the game camera before dropping the reference.
    ''' </summary>
    Private Sub destroyScriptCamera()

        If scriptCamera IsNot Nothing Then
            scriptCamera.Destroy()
            World.RenderingCamera = Nothing
            scriptCamera = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs on every active tick. It builds the five attack definitions once and keeps a shuffled
    ''' queue of them. When attack is just pressed without aiming, it starts the head of the queue,
    ''' then advances running attacks through meleeAttacksTick.
    ''' </summary>
    Private Sub handleMelee()

        Dim attack As THelper.TMeleeAttack

        ' meleeAttacks is filled only when empty, so these definitions are created once and
        ' reused. The entries share speeds, push and radius and differ in anim, phase times and
        ' hit direction.
        If meleeAttacks.Count = 0 Then

            attack = New THelper.TMeleeAttack(Game.Player.Character)
            attack.anim = "plyr_psycho_front_takedown"
            attack.setAnimSet("melee@unarmed@streamed_core_psycho")
            attack.startSpeed = 200
            attack.startTime = 0.025
            attack.hitTime = 0.185
            attack.endTime = 0.505
            attack.playSpeed = 12
            attack.hitDir = Vector3.RelativeFront + Vector3.RelativeTop
            attack.hitForceCoef = 1
            attack.timeOut = 100
            attack.bDamageCars = False
            attack.extraAttackerPush = 200
            attack.radius = 1.5
            meleeAttacks.Add(attack)

            attack = New THelper.TMeleeAttack(Game.Player.Character)
            attack.anim = "plyr_takedown_front_uppercut"
            attack.setAnimSet("melee@unarmed@streamed_core")
            attack.startSpeed = 200
            attack.startTime = 0.074
            attack.hitTime = 0.2546
            attack.endTime = 0.5746
            attack.playSpeed = 12
            attack.hitDir = Vector3.RelativeFront + Vector3.RelativeTop * 0.5F
            attack.hitForceCoef = 1
            attack.timeOut = 100
            attack.bDamageCars = False
            attack.extraAttackerPush = 200
            attack.radius = 1.5
            meleeAttacks.Add(attack)

            attack = New THelper.TMeleeAttack(Game.Player.Character)
            attack.anim = "plyr_knife_front_takedown_variation_b"
            attack.setAnimSet("melee@knife@streamed_variations")
            attack.startSpeed = 200
            attack.startTime = 0.036
            attack.hitTime = 0.1616
            attack.endTime = 0.4316
            attack.playSpeed = 12
            attack.hitDir = Vector3.RelativeFront + Vector3.WorldUp * 0.7F
            attack.hitForceCoef = 1
            attack.timeOut = 100
            attack.bDamageCars = False
            attack.extraAttackerPush = 200
            attack.radius = 1.5
            meleeAttacks.Add(attack)

            attack = New THelper.TMeleeAttack(Game.Player.Character)
            attack.anim = "counter_attack_r"
            attack.setAnimSet("melee@unarmed@streamed_core")
            attack.startSpeed = 200
            attack.startTime = 0.036
            attack.hitTime = 0.1468
            attack.endTime = 0.4968
            attack.playSpeed = 12
            attack.hitDir = Vector3.RelativeFront + Vector3.WorldDown * 0.1F + Vector3.RelativeLeft * 0.5F
            attack.hitForceCoef = 1
            attack.timeOut = 100
            attack.bDamageCars = False
            attack.extraAttackerPush = 200
            attack.radius = 1.5
            meleeAttacks.Add(attack)

            attack = New THelper.TMeleeAttack(Game.Player.Character)
            attack.anim = "vehicle_kick"
            attack.setAnimSet("melee@unarmed@streamed_core")
            attack.startSpeed = 200
            attack.startTime = 0.041
            attack.hitTime = 0.1968
            attack.endTime = 0.4918
            attack.playSpeed = 12
            attack.hitDir = Vector3.RelativeFront + Vector3.WorldDown * 0.1F
            attack.hitForceCoef = 1
            attack.timeOut = 100
            attack.bDamageCars = False
            attack.extraAttackerPush = 200
            attack.radius = 1.5
            meleeAttacks.Add(attack)
        End If

        If meleeQueue.Count = 0 Then

            ' Draws random indices until every attack is in the queue once. IndexOf rejects
            ' repeats, so each attack is used once before any repeats. Later draws often hit
            ' attacks already queued and just loop again.
            Do While meleeQueue.Count < meleeAttacks.Count

                Dim index As Short = CShort(rng.Next(0, meleeAttacks.Count))

                If meleeQueue.IndexOf(meleeAttacks(index)) = -1 Then meleeQueue.Add(meleeAttacks(index))
            Loop
        End If

        reloadEntitiesAround(Game.Player.Character, 20, True, True)

        Dim target As Entity = getTargetedEntity(Nothing, 2, True, True, True, Nothing)

        ' A melee starts only when none is running, attack was just pressed, aim is not held and
        ' the previous tick's scale was not the 0.5 slowdown.
        If currentMelee Is Nothing AndAlso isButtonJustPressed(controls.INPUT_ATTACK) AndAlso Not isButtonPressed(controls.INPUT_AIM) AndAlso lastTimeScale <> 0.5 Then

            currentMelee = meleeQueue(0)

            ' Uses the same compensation as timeStopTick: 0.2 maps to 1 and 0.1 maps to 2.
            ' playSpeed becomes 12 × 0.5 × factor, so 12 at time scale 0.1 and 6 at 0.2.
            Dim speedFactor As Double = desiredTimeScale

            If speedFactor = 0.2 Then
                speedFactor = 1
            ElseIf speedFactor = 0.1 Then
                speedFactor = 2
            ElseIf speedFactor = 0 Then
                speedFactor = 10
            End If

            Dim speedCoef As Double = 0.5 * speedFactor

            currentMelee.playSpeed = 12 * speedCoef

            ' The attack leaves the queue as it starts, so the next press takes a different one
            ' until the queue refills.
            meleeQueue.RemoveAt(0)

            ' The push is lighter when nothing is targeted.
            If Exists(target) Then
                currentMelee.extraAttackerPush = 200
            Else
                currentMelee.extraAttackerPush = 50
            End If

            currentMelee.attack(target, Vector3.Zero)
        End If

        meleeAttacksTick()

        ' A set currentMelee blocks new attacks, heading changes and scripted movement until its
        ' bEnded flag is set.
        If currentMelee IsNot Nothing AndAlso currentMelee.bEnded Then currentMelee = Nothing
    End Sub

    ''' <summary>
    ''' The first call writes the ini flag off at once, so the notice does not return in later
    ''' sessions even if it is never closed. While visible, the notice forces normal time scale,
    ''' restores player control and keeps the two close controls enabled. toggleTimeStop refuses to
    ''' start while it shows.
    ''' </summary>
    Private Sub drawBetaWarning()

        Dim textX As Double
        Dim textColor As System.Drawing.Color

        If showBetaWarning Then
            showBetaWarning = False
            betaWarningVisible = True
            settingsIni.WriteINI("bShowBetaWarning", "general", "0")
        End If

        If betaWarningVisible Then

            Game.Player.CanControlCharacter = True
            toggleControl(controls.INPUT_VEH_EXIT, True)
            toggleControl(controls.INPUT_ENTER, True)

            ' Pressing either control hides the notice on this same tick, so the drawing below is
            ' skipped.
            betaWarningVisible = Not (isButtonPressed(controls.INPUT_VEH_EXIT) OrElse isButtonPressed(controls.INPUT_ENTER))

            If betaWarningVisible Then

                Game.TimeScale = 1

                textX = 0.33

                TMenu.drawRect(0.5, 0.515, 0.4, 0.38, System.Drawing.Color.FromArgb(150, 0, 0, 0))
                TMenu.drawText("Quantum Break script mod is in BETA stage, we have some possible issues:", textX, 0.35, textColor, False, True, 0.3, 0)
                TMenu.drawText("-Some weapons don't will behave as expected", textX, 0.4, textColor, False, True, 0.3, 0)
                TMenu.drawText("-When aiming/shooting the timescale will be increased for a while", textX, 0.43, textColor, False, True, 0.3, 0)
                TMenu.drawText("  to let the game handle the aiming/shooting anims startup", textX, 0.46, textColor, False, True, 0.3, 0)
                TMenu.drawText("-When reloading the weapon the timescale will be increased for a while", textX, 0.49, textColor, False, True, 0.3, 0)
                TMenu.drawText("-Some Thrown/Melee weapons are not supported yet", textX, 0.52, textColor, False, True, 0.3, 0)
                TMenu.drawText("-When reloading the weapon, jumping, vaulting or climbing the timescale", textX, 0.55, textColor, False, True, 0.3, 0)
                TMenu.drawText("  will be increased for a while", textX, 0.58, textColor, False, True, 0.3, 0)
                TMenu.drawText("-Time stop feature will be turned off when in vehicles/water", textX, 0.61, textColor, False, True, 0.3, 0)
                TMenu.drawText("Press Y button or F to close this message", textX, 0.66, textColor, False, True, 0.3, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs every tick while the mod is enabled. Whether or not time stop is active, it handles the
    ''' beta notice and the player's temporary proofs. The active branch then chooses this tick's
    ''' time scale and drives movement, anims, heading, ground height and shooting. It leaves time
    ''' stop through toggleTimeStop when the player falls, dies, swims, loses control, was just
    ''' killed or arrested, presses enter, sits in a vehicle or is high in the air.
    ''' </summary>
    Private Sub timeStopTick()

        If Not modEnabled Then Return

        drawBetaWarning()

        ' Proofs and no-ragdoll last for 1000 ms after the last active tick. The first tick after
        ' that clears them once, guarded by proofsActive.
        If Now.Subtract(lastTimeStopTick).TotalMilliseconds < 1000 Then
            setEntityProofs(Game.Player.Character, False, True, True, True, True, False, False, False)
            Game.Player.Character.CanRagdoll = False
        ElseIf proofsActive Then
            proofsActive = False
            setEntityProofs(Game.Player.Character, False, False, False, False, False, False, False, False)
            Game.Player.Character.CanRagdoll = True
            Native.Function.Call(Hash.SET_RUN_SPRINT_MULTIPLIER_FOR_PLAYER, Game.Player, 1.0)
        End If

        If timeStopActive Then

            ' Effect strength is base plus positive pulse plus boost. Right after activation it
            ' starts at 0.7 + 0.3. The boost falls 0.01 per tick and reaches 0 after 30 ticks.
            setTimeCycleForce(timeCycleStrength + System.Math.Max(0.0, timeCyclePulse) + timeCycleBoost)

            If timeCycleBoost > 0 Then
                timeCycleBoost -= 0.01
                If timeCycleBoost < 0 Then timeCycleBoost = 0
            End If

            ' The step flips when the pulse passes a bound, giving a triangle wave about 240 ticks
            ' long between -1 and 0.2.
            If timeCyclePulse < -1 Then
                timeCyclePulseStep = 0.01
            ElseIf timeCyclePulse > timeCyclePulseMax Then
                timeCyclePulseStep = -0.01
            End If

            timeCyclePulse += timeCyclePulseStep

            ' Walks backwards because tick can remove the current explosive from the list.
            For i As Integer = explosives.Count - 1 To 0 Step -1
                explosives(i).tick()
            Next

            If tickCounter Mod 200 = 0 Then

                For Each nearbyProp As Prop In World.GetNearbyProps(Game.Player.Character.Position, 10)

                    Try
                        If Exists(nearbyProp) Then

                            ' Props attached to the player are still being held, so only thrown
                            ' ones are taken over.
                            If (nearbyProp.Model.Hash = proximityModel OrElse nearbyProp.Model.Hash = timedModel) AndAlso Not nearbyProp.IsAttachedTo(Game.Player.Character) Then
                                ' The instance registers itself in explosives, and the constructor
                                ' filters out duplicates.
                                Dim explosive As New TimedExplosive(nearbyProp)
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If

            If tickCounter Mod 200 = 0 Then

                ' A hazard harms the player only after it persists, 2000 ms for an explosion or
                ' 3000 ms for fire, as seen by these periodic checks. Each timer restarts whenever
                ' its hazard is absent.
                If realExplosionInArea(Game.Player.Character.Position, 1.5) Then
                    If Now.Subtract(explosionStartTime).TotalMilliseconds > 2000 Then damagePed(Game.Player.Character, 3, 1)
                Else
                    explosionStartTime = Now
                End If

                Dim playerPos As Vector3 = Game.Player.Character.Position

                If Native.Function.Call(Of Integer)(Hash.GET_NUMBER_OF_FIRES_IN_RANGE, playerPos.X, playerPos.Y, playerPos.Z, 1.5) > 0 Then
                    If Now.Subtract(fireStartTime).TotalMilliseconds > 3000 Then damagePed(Game.Player.Character, 3, 1)
                Else
                    fireStartTime = Now
                End If
            End If

            handleMelee()

            ' The aim point is 50 units along the camera, or the first hit along that ray,
            ' ignoring the player. handleShooting fires at it.
            aimTarget = GameplayCamera.Position + GameplayCamera.Direction * 50

            Dim aimRay As RaycastResult = World.Raycast(GameplayCamera.Position, aimTarget, IntersectOptions.Everything, Game.Player.Character)

            If aimRay.DitHitAnything Then aimTarget = aimRay.HitCoords

            Dim timeSinceDeath As Double = Native.Function.Call(Of Integer)(Hash.GET_TIME_SINCE_LAST_DEATH)
            Dim timeSinceArrest As Double = Native.Function.Call(Of Integer)(Hash.GET_TIME_SINCE_LAST_ARREST)

            ' -1 means no death or arrest was recorded. It is replaced by 10000 so the 2000 ms
            ' tests below pass.
            If timeSinceDeath = -1 Then timeSinceDeath = 10000
            If timeSinceArrest = -1 Then timeSinceArrest = 10000

            Dim currentWeapon As Weapon = Game.Player.Character.Weapons.Current
            Dim weapGroup As WeaponGroup = Game.Player.Character.Weapons.Current.Group

            ' canAim is false when unarmed and for two other weapon groups. In group 1548507267,
            ' only the four listed throwables count as aimable.
            Dim canAim As Boolean = Not (weapGroup = WeaponGroup.Unarmed OrElse weapGroup = -728555052 OrElse weapGroup = 1595662460 OrElse
                (weapGroup = 1548507267 AndAlso currentWeapon.Hash <> WeaponHash.Grenade AndAlso currentWeapon.Hash <> WeaponHash.Molotov AndAlso
                 currentWeapon.Hash <> WeaponHash.StickyBomb AndAlso currentWeapon.Hash <> WeaponHash.ProximityMine))

            Dim isFalling As Boolean = Game.Player.Character.IsRagdoll OrElse Game.Player.Character.IsGettingUp

            Dim isAiming As Boolean = isButtonPressed(controls.INPUT_AIM) AndAlso canAim

            If isAiming Then

                If scriptCamera IsNot Nothing Then
                    Native.Function.Call(Hash.DRAW_SPRITE, "darts", "dart_reticules", 0.5, 0.5, 0.02, 0.035, 0, 255, 255, 255, 200)
                End If
            End If

            Dim inVehicle As Boolean = Exists(Game.Player.Character.CurrentVehicle)

            ' Any of these ends time stop on this tick. toggleTimeStop switches it off, since it
            ' is active here.
            If isFalling OrElse Not Game.Player.Character.IsAlive OrElse Game.Player.Character.IsInWater OrElse Not Game.Player.CanControlCharacter OrElse
                timeSinceDeath < 2000 OrElse timeSinceArrest < 2000 OrElse isButtonJustPressed(controls.INPUT_ENTER) OrElse inVehicle Then

                toggleTimeStop()
                Return
            End If

            ' Reaching this point means the tick is valid, which renews the proof window checked
            ' at the top.
            proofsActive = True
            lastTimeStopTick = Now

            updateCamera()

            If isButtonJustPressed(controls.INPUT_RELOAD) Then
                Native.Function.Call(Hash.MAKE_PED_RELOAD, Game.Player.Character)
                lastMoveActionTime = Now
            End If

            Dim isReloading As Boolean = Game.Player.Character.IsReloading

            ' A recent shot, an aim press or an ongoing reload stamps lastActionTime, which raises
            ' the scale to 0.5 for 500 ms below.
            If (canAim AndAlso ((isButtonJustPressed(controls.INPUT_ATTACK) AndAlso isAiming) OrElse isButtonJustPressed(controls.INPUT_AIM))) OrElse isReloading Then
                lastActionTime = Now
            End If

            Dim timeScale As Double = desiredTimeScale

            If isButtonJustPressed(controls.INPUT_JUMP) Then lastMoveActionTime = Now

            ' Being airborne more than 3 units above ground ends time stop, matching the start
            ' check in toggleTimeStop.
            If isEntInAir(Game.Player.Character, 0.5) AndAlso Game.Player.Character.Position.Z - getGroundPos(Game.Player.Character.Position).Z > 3 Then
                toggleTimeStop()
                Return
            End If

            ' Movement is scripted only when the player is not climbing or vaulting and 2000 ms
            ' have passed since a jump or manual reload.
            Dim canMove As Boolean = Not Game.Player.Character.IsClimbing AndAlso Not Game.Player.Character.IsVaulting AndAlso Now.Subtract(lastMoveActionTime).TotalMilliseconds > 2000

            If canMove AndAlso isAiming Then

                If Exists(weaponProp) Then

                    ' Compares the weapon prop's direction with the camera direction by the length
                    ' of their difference. Outside 1.3 to 1.4 the player is held still.
                    Dim holdAngle As Double = (RotationToDirection(weaponProp.Rotation) - GameplayCamera.Direction).Length()

                    If holdAngle < 1.3 OrElse holdAngle > 1.4 Then canMove = False
                End If
            End If

            If isAiming Then

                findWeaponProp()

                If Exists(weaponProp) Then

                    Dim aimAngle As Double = (RotationToDirection(weaponProp.Rotation) - GameplayCamera.Direction).Length()

                    ' This tighter band, 1.33 to 1.38, lifts the world to 0.5 whenever the
                    ' difference falls outside it.
                    If aimAngle < 1.33 OrElse aimAngle > 1.38 Then timeScale = 0.5
                End If
            End If

            ' This is the slowdown case. The world runs at 0.5, movement anims stop and the
            ' unnamed native is set to 1. Tracked entities get their last velocity snapshot back,
            ' armed tracked peds are told to aim straight ahead for 1000 ms, and tracked peds get
            ' move rate 0.25.
            If Now.Subtract(lastActionTime).TotalMilliseconds < 500 OrElse Not canMove Then

                timeScale = 0.5

                stopMoveAnims()

                Native.Function.Call(CType(&H8EEDA153AD141BA4UL, Hash), 1)

                effectFlagActive = True
                effectFlagStart = Now

                For Each tracked As TrackedEntity In trackedEntities

                    Try
                        If Exists(tracked.ent) Then

                            ' The snapshot is reapplied once here. resetVelInSlowMo then makes the
                            ' next snapshot pass write it again instead of sampling a sped-up
                            ' velocity.
                            If tracked.resetVel Then
                                tracked.resetVel = False
                                tracked.resetVelInSlowMo = True
                                tracked.ent.Velocity = tracked.velocity
                            End If

                            If isPed(tracked.ent) Then

                                If CType(tracked.ent, Ped).Weapons.Current.Hash <> WeaponHash.Unarmed Then
                                    CType(tracked.ent, Ped).AlwaysKeepTask = False
                                    CType(tracked.ent, Ped).Task.AimAt(tracked.ent.Position + RotationToDirection(tracked.ent.Rotation) * 100, 1000)
                                End If

                                Native.Function.Call(Hash.SET_PED_MOVE_RATE_OVERRIDE, tracked.ent, 0.25)
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next

            ElseIf effectFlagActive Then

                ' The flag stays on for 3000 ms after the last slowdown or sprint, then the native
                ' is set back to 0 once.
                effectFlagActive = Now.Subtract(effectFlagStart).TotalMilliseconds < 3000

                If Not effectFlagActive Then
                    Native.Function.Call(CType(&H8EEDA153AD141BA4UL, Hash), 0)
                End If
            End If

            ' Refreshes trackedEntities at tickCounter 0 and 1000, on two back-to-back ticks per
            ' cycle. Every entity within 100 units except the player, helicopters and planes is
            ' tracked anew with its current velocity.
            If tickCounter Mod 1000 = 0 Then

                trackedEntities.Clear()

                For Each nearbyEnt As Entity In World.GetNearbyEntities(Game.Player.Character.Position, 100)

                    If Exists(nearbyEnt) AndAlso nearbyEnt.Handle <> Game.Player.Character.Handle AndAlso Not nearbyEnt.Model.IsHelicopter AndAlso Not nearbyEnt.Model.IsPlane Then
                        Dim newTracked As New TrackedEntity(nearbyEnt)
                    End If
                Next
            End If

            ' Takes velocity snapshots, skipped during a 0.5 slowdown. Vehicle velocities are
            ' stored scaled by timeScale × 2.5, so at 0.1 a vehicle moving 20 units/s is stored as
            ' 5 and stays slow when restored in a slowdown.
            If tickCounter Mod 100 = 0 AndAlso timeScale <> 0.5 Then

                For Each trackedEnt As TrackedEntity In trackedEntities

                    Try
                        If Exists(trackedEnt.ent) Then

                            If trackedEnt.resetVelInSlowMo Then
                                trackedEnt.resetVelInSlowMo = False
                                trackedEnt.ent.Velocity = trackedEnt.velocity
                            Else
                                If isVehicle(trackedEnt.ent) Then
                                    trackedEnt.velocity = trackedEnt.ent.Velocity * CSng(timeScale) * 2.5F
                                Else
                                    trackedEnt.velocity = trackedEnt.ent.Velocity
                                End If
                            End If

                            trackedEnt.resetVel = True
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If

            Dim velocityClamped As Boolean = False

            ' In a slowdown the player's speed is capped at 4. velocityClamped stops scripted
            ' velocity from overriding that cap later in this tick.
            If timeScale = 0.5 Then

                stopMoveAnims()

                If Game.Player.Character.Velocity.Length() > 4 Then
                    Game.Player.Character.Velocity = Vector3.Normalize(Game.Player.Character.Velocity) * 4
                End If

                velocityClamped = True
            End If

            Game.TimeScale = CSng(timeScale)
            lastTimeScale = timeScale

            ' From here on, timeScale is a compensation multiplier rather than the game scale: 0.2
            ' → 1, 0.1 → 2, 0 → 10, and 0.5 → 0.01 unless reloading, when it stays 0.5. For
            ' example, a desired scale of 0.1 gives moveCoef 0.16, so a sprint target of 700
            ' becomes 112.
            If timeScale = 0.2 Then
                timeScale = 1
            ElseIf timeScale = 0.1 Then
                timeScale = 2
            ElseIf timeScale = 0 Then
                timeScale = 10
            ElseIf timeScale = 0.5 Then
                If Not isReloading Then
                    timeScale = 0.01
                    moveSpeed = 0
                End If
            End If

            ' Only a reload during the 0.5 slowdown skips scripted shooting on this tick.
            If timeScale <> 0.5 Then handleShooting()

            ' Slow regeneration up to half health, 1 point on each Mod 200 tick.
            If tickCounter Mod 200 = 0 Then

                If Game.Player.Character.Health < Game.Player.Character.MaxHealth * 0.5 Then
                    Game.Player.Character.Health += 1
                End If
            End If

            ' animCoef matches moveCoef so anim speed follows the same compensation. At multiplier
            ' 2, anim speed is 65 × 0.16 = 10.4.
            Dim moveCoef As Double = 0.08 * timeScale
            Dim animCoef As Double = 0.08 * timeScale

            Dim sprinting As Boolean = isButtonPressed(controls.INPUT_SPRINT)
            Dim moveForward As Boolean = isButtonPressed(controls.INPUT_MOVE_UP_ONLY)
            Dim moveBack As Boolean = isButtonPressed(controls.INPUT_MOVE_DOWN_ONLY)
            Dim moveLeft As Boolean = isButtonPressed(controls.INPUT_MOVE_LEFT_ONLY)
            Dim moveRight As Boolean = isButtonPressed(controls.INPUT_MOVE_RIGHT_ONLY)

            Dim animName As String = "idle"
            Dim targetSpeed As Double = 0

            currentAnimDict = genericAnimDict

            If moveForward Then

                ' Covers a straight sprint only. Sprinting with a side key instead uses the turn
                ' anims chosen further down.
                If sprinting AndAlso Not isAiming AndAlso Not isReloading AndAlso canMove AndAlso Not moveLeft AndAlso Not moveRight Then

                    animName = "sprint"
                    targetSpeed = 700

                    ' Sprinting also slows tracked peds to move rate 0.2 and renews the effect
                    ' flag, as the slowdown branch does.
                    Native.Function.Call(CType(&H8EEDA153AD141BA4UL, Hash), 1)

                    For Each trackedEnt As TrackedEntity In trackedEntities

                        Try
                            If Exists(trackedEnt.ent) Then

                                If isPed(trackedEnt.ent) Then

                                    If CType(trackedEnt.ent, Ped).Weapons.Current.Hash <> WeaponHash.Unarmed Then
                                        CType(trackedEnt.ent, Ped).AlwaysKeepTask = False
                                        CType(trackedEnt.ent, Ped).Task.AimAt(trackedEnt.ent.Position + RotationToDirection(trackedEnt.ent.Rotation) * 100, 1000)
                                    End If

                                    Native.Function.Call(Hash.SET_PED_MOVE_RATE_OVERRIDE, trackedEnt.ent, 0.2)
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    Next

                    effectFlagActive = True
                    effectFlagStart = Now

                    If isAiming Then targetSpeed = 200
                Else
                    animName = "walk"
                    targetSpeed = 200
                End If

            ElseIf moveBack Then

                animName = "walk_bwd_180_loop"
                currentAnimDict = strafeAnimDict
                targetSpeed = 200

                If sprinting AndAlso Not isAiming Then targetSpeed = 500
            Else
                If moveLeft OrElse moveRight Then targetSpeed = 200
            End If

            ' A sideways sprint without aiming uses 500, overriding the 200 set above.
            If Not isAiming AndAlso sprinting AndAlso (moveLeft OrElse moveRight) Then targetSpeed = 500

            Dim meleeActive As Boolean = currentMelee IsNot Nothing

            ' Heading follows the camera plus the eased offset whenever the player may move, or a
            ' controller user is sprinting. It is not applied during a melee or in a vehicle.
            If (canMove OrElse (usingController() AndAlso sprinting)) AndAlso Not meleeActive AndAlso Not inVehicle Then
                headingOffset += (headingOffsetTarget - headingOffset) * 0.1
                Game.Player.Character.Heading = CSng(directionToHeading(GameplayCamera.Direction) + headingOffset)
            End If

            ' moveSpeed closes 5% of the gap each tick, so from 0 toward 112 it is 5.6 after one
            ' tick.
            targetSpeed *= moveCoef
            moveSpeed += (targetSpeed - moveSpeed) * 0.05

            ' Raises the entity's speed cap to at least 80 so the scripted velocity is not
            ' clipped.
            Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, Game.Player.Character, System.Math.Max(80.0, moveSpeed * 2))

            ' A short 1.2-unit downward ray, so scripted velocity is applied only when there is
            ' ground under the player.
            Dim groundRay As RaycastResult = World.Raycast(Game.Player.Character.Position, Game.Player.Character.Position + Vector3.WorldDown * 1.2F, IntersectOptions.Everything, Game.Player.Character)

            If groundRay.DitHitAnything AndAlso canMove AndAlso Not meleeActive Then

                If Not isFalling Then

                    Dim moveRot As Vector3 = Game.Player.Character.Rotation

                    ' Direction offsets are relative to the character's rotation: back −180, left
                    ' +90, right −90. Combined keys give back-left −225 (135), back-right −135,
                    ' forward-left +45 and forward-right −45. Removing headingOffset afterwards
                    ' keeps the path on the camera heading while the body leans.
                    If moveBack Then
                        moveRot.Z = moveRot.Z - 180
                        animName = "walk_bwd_180_loop"
                        currentAnimDict = strafeAnimDict
                    End If

                    If moveLeft Then

                        moveRot.Z = moveRot.Z + 90
                        animName = "walk_bwd_-90_loop"
                        currentAnimDict = strafeAnimDict

                        If moveBack Then
                            moveRot.Z = moveRot.Z - 135
                            animName = "walk_bwd_-135_loop"
                            currentAnimDict = strafeAnimDict
                        ElseIf moveForward Then
                            moveRot.Z = moveRot.Z - 45
                            animName = "walk_fwd_-45_loop"
                            currentAnimDict = strafeAnimDict
                        End If

                    ElseIf moveRight Then

                        moveRot.Z = moveRot.Z - 90
                        animName = "walk_fwd_90_loop"
                        currentAnimDict = strafeAnimDict

                        If moveBack Then
                            moveRot.Z = moveRot.Z + 135
                            animName = "walk_fwd_135_loop"
                            currentAnimDict = strafeAnimDict
                        ElseIf moveForward Then
                            moveRot.Z = moveRot.Z + 45
                            animName = "walk_fwd_45_loop"
                            currentAnimDict = strafeAnimDict
                        End If
                    End If

                    moveRot.Z = CSng(moveRot.Z - headingOffset)

                    If Not velocityClamped AndAlso Not inVehicle Then
                        Game.Player.Character.Velocity = RotationToDirection(moveRot) * CSng(moveSpeed)
                    End If
                End If
            End If

            ' Sprinting swaps strafe anims for their run variants, for example walk_fwd_45_loop →
            ' run_fwd_45_loop. Plain "walk" has no underscore after it, so it is left alone.
            If sprinting AndAlso animName.Contains("walk_") Then animName = animName.Replace("walk_", "run_")

            ' Sprinting forward with a side key uses the turn anims and leans the body 35 degrees
            ' toward that side. In every other case the offset target is 0 and the lean eases
            ' back.
            If sprinting AndAlso moveForward AndAlso (moveLeft OrElse moveRight) Then

                currentAnimDict = genericAnimDict

                If moveLeft Then
                    headingOffsetTarget = 35
                    animName = "sprint_turn_l"
                ElseIf moveRight Then
                    headingOffsetTarget = -35
                    animName = "sprint_turn_r"
                End If
            Else
                headingOffsetTarget = 0
            End If

            If canMove AndAlso Not meleeActive Then

                groundRay = World.Raycast(Game.Player.Character.Position, Game.Player.Character.Position + Vector3.WorldDown * 3.5F, IntersectOptions.Everything, Game.Player.Character)

                If groundRay.DitHitAnything AndAlso Not Game.Player.Character.IsClimbing AndAlso Not Game.Player.Character.IsVaulting AndAlso
                    Not (Now.Subtract(lastMoveActionTime).TotalMilliseconds < 2000) Then

                    ' Holds the character about 0.95 units above the ground hit. With multiplier
                    ' 2, standing 1.15 above gives heightDiff −0.2 and adds −4 to vertical
                    ' velocity, while standing 0.75 above adds +4.
                    Dim heightDiff As Double = 0.95 - (Game.Player.Character.Position.Z - groundRay.HitCoords.Z)

                    Game.Player.Character.Velocity = Game.Player.Character.Velocity + Vector3.WorldDown * CSng(heightDiff) * CSng(timeScale) * -10.0F
                End If
            End If

            If isAiming OrElse isReloading OrElse Not canMove OrElse meleeActive OrElse inVehicle Then animName = ""

            ' When no anim is wanted, the running one is stopped once and currentAnim is cleared.
            If animName = "" Then

                If currentAnim <> "" Then
                    anim_stopPedAnim(currentAnimDict.dict, currentAnim, 50)
                    currentAnim = ""
                End If
            Else
                ' A missing anim is started at most once per 100 ms since the last play.
                ' lastActionTime is set 1 s into the past, which leaves no 500 ms slowdown window
                ' open.
                If Not anim_isPlayingPedAnim(currentAnimDict.dict, animName, 1) Then

                    If timeSinceLastAnimPlay() > 100 Then
                        anim_playPedAnim(currentAnimDict.dict, animName, 100, animFlags.repeat, False)
                        lastActionTime = Now.Subtract(New TimeSpan(0, 0, 0, 1))
                    End If
                Else
                    anim_setAnimSpeed(currentAnimDict.dict, animName, 65 * animCoef)
                End If
            End If

            ' Switching anims halves the speed, and the idle anim stops movement entirely.
            If currentAnim <> animName Then moveSpeed *= 0.5

            If animName = "idle" Then moveSpeed = 0

            currentAnim = animName
        Else
            ' Inactive branch: no scripted speed carries into the next activation, and for 1000 ms
            ' after ending, movement anims keep being stopped.
            moveSpeed = 0

            If Now.Subtract(timeStopEndTime).TotalMilliseconds < 1000 Then stopMoveAnims()
        End If
    End Sub

    ''' <summary>
    ''' Stops every movement anim the script may start, in both dictionaries, and zeroes moveSpeed.
    ''' toggleTimeStop, LoadFiles and the slowdown path all rely on this.
    ''' </summary>
    Private Sub stopMoveAnims()

        anim_stopPedAnim(strafeAnimDict.dict, "walk_bwd_180_loop", 50)
        anim_stopPedAnim(strafeAnimDict.dict, "walk_bwd_-90_loop", 50)
        anim_stopPedAnim(strafeAnimDict.dict, "walk_bwd_-135_loop", 50)
        anim_stopPedAnim(strafeAnimDict.dict, "walk_fwd_-45_loop", 50)
        anim_stopPedAnim(strafeAnimDict.dict, "walk_fwd_90_loop", 50)
        anim_stopPedAnim(strafeAnimDict.dict, "walk_fwd_135_loop", 50)
        anim_stopPedAnim(strafeAnimDict.dict, "walk_fwd_45_loop", 50)
        anim_stopPedAnim(strafeAnimDict.dict, "walk_fwd_45_loop", 50)
        anim_stopPedAnim(strafeAnimDict.dict, "run_bwd_180_loop", 50)
        anim_stopPedAnim(strafeAnimDict.dict, "run_bwd_-90_loop", 50)
        anim_stopPedAnim(strafeAnimDict.dict, "run_bwd_-135_loop", 50)
        anim_stopPedAnim(strafeAnimDict.dict, "run_fwd_-45_loop", 50)
        anim_stopPedAnim(strafeAnimDict.dict, "run_fwd_90_loop", 50)
        anim_stopPedAnim(strafeAnimDict.dict, "run_fwd_135_loop", 50)
        anim_stopPedAnim(strafeAnimDict.dict, "run_fwd_45_loop", 50)
        anim_stopPedAnim(strafeAnimDict.dict, "run_fwd_45_loop", 50)
        anim_stopPedAnim(genericAnimDict.dict, "walk", 50)
        anim_stopPedAnim(genericAnimDict.dict, "sprint", 50)
        anim_stopPedAnim("move_m@generic", "sprint_turn_l", 50)
        anim_stopPedAnim("move_m@generic", "sprint_turn_r", 50)

        moveSpeed = 0
    End Sub

    ''' <summary>
    ''' Nothing runs until LoadFiles has finished setup, because mMenu, rng and the ini objects are
    ''' created there.
    ''' </summary>
    Private Sub onTick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Tick

        If Not LoadFiles() Then Return

        checkMenuRequest()

        mMenu.menuTick()

        tickCounter += tickStep
        If tickCounter > 1000 Then tickCounter = 0

        ' This is the controller toggle; the keyboard toggle is in onKeyDown.
        If usingController() AndAlso isButtonJustPressed(controls.INPUT_CONTEXT) Then toggleTimeStop()

        timeStopTick()
    End Sub

    ''' <summary>
    ''' The menu key, with its optional second key held, closes the menu. Other keys go to mMenu
    ''' unless it is taking text input, and chosen items change settings that are saved to the ini
    ''' at once.
    ''' </summary>
    Private Sub onKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        If e.KeyCode <> Keys.None Then

            If e.KeyCode = menuKey AndAlso (menuKeyTwo = Keys.None OrElse _iskeyPressed(menuKeyTwo)) Then mMenu.closeMenu()

            If Not mMenu.userInputInProgress() Then

                If mMenu.keyDown(e.KeyCode) = TMenu.menuResult.selectItem Then

                    If mMenu.selectedItem.name = "close" Then

                    ElseIf mMenu.selectedItem.name = "bEnabled" Then

                        ' Turning the mod off also ends an active time stop.
                        modEnabled = Not modEnabled

                        If timeStopActive Then toggleTimeStop()

                        mMenu.selectedItem.value = modEnabled
                        settingsIni.WriteINIBool("bEnabled", "general", modEnabled)

                    ElseIf mMenu.selectedItem.name = "timeScaleDesired" Then

                        ' Toggles between the only two allowed scales.
                        If desiredTimeScale = 0.1 Then
                            desiredTimeScale = 0.2
                        Else
                            desiredTimeScale = 0.1
                        End If

                        mMenu.selectedItem.value = desiredTimeScale
                        settingsIni.WriteINI("timeScaleDesired", "general", desiredTimeScale)

                    End If

                End If

            End If

            ' Checked outside the menu handling, so the time-stop key also works with the menu
            ' open.
            If e.KeyCode = timeStopKey Then toggleTimeStop()

        End If

    End Sub

    Private Sub onKeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

    End Sub

    ''' <summary>
    ''' One-time setup that returns False until it has run. It waits 200 ms after construction, then
    ''' resets the time scale, time cycle and rendering camera and seeds rng. It reads hotkeys and
    ''' settings, builds the menu, and requests the anim dictionaries, the particle asset and the
    ''' reticle texture. needsInit is cleared early in the block, so setup is not retried if a later
    ''' step throws.
    ''' </summary>
    Private Function LoadFiles() As Boolean

        If needsInit Then

            If Now.Subtract(startTime).TotalMilliseconds < 200 Then Return False

            Game.TimeScale = 1
            clearTimeCycle()

            Native.Function.Call(CType(&HB4EDDC19532BFB85UL, Hash))

            World.RenderingCamera = Nothing

            needsInit = False

            ' rng is shared by melee shuffling, shot jitter and start sounds, so it must exist
            ' before timeStopTick runs.
            rng = New Random(Now.Millisecond)

            sharedIni = New CustomIniFile(".\scripts\FenvoVia.ini")
            menuKey = sharedIni.settingsGetKey("hkShowMenu", "hotkeys", menuKey, True)
            menuKeyTwo = sharedIni.settingsGetKey("hkShowMenuKeyTwo", "hotkeys", menuKeyTwo, True)
            ' Writes the script title to a file named after the script id in the scripts folder.
            Dim sw As New System.IO.StreamWriter(".\Scripts\" & getScriptname() & ".qualanix")
            sw.Write(scriptTitle)
            sw.Close()
            sw.Dispose()

            settingsIni = New CustomIniFile("")
            settingsIni.settingsGetString("help", "hotkeys",
                                 "http://scriptmods.example/2014/04/how-to-customize-keyboard-controls.html", True)

            setScreenHeightCoef(settingsIni.settingsGetDouble("screenHeightCoef", "screenFix", getScreenHeightCoef, True))
            setScreenWidthCoef(settingsIni.settingsGetDouble("screenWidthCoef", "screenFix", getScreenwidthCoef, True))
            setbUseCustomScreenCoef(settingsIni.settingsGetString("bUseCustomScreenCoef", "screenFix", "0", True) = "1")

            modEnabled = settingsIni.settingsGetString("bEnabled", "general", "1", True) = "1"

            timeStopKey = settingsIni.settingsGetKey("hkTriggerTimestop", "hotkeys", timeStopKey, True)
            desiredTimeScale = settingsIni.settingsGetDouble("timeScaleDesired", "general", desiredTimeScale, True)

            ' Runs while mMenu is still Nothing; the null check in validateTimeScale covers this
            ' first call.
            validateTimeScale()

            mMenu = New TMenu(scriptTitle)
            mMenu.addItem("bEnabled", "Enabled: ", modEnabled, -1)
            mMenu.addItem("", "Hotkey Time Stop: ", timeStopKey.ToString, -1).description.Add("You can change this in the mod .ini file")
            mMenu.addItem("", "Hotkey Time Stop (Controller): ", "DPad Right", -1)
            mMenu.addItem("timeScaleDesired", "Timescale desired: ", desiredTimeScale, -1)

            mMenu.addItem("close", "Close", "", -1)

            ' The default "1" means the notice shows until drawBetaWarning writes it off.
            showBetaWarning = settingsIni.settingsGetString("bShowBetaWarning", "general", "1", True) = "1"

            genericAnimDict = New THelper.TAnimDict("move_m@generic", True)
            strafeAnimDict = New THelper.TAnimDict("move_strafe@first_person@generic", True)

            ptfx_requestAsset("scr_fbi5a")
            Native.Function.Call(Hash.REQUEST_STREAMED_TEXTURE_DICT, New InputArgument() {"darts", 0})
            ' Clears any movement anim left on the character.
            stopMoveAnims()

        End If

        Return True
    End Function

    ''' <summary>
    ''' Any stored value other than 0.1 or 0.2 falls back to 0.1. The fallback is written to the ini
    ''' and to the menu entry when the menu exists.
    ''' </summary>
    Private Sub validateTimeScale()

        If desiredTimeScale <> 0.1 AndAlso desiredTimeScale <> 0.2 Then
            desiredTimeScale = 0.1
            settingsIni.WriteINI("timeScaleDesired", "general", desiredTimeScale)
            If mMenu IsNot Nothing Then mMenu.findItem("timeScaleDesired").value = desiredTimeScale
        End If

    End Sub

    ''' <summary>
    ''' Returns the cached weaponProp, looking it up again when the weapon type changed, the cached
    ''' prop is gone or the time check passes. The lookup takes the first prop within 3 units that
    ''' has the current weapon's model and is attached to the player. If none is found, the old
    ''' reference stays.
    ''' </summary>
    Private Function findWeaponProp() As Prop
        Dim weaponOut As New OutputArgument()
        Native.Function.Call(Hash.GET_CURRENT_PED_WEAPON, New InputArgument() {Game.Player.Character, weaponOut, 1})

        Dim weaponType As Integer = weaponOut.GetResult(Of Integer)

        If lastWeaponType <> weaponType OrElse Not Exists(weaponProp) OrElse Now.Subtract(weaponPropCheckTime).TotalMilliseconds > 1000 Then

            Dim weapProps() As Prop = World.GetNearbyProps(Game.Player.Character.Position, 3, Game.Player.Character.Weapons.Current.Model)

            For r As Integer = 0 To weapProps.Length - 1

                Dim weapProp = weapProps(r)

                Try
                    If Exists(weapProp) AndAlso weapProp.IsAttachedTo(Game.Player.Character) Then
                        weaponProp = weapProp

                        Exit For
                    End If
                Catch

                End Try
            Next
        End If

        lastWeaponType = weaponType

        Return weaponProp
    End Function

    ''' <summary>
    ''' Fires scripted bullets while attack and aim are both held. It skips excluded weapon groups
    ''' and picks a fire interval by group. The weapon direction must sit in the 1.3–1.4 band. Then
    ''' it shoots one bullet from the muzzle to aimTarget at most once per interval, adding camera
    ''' shake, muzzle flash, sound and a tracer.
    ''' </summary>
    Private Sub handleShooting()

        If isButtonPressed(controls.INPUT_ATTACK) AndAlso isButtonPressed(controls.INPUT_AIM) Then

            Dim weaponOut As New OutputArgument()
            Native.Function.Call(Hash.GET_CURRENT_PED_WEAPON, New InputArgument() {Game.Player.Character, weaponOut, 1})
            Dim weaponType As Integer = weaponOut.GetResult(Of Integer)
            ' Parentheses around each group stop Contains from matching part of a number. The text
            ' "(-1569042529)" contains "1569042529", but a lookup for 1569042529 builds
            ' "(1569042529)", which is not in the list.
            Dim skippedGroups As String = "(-728555052)(-1609580060)(-1569042529)(1548507267)(-37788308)(1595662460)"

            Dim playerWeap As Weapon = Game.Player.Character.Weapons.Current

            Dim playerWeapGroup As Integer = Native.Function.Call(Of Integer)(Hash.GET_WEAPONTYPE_GROUP, weaponType)

            If skippedGroups.Contains("(" & playerWeapGroup.ToString & ")") Then

                ' Minigun and railgun are still fired even though their groups are in the skip
                ' list.
                If Not (playerWeap.Hash = WeaponHash.Minigun OrElse playerWeap.Hash = WeaponHash.Railgun) Then Return
            End If

            If playerWeap.Hash = WeaponHash.StunGun Then Return

            ' Sets the interval in ms between scripted shots: pistols 1000 (AP pistol 350), pump
            ' and sawn-off shotguns 1000, and every weapon not listed 100.
            If playerWeapGroup = WeaponGroup.Pistol Then

                fireInterval = 1000

                If playerWeap.Hash = WeaponHash.APPistol Then fireInterval = 350

            ElseIf playerWeap.Hash = WeaponHash.PumpShotgun OrElse playerWeap.Hash = WeaponHash.SawnOffShotgun Then

                fireInterval = 1000

            ElseIf playerWeapGroup = -1212426201 Then
                Return
            ElseIf playerWeapGroup = 970310034 Then
                fireInterval = 200
            ElseIf playerWeapGroup = 860033945 Then
                fireInterval = 500
            Else

                fireInterval = 100
            End If

            findWeaponProp()

            ' Uses the same 1.3–1.4 direction band as the movement check in timeStopTick; outside
            ' it, no shot is fired.
            If Exists(weaponProp) AndAlso ((RotationToDirection(weaponProp.Rotation) - GameplayCamera.Direction).Length < 1.3 OrElse (RotationToDirection(weaponProp.Rotation) - GameplayCamera.Direction).Length > 1.4) Then Return

            ' Railgun and RPG get an extra 1000 ms spacing, whatever interval was chosen above.
            If (playerWeap.Hash = WeaponHash.Railgun OrElse playerWeap.Hash = WeaponHash.RPG) AndAlso Now.Subtract(lastShotTime).TotalMilliseconds < 1000 Then Return

            Dim muzzlePos As Vector3 = Vector3.Zero

            Dim posStart As Vector3 = GameplayCamera.Position

            ' Requests the weapon asset if it is not loaded; the shot below does not wait for it.
            If Not Native.Function.Call(Of Boolean)(Hash.HAS_WEAPON_ASSET_LOADED, weaponType) Then
                Native.Function.Call(Hash.REQUEST_WEAPON_ASSET, weaponType, 31, False)
            End If

            ' Runs on every qualifying tick. Only the scripted bullet below is limited by
            ' fireInterval.
            Native.Function.Call(Hash.SET_PED_SHOOTS_AT_COORD, Game.Player.Character, aimTarget.X, aimTarget.Y, aimTarget.Z, 0)

            If playerWeap.Hash = WeaponHash.Railgun Then
                ' Keeps one round in the railgun's clip.
                Game.Player.Character.Weapons.Current.AmmoInClip = 1
            End If

            If Exists(weaponProp) Then

                muzzlePos = getEntityBoneCoord(weaponProp, "Gun_Muzzle")

                ' A Vector3.Zero result counts as no muzzle bone, and the start point falls back
                ' to one unit in front of the prop. The muzzle flash and sound below need a real
                ' muzzle position.
                If muzzlePos <> Vector3.Zero Then
                    posStart = muzzlePos
                Else
                    posStart = weaponProp.GetOffsetInWorldCoords(Vector3.RelativeFront)
                End If

                If Now.Subtract(lastShotTime).TotalMilliseconds > fireInterval Then

                    Native.Function.Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, New InputArgument() {posStart.X, posStart.Y, posStart.Z, aimTarget.X, aimTarget.Y, aimTarget.Z, True, True,
                                                                                          weaponType, Game.Player.Character, True, True, 100.0})


                    lastShotTime = Now

                    If scriptCamera IsNot Nothing Then
                        scriptCamera.Shake(CameraShake.Vibrate, 0.1)

                        ' Adds a random 0 to 0.15 degree jitter per axis, only when the scripted
                        ' camera exists.
                        scriptCamera.Rotation += New Vector3(rng.NextDouble * 0.15, rng.NextDouble * 0.15, rng.NextDouble * 0.15)
                    End If

                    If muzzlePos <> Vector3.Zero Then
                        ptfx_triggerOnEntity(weaponProp, "muz_assault_rifle", "scr_fbi5a", weaponProp.GetOffsetFromWorldCoords(muzzlePos), Vector3.Zero, 1)
                        ' Picks the shot sound by weapon group, using fixed game sound names.
                        If playerWeapGroup = 860033945 Then
                            playSoundFromEntity(-1, "JB700_GUN_PLAYER_MASTER", weaponProp, "")
                        ElseIf playerWeapGroup = -1569042529 OrElse playerWeapGroup = 1159398588 OrElse playerWeapGroup = -942583726 Then
                            playSoundFromEntity(-1, "Pimp_Gunshot", weaponProp, "CAR_STEAL_2_SOUNDSET")
                        Else
                            playSoundFromEntity(-1, "Pimp_Gunshot_Mic", weaponProp, "CAR_STEAL_2_SOUNDSET")
                        End If

                        ' The same tracer is drawn seven times in this frame. Weapons of group
                        ' 860033945 get no tracer.
                        If playerWeap.Group <> 860033945 Then

                            For i As Integer = 1 To 7
                                draw3dLine(muzzlePos + Vector3.WorldUp * 0.0035, aimTarget, 255, 255, 50, 100)
                            Next
                        End If

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The one switch for time stop. Every call clears tracked entities, melee victims, explosives
    ''' and the scripted camera before deciding anything, so a refused start still resets them. A
    ''' start is refused when the mod is off, the beta notice is showing, or the player is
    ''' ragdolled, dead, in water, without control, in a vehicle or high in the air.
    ''' </summary>
    Private Sub toggleTimeStop()

        timeStopActive = Not timeStopActive

        trackedEntities.Clear()
        meleeAttacksVictims.Clear()

        destroyScriptCamera()

        explosives.Clear()

        If timeStopActive Then

            If (Not modEnabled OrElse betaWarningVisible) Then
                timeStopActive = False
                Return

            End If

            If Game.Player.Character.IsRagdoll OrElse Not Game.Player.Character.IsAlive OrElse Game.Player.Character.IsInWater OrElse Not Game.Player.CanControlCharacter OrElse Exists(Game.Player.Character.CurrentVehicle) Then
                timeStopActive = False

                Return
            End If

            If isEntInAir(Game.Player.Character, 0.5) AndAlso Game.Player.Character.Position.Z - getGroundPos(Game.Player.Character.Position).Z > 3 Then
                timeStopActive = False

                Return
            End If

        End If

        ' On leaving, it restores normal time scale, sprint multiplier and speed cap and stops the
        ' current anim. It also stamps timeStopEndTime for timeStopTick, clears the time cycle and
        ' keeps only 30% of the player's velocity on foot.
        If Not timeStopActive Then
            play3DSound(stopSound, GameplayCamera.Position, False, True, 0.5, 25, 10000, 100)

            releaseSoundID(breathSoundId, True)

            Native.Function.Call(Hash.SET_RUN_SPRINT_MULTIPLIER_FOR_PLAYER, Game.Player, 1.0)

            Game.TimeScale = 1

            Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, Game.Player.Character, 80.0)

            If currentAnim <> "" Then anim_stopPedAnim(currentAnimDict.dict, currentAnim, 50)

            timeStopEndTime = Now

            destroyScriptCamera()
            clearTimeCycle()
            Native.Function.Call(CType(&HB4EDDC19532BFB85UL, Hash))

            Native.Function.Call(CType(&H2206BF9A37B7F724UL, Hash), New InputArgument() {"SwitchHUDMichaelOut", 0, False})

            If Not Exists(Game.Player.Character.CurrentVehicle) Then
                Game.Player.Character.Velocity *= 0.3
            End If

        Else

            ' The start sound paths are filled on the first activation, and one is picked at
            ' random each time.
            If startSounds.Count = 0 Then

                startSounds.Add(".\scripts\Quantum Break files\start_1.mp3")
                startSounds.Add(".\scripts\Quantum Break files\start_2.mp3")
                startSounds.Add(".\scripts\Quantum Break files\start_3.mp3")
            End If

            play3DSound(startSounds(rng.Next(0, startSounds.Count)), GameplayCamera.Position, False, True, 0.5, 25, 10000, 100)

            ' Applies the visual effect at timeCycleStrength plus a 0.3 boost that timeStopTick
            ' fades out over 30 ticks.
            changeTimeCycle("underwater", 1)

            setTimeCycleForce(timeCycleStrength)

            timeCycleBoost = 0.3

            Native.Function.Call(CType(&HB4EDDC19532BFB85UL, Hash))

            Native.Function.Call(CType(&H2206BF9A37B7F724UL, Hash), New InputArgument() {"MenuMGSelectionTint", 0, True})
            ' Takes a sound id for the looped breathing; it is released when time stop ends.
            getSoundID(breathSoundId)
            playSoundFromEntity(breathSoundId, "Heart_Breathing", Game.Player.Character, "")

        End If

    End Sub

End Class
