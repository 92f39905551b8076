Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Xunit

''' <summary>
''' What the script does, run through QuantumBreak as the game runs it.
''' </summary>
Public Class ScriptTests

    ''' <summary>
    ''' Opens the menu the way the shared menu file asks for it, by writing display=quantumbreak
    ''' under [menu] in scripts/FenvoVia.ini. It then runs frames for 1100 ms of real time, because
    ''' the script acts on clock-based timers and a frame count would not be enough. The result is
    ''' whether the menu title was drawn.
    ''' </summary>
    Private Shared Function openMenu() As Boolean
        Dim sharedIni As New CustomIniFile("scripts/FenvoVia.ini")
        sharedIni.WriteINI("menu", "display", "quantumbreak")
        waitMs(1100)
        Return GameState.DrawnText.Contains("Quantum Break v1.0")
    End Function

    <Fact>
    Public Sub Load_WritesFilesResetsTimeAndRequestsAssets()
        ' The ini asks for a scale of 0.5, which the script must not keep.
        resetGame("[general]" & vbLf & "timeScaleDesired=0.5" & vbLf)
        Game.TimeScale = 0.3F
        Dim script As New QuantumBreak()
        ' One frame does not finish the load: the 0.3 set above survives it. Only after 250 ms of
        ' frames is the scale reset to 1.
        frames(1)
        Assert.Equal(0.3F, Game.TimeScale)
        waitMs(250)

        Assert.Equal(1.0F, Game.TimeScale)
        ' The version file holds exactly the title that the menu later draws.
        Assert.Equal("Quantum Break v1.0", ini("quantumbreak.qualanix"))
        Assert.Contains("hkShowMenu=N", ini("FenvoVia.ini"))
        Assert.Contains("hkShowMenuKeyTwo=LControlKey", ini("FenvoVia.ini"))
        Dim settings As String = ini("QuantumBreak.ini")
        For Each line As String In {"hkTriggerTimestop=T", "bEnabled=1", "bShowBetaWarning=", "screenHeightCoef=1", "bUseCustomScreenCoef=0"}
            Assert.Contains(line, settings)
        Next
        ' A scale other than 0.1 or 0.2 is replaced and written back.
        Assert.Contains("timeScaleDesired=0.1", settings)
        Assert.DoesNotContain("0.5", settings)
        ' Single fails if the particle asset is requested more than once; two animation
        ' dictionaries are requested on load.
        Assert.Equal("scr_fbi5a", calls(Hash.REQUEST_NAMED_PTFX_ASSET).Single()(0))
        Assert.Equal(2, calls(Hash.REQUEST_ANIM_DICT).Count)
    End Sub

    <Fact>
    Public Sub Menu_OpensOnRequestAndClosesByKeys()
        ' startScript has already closed the beta warning with F, so nothing is drawn before the
        ' menu request.
        startScript()
        Assert.False(GameState.DrawnText.Contains("Quantum Break v1.0"))
        Assert.True(openMenu())
        ' Once consumed, the request in the shared file is cleared to an empty or whitespace
        ' value, so the menu is not reopened on the next read.
        Assert.Matches("(?m)^menu=\s*$", ini("FenvoVia.ini"))
        Assert.Contains("Enabled: True", GameState.DrawnText)
        Assert.Contains("Timescale desired: 0.1", GameState.DrawnText)

        ' NumPad0 closes the menu outright, leaving no text drawn at all.
        press(Keys.NumPad0)
        Assert.Empty(GameState.DrawnText)

        Assert.True(openMenu())
        ' This is the second way to close it: the two-key combination written on load, N with
        ' LControlKey held down.
        hold(Keys.LControlKey, True)
        press(Keys.N)
        Assert.Empty(GameState.DrawnText)
    End Sub

    <Fact>
    Public Sub EnabledItem_TogglesSavesAndEndsTimeStop()
        startScript()
        ' Time stop is started first, so that disabling from the menu can be seen to end it.
        press(Keys.T)
        Assert.Equal(0.1F, Game.TimeScale)
        openMenu()

        ' NumPad5 activates the selected item, which is Enabled when the menu opens. It flips the
        ' flag, saves it at once and restores scale 1; Enter activates it again and flips it back.
        press(Keys.NumPad5)

        Assert.Contains("Enabled: False", GameState.DrawnText)
        Assert.Contains("bEnabled=0", ini("QuantumBreak.ini"))
        Assert.Equal(1.0F, Game.TimeScale)
        press(Keys.Enter)
        Assert.Contains("bEnabled=1", ini("QuantumBreak.ini"))
    End Sub

    <Fact>
    Public Sub TimescaleItem_SwitchesAndSaves()
        startScript()
        openMenu()
        ' Three Down presses move the selection from Enabled to the timescale item.
        For i As Integer = 1 To 3
            press(Keys.Down)
        Next

        ' Starting from the default of 0.1, activating the item gives 0.2. The next time stop uses
        ' the new value, checked two frames after T.
        press(Keys.NumPad5)

        Assert.Contains("Timescale desired: 0.2", GameState.DrawnText)
        Assert.Contains("timeScaleDesired=0.2", ini("QuantumBreak.ini"))
        press(Keys.T)
        frames(2)
        Assert.Equal(0.2F, Game.TimeScale)
    End Sub

    <Fact>
    Public Sub BetaWarning_ShownOnceAndBlocksTimeStopUntilF()
        ' Without the F press the warning stays on screen, yet the ini already records it as
        ' shown. Restarting with that ini text, as done below, therefore draws nothing.
        startScript(False)
        Assert.Contains("Press Y button or F to close this message", GameState.DrawnText)
        Assert.Contains("bShowBetaWarning=0", ini("QuantumBreak.ini"))
        ' While the warning is up, the hotkey does nothing.
        press(Keys.T)
        Assert.Equal(1.0F, Game.TimeScale)

        press(Keys.F)
        Assert.Empty(GameState.DrawnText)
        press(Keys.T)
        Assert.Equal(0.1F, Game.TimeScale)

        startScript(False, ini("QuantumBreak.ini"))
        Assert.Empty(GameState.DrawnText)
    End Sub

    <Fact>
    Public Sub TimeStop_StartsAndStopsWithTheHotkey()
        startScript()
        press(Keys.T)
        Assert.Equal(0.1F, Game.TimeScale)
        Assert.Equal("underwater", GameState.TimeCycle)
        Assert.Contains("Heart_Breathing", GameState.Sounds)
        ' Single means exactly one start sound played: one of three numbered files, at volume 50.
        Assert.Matches("start_[123]\.mp3 volume=50$", WMPlayerStandIn.Played.Single())

        press(Keys.T)
        Assert.Equal(1.0F, Game.TimeScale)
        ' Stopping clears the timecycle, and the off sound is the last file played.
        Assert.Equal("", GameState.TimeCycle)
        Assert.Matches("off\.mp3 volume=50$", WMPlayerStandIn.Played.Last())
    End Sub

    <Fact>
    Public Sub TimeStop_ControllerContextToggles()
        startScript()
        ' With a controller in use, E starts the stop in place of T.
        GameState.UsingController = True
        press(Keys.E)
        Assert.Equal(0.1F, Game.TimeScale)
    End Sub

    <Fact>
    Public Sub TimeStop_RefusedWhileDisabledInVehicleOrHighUp()
        ' Three refusals in turn: the ini disables the script, the player sits in a vehicle, then
        ' the player stands at height 5. An empty Played list shows that none of them reached the
        ' start sound.
        startScript(ini:="[general]" & vbLf & "bEnabled=0" & vbLf)
        press(Keys.T)
        Assert.Equal(1.0F, Game.TimeScale)

        startScript()
        Dim player As Ped = Game.Player.Character
        player.CurrentVehicle = New Vehicle()
        press(Keys.T)
        Assert.Equal(1.0F, Game.TimeScale)

        player.CurrentVehicle = Nothing
        player.Position = New Vector3(0, 0, 5)
        press(Keys.T)
        Assert.Equal(1.0F, Game.TimeScale)
        Assert.Empty(WMPlayerStandIn.Played)
    End Sub

    <Fact>
    Public Sub WhileStopped_PlayerMovesAtCompensatedSpeedWithProofsAndCamera()
        startScript()
        press(Keys.T)
        ' W stays held through 500 ms of real frames, so the eased speed has time to build up.
        hold(Keys.W, True)
        waitMs(500)

        Dim player As Ped = Game.Player.Character
        Assert.Equal(0.1F, Game.TimeScale)
        ' Walk target 200 * 0.08 * 2 = 32, eased in by 5% a tick.
        Assert.InRange(player.Velocity.Y, 5, 32)
        Assert.True(player.Position.Y > 0)
        Assert.Contains(calls(Hash.TASK_PLAY_ANIM), Function(a) CStr(a(2)) = "walk")
        ' During the stop the player cannot ragdoll, proofs are set, and a script camera renders.
        ' The timecycle strength keeps changing, giving more than ten distinct values in half a
        ' second.
        Assert.False(player.CanRagdoll)
        Assert.True(CBool(calls(Hash.SET_ENTITY_PROOFS).Last()(2)))
        Assert.NotNull(World.RenderingCamera)
        Assert.True(calls(Hash.SET_TIMECYCLE_MODIFIER_STRENGTH).Select(Function(a) a(0)).Distinct().Count() > 10)
    End Sub

    <Fact>
    Public Sub WhileStopped_CatchUpWhileReloadingAndEndsInVehicle()
        startScript()
        press(Keys.T)
        Dim player As Ped = Game.Player.Character
        player.IsReloading = True
        frames(2)
        ' Reloading switches to catch-up, and two frames later the scale reads 0.5.
        Assert.Equal(0.5F, Game.TimeScale)

        player.IsReloading = False
        ' Entering a vehicle ends the stop within a single frame: the scale is back to 1 and no
        ' scripted camera remains.
        player.CurrentVehicle = New Vehicle()
        frames(1)
        Assert.Equal(1.0F, Game.TimeScale)
        Assert.Null(World.RenderingCamera)
    End Sub

    <Fact>
    Public Sub WhileStopped_HealthRegeneratesAndFireHurts()
        startScript()
        press(Keys.T)
        Dim player As Ped = Game.Player.Character
        ' At 50, health rises within 201 frames. A fire at the player's position then lowers full
        ' health of 200 within 4 s.
        player.Health = 50
        frames(201)
        Assert.True(player.Health > 50)

        player.Health = 200
        GameState.Fires.Add(player.Position)
        waitMs(4000)
        Assert.True(player.Health < 200)
    End Sub

    <Fact>
    Public Sub Shooting_FiresScriptedBulletsFromTheMuzzle()
        startScript()
        Dim player As Ped = Game.Player.Character
        Dim pistol As New Model(1467525553)
        player.Weapons.Current.Hash = CType(453432689, WeaponHash)
        player.Weapons.Current.Group = WeaponGroup.Pistol
        player.Weapons.Current.Model = pistol
        ' About 85 degrees off the camera, the angle at which the script takes the weapon as lined up.
        Dim gun As New Prop With {.Model = pistol, .AttachedTo = player, .Position = player.Position, .Rotation = New Vector3(0, 0, 85)}
        ' The muzzle bone sits 0.2 along the gun's Y. The bullet must start at that point in world
        ' coordinates, and its X is compared to three decimal places.
        gun.Bones("Gun_Muzzle") = New Vector3(0, 0.2, 0)
        press(Keys.T)

        ' Aiming and firing held together for three frames give exactly one scripted bullet, a
        ' gunshot sound, seven drawn lines and a shaking camera.
        hold(Keys.RButton, True)
        hold(Keys.LButton, True)
        frames(3)

        Dim shot As Object() = calls(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS).Single()
        Assert.Equal(gun.GetOffsetInWorldCoords(gun.Bones("Gun_Muzzle")).X, CSng(shot(0)), 3)
        Assert.Contains("Pimp_Gunshot_Mic", GameState.Sounds)
        Assert.Equal(7, calls(Hash.DRAW_LINE).Count)
        Assert.True(World.RenderingCamera.Shaking)
    End Sub

    <Fact>
    Public Sub Melee_TakedownHitsThePedInFrontAtItsHitTime()
        startScript()
        Dim victim As New Ped With {.Position = New Vector3(0, 1, 1)}
        press(Keys.T)

        ' The click starts a takedown animation, but damage waits for the animation's hit time.
        ' That is why health is still 200 now, and 50 lower and pushed further along Y after 700
        ' ms.
        press(Keys.LButton)
        Dim firstAnim As String = CStr(calls(Hash.TASK_PLAY_ANIM).Last()(2))
        Assert.Equal(200, victim.Health)
        waitMs(700)

        Assert.Equal(150, victim.Health)
        Assert.True(victim.Position.Y > 1)
        ' A second click picks a different animation from the first.
        press(Keys.LButton)
        Assert.NotEqual(firstAnim, CStr(calls(Hash.TASK_PLAY_ANIM).Last()(2)))
    End Sub

    <Fact>
    Public Sub Explosives_TimedBombAfter8sProximityMineArmsThenExplodes()
        startScript()
        Dim bomb As New Prop With {.Model = New Model(290600267), .Position = New Vector3(3, 0, 0)}
        Dim mine As New Prop With {.Model = New Model(1876445962), .Position = New Vector3(-3, 0, 0)}
        press(Keys.T)
        ' The peds are placed only after 3500 ms of stop, so earlier scans find nobody near the
        ' mine at x=-3.
        waitMs(3500)
        Dim walker As New Ped With {.Position = New Vector3(-3, 1, 1)}
        Dim second As New Ped With {.Position = New Vector3(-3, -1, 1)}
        ' Two peds in one scan only arm the mine; it goes off 1000 ms later.
        waitMs(500)
        Assert.Empty(GameState.Explosions)
        waitMs(1500)

        ' At about 5.5 s the only explosion so far is the mine's, at its own X.
        Dim blast As GameState.Explosion = GameState.Explosions.Single()
        Assert.Equal(ExplosionType.StickyBomb, blast.Type)
        Assert.Equal(-3.0F, blast.Position.X)
        ' At about 9 s the timed bomb at x=3 has gone off as a grenade, and the prop has been
        ' moved more than 100 units away.
        waitMs(3500)

        Assert.Equal(ExplosionType.Grenade, GameState.Explosions.Last().Type)
        Assert.True(bomb.Position.Length() > 100)
    End Sub

    <Fact>
    Public Sub NearbyEntities_ArmedPedsAimAndVehicleVelocityIsRestored()
        startScript()
        Dim gunman As New Ped With {.Position = New Vector3(10, 0, 1)}
        gunman.Weapons.Current.Hash = CType(453432689, WeaponHash)
        Dim car As New Vehicle With {.Position = New Vector3(0, 50, 0), .Velocity = New Vector3(10, 0, 0)}
        press(Keys.T)
        ' Through 201 frames of stop, the car's velocity still reads 10.
        frames(201)
        Assert.Equal(10.0F, car.Velocity.X)

        Game.Player.Character.IsReloading = True
        frames(1)

        ' Stored at 0.1 scale as a quarter of its velocity, written back when catch-up starts.
        Assert.Equal(2.5F, car.Velocity.X, 3)
        ' The armed ped is given an aim task and a move rate override.
        Assert.NotNull(gunman.Task.AimedAt)
        Assert.Contains(calls(Hash.SET_PED_MOVE_RATE_OVERRIDE), Function(a) a(0) Is gunman)
    End Sub

End Class
