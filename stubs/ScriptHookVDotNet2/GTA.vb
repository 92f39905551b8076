' Stand-in for ScriptHookVDotNet 2's GTA namespace (scripts, player, entities, world, camera, UI), over the
' plain world that GameState holds. Only the members the script calls, with the library's names and shapes.
Imports System.Windows.Forms
Imports GTA.Math

Namespace GTA

    Public MustInherit Class Script
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event KeyUp As KeyEventHandler

        Public Sub New()
            GameState.Scripts.Add(Me)
        End Sub

        ''' <summary>The game lets other scripts run meanwhile; here the thread just sleeps.</summary>
        Public Shared Sub Wait(ms As Integer)
            Threading.Thread.Sleep(ms)
        End Sub

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
        Friend Sub RaiseKey(e As KeyEventArgs, down As Boolean)
            If down Then RaiseEvent KeyDown(Me, e) Else RaiseEvent KeyUp(Me, e)
        End Sub
    End Class

    Public NotInheritable Class Game
        Public Shared ReadOnly Property Player As Player
            Get
                Return GameState.Player
            End Get
        End Property

        Public Shared Property TimeScale As Single = 1

        Public Shared Function IsKeyPressed(key As Keys) As Boolean
            Return GameState.HeldKeys.Contains(key)
        End Function

        ''' <summary>The game's on-screen keyboard: here a line from standard input.</summary>
        Public Shared Function GetUserInput(defaultText As String, maxLength As Integer) As String
            Dim line As String = Console.ReadLine()
            If line IsNot Nothing AndAlso line.Length > maxLength Then line = line.Substring(0, maxLength)
            Return line
        End Function
    End Class

    Public Class Player
        Public Character As New Ped()
        Public CanControlCharacter As Boolean = True
    End Class

    Public NotInheritable Class UI
        Public Shared Sub Notify(message As String)
            GameState.Notifications.Add(message)
        End Sub
        Public Shared Sub ShowSubtitle(message As String)
            GameState.Subtitles.Add(message)
        End Sub
        ''' <summary>
        ''' The duration is ignored here and the message is only recorded, whereas in
        ''' ScriptHookVDotNet the subtitle stays on screen for that many milliseconds.
        ''' </summary>
        Public Shared Sub ShowSubtitle(message As String, duration As Integer)
            GameState.Subtitles.Add(message)
        End Sub
    End Class

    Public Enum Font
        ChaletLondon = 0
    End Enum

    Public Enum ExplosionType
        Grenade = 0
        StickyBomb = 2
    End Enum

    Public Enum CameraShake
        Vibrate = 4
    End Enum

    Public Enum IntersectOptions
        Everything = -1
    End Enum

    Public Enum WeaponGroup
        Unarmed = -1609580060
        Pistol = 416676503
    End Enum

    Public Enum WeaponHash
        Unarmed = -1569615261
        Grenade = -1813897027
        Molotov = 615608432
        StickyBomb = 741814745
        ProximityMine = -1420407917
        Minigun = 1119849093
        Railgun = 1834241177
        StunGun = 911657153
        APPistol = 584646201
        PumpShotgun = 487013001
        SawnOffShotgun = 2017895192
        RPG = -1312131151
    End Enum

    Public Structure Model
        Public Hash As Integer
        ''' <summary>
        ''' IsHelicopter and IsPlane are plain fields that stay False unless set, whereas the
        ''' library asks the game about the model's class.
        ''' </summary>
        Public IsHelicopter As Boolean
        Public IsPlane As Boolean

        Public Sub New(hash As Integer)
            Me.Hash = hash
        End Sub
    End Structure

    Public Class Weapon
        Public Hash As WeaponHash = WeaponHash.Unarmed
        Public Group As WeaponGroup = WeaponGroup.Unarmed
        Public Model As Model
        Public AmmoInClip As Integer
    End Class

    Public Class WeaponCollection
        Public Current As New Weapon()
    End Class

    Public Class Tasks
        Public AimedAt As Vector3?
        ''' <summary>
        ''' The duration is ignored and only the target is stored, whereas the library gives the ped
        ''' a task to aim at that point for that many milliseconds.
        ''' </summary>
        Public Sub AimAt(target As Vector3, duration As Integer)
            AimedAt = target
        End Sub
    End Class

    Public Class Entity
        Private Shared nextHandle As Integer = 1
        Public ReadOnly Handle As Integer
        Public Position As Vector3
        Public Rotation As Vector3
        Public Velocity As Vector3
        Public Health As Integer = 200
        Public MaxHealth As Integer = 200
        Public Model As Model
        Public IsInWater As Boolean
        Public AttachedTo As Entity
        ''' <summary>Bone name to offset from the entity, as GET_ENTITY_BONE_INDEX_BY_NAME finds them.</summary>
        Public Bones As New Dictionary(Of String, Vector3)
        ''' <summary>Playing animations by "dict/anim".</summary>
        Public Anims As New Dictionary(Of String, GameState.AnimState)

        Public Sub New()
            Handle = nextHandle
            nextHandle += 1
            GameState.Entities.Add(Me)
        End Sub

        Public Property Heading As Single
            Get
                Return Rotation.Z
            End Get
            Set(value As Single)
                Rotation.Z = value
            End Set
        End Property

        Public ReadOnly Property IsAlive As Boolean
            Get
                Return Health > 0
            End Get
        End Property

        Public Function Exists() As Boolean
            Return GameState.Entities.Contains(Me)
        End Function

        Public Function IsAttachedTo(other As Entity) As Boolean
            Return AttachedTo Is other
        End Function

        Public Function GetOffsetInWorldCoords(offset As Vector3) As Vector3
            Dim h As Double = Rotation.Z * System.Math.PI / 180
            Return Position + New Vector3(CSng(offset.X * System.Math.Cos(h) - offset.Y * System.Math.Sin(h)),
                                          CSng(offset.X * System.Math.Sin(h) + offset.Y * System.Math.Cos(h)), offset.Z)
        End Function

        Public Function GetOffsetFromWorldCoords(worldCoords As Vector3) As Vector3
            Dim d As Vector3 = worldCoords - Position
            Dim h As Double = -Rotation.Z * System.Math.PI / 180
            Return New Vector3(CSng(d.X * System.Math.Cos(h) - d.Y * System.Math.Sin(h)), CSng(d.X * System.Math.Sin(h) + d.Y * System.Math.Cos(h)), d.Z)
        End Function
    End Class

    Public Class Ped
        Inherits Entity
        Public CurrentVehicle As Vehicle
        Public Weapons As New WeaponCollection()
        Public Task As New Tasks()
        Public AlwaysKeepTask As Boolean
        Public CanRagdoll As Boolean = True
        Public IsRagdoll As Boolean
        Public IsGettingUp As Boolean
        Public IsClimbing As Boolean
        Public IsVaulting As Boolean
        Public IsReloading As Boolean

        Public Sub New()
            Position = New Vector3(0, 0, 1)
        End Sub
    End Class

    Public Class Prop
        Inherits Entity
    End Class

    Public Class Vehicle
        Inherits Entity
    End Class

    Public Class Camera
        Public Position As Vector3
        Public Rotation As Vector3
        Public FieldOfView As Single
        Public Shaking As Boolean

        Public Sub Destroy()
            GameState.Cameras.Remove(Me)
        End Sub

        ''' <summary>
        ''' Only sets Shaking. The type and amplitude are ignored, whereas the library starts a
        ''' camera shake of that type and strength.
        ''' </summary>
        Public Sub Shake(type As CameraShake, amplitude As Single)
            Shaking = True
        End Sub

        Public Shared Operator =(a As Camera, b As Camera) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(a As Camera, b As Camera) As Boolean
            Return a IsNot b
        End Operator
    End Class

    ''' <summary>Looks the way Rotation says, from 2 behind the player and 0.5 above.</summary>
    Public NotInheritable Class GameplayCamera
        Public Shared Property Rotation As Vector3
        Public Shared Property FieldOfView As Single = 50

        Public Shared ReadOnly Property Direction As Vector3
            Get
                Dim z As Double = Rotation.Z * System.Math.PI / 180, x As Double = Rotation.X * System.Math.PI / 180
                Return New Vector3(CSng(-System.Math.Sin(z) * System.Math.Cos(x)), CSng(System.Math.Cos(z) * System.Math.Cos(x)), CSng(System.Math.Sin(x)))
            End Get
        End Property

        Public Shared ReadOnly Property Position As Vector3
            Get
                Return Game.Player.Character.Position - Direction * 2 + Vector3.WorldUp * 0.5F
            End Get
        End Property
    End Class

    Public Structure RaycastResult
        Public DitHitAnything As Boolean
        Public HitCoords As Vector3
    End Structure

    Public NotInheritable Class World
        Public Shared Property RenderingCamera As Camera

        Public Shared Function CreateCamera(position As Vector3, rotation As Vector3, fov As Single) As Camera
            Dim cam As New Camera With {.Position = position, .Rotation = rotation, .FieldOfView = fov}
            GameState.Cameras.Add(cam)
            Return cam
        End Function

        ''' <summary>
        ''' Only records the explosion. Radius and cameraShake are dropped and nothing is damaged or
        ''' pushed, whereas the game creates a real explosion that hurts what is near and shakes the
        ''' camera.
        ''' </summary>
        Public Shared Sub AddExplosion(position As Vector3, type As ExplosionType, radius As Single, cameraShake As Single)
            GameState.Explosions.Add(New GameState.Explosion With {.Position = position, .Type = type, .Time = Now})
        End Sub

        Public Shared Function GetNearbyEntities(position As Vector3, radius As Single) As Entity()
            Return GameState.Entities.Where(Function(e) e.Position.DistanceTo(position) <= radius).ToArray()
        End Function
        Public Shared Function GetNearbyPeds(position As Vector3, radius As Single) As Ped()
            Return GetNearbyEntities(position, radius).OfType(Of Ped)().ToArray()
        End Function
        Public Shared Function GetNearbyVehicles(position As Vector3, radius As Single) As Vehicle()
            Return GetNearbyEntities(position, radius).OfType(Of Vehicle)().ToArray()
        End Function
        Public Shared Function GetNearbyProps(position As Vector3, radius As Single) As Prop()
            Return GetNearbyEntities(position, radius).OfType(Of Prop)().ToArray()
        End Function
        Public Shared Function GetNearbyProps(position As Vector3, radius As Single, model As Model) As Prop()
            Return GetNearbyProps(position, radius).Where(Function(p) p.Model.Hash = model.Hash).ToArray()
        End Function

        ''' <summary>The stand-in world has only its flat ground at height 0 to hit.</summary>
        Public Shared Function Raycast(source As Vector3, target As Vector3, options As IntersectOptions, ignoreEntity As Entity) As RaycastResult
            Dim result As New RaycastResult()
            If source.Z >= GameState.GroundZ AndAlso target.Z <= GameState.GroundZ AndAlso source.Z <> target.Z Then
                result.DitHitAnything = True
                result.HitCoords = source + (target - source) * ((source.Z - GameState.GroundZ) / (source.Z - target.Z))
            End If
            Return result
        End Function
    End Class

End Namespace
