' Stand-in for the game's peds, vehicles and objects (namespace GTA), which can't be had here: they
' keep the state the script sets and reads back, and note what is done to them. No physics.
Namespace GTA

    Public MustInherit Class Entity
        Public Model As Model
        Public Position As Vector3
        Public Proofs As String = ""
        Friend Id As Integer
        Friend Deleted As Boolean

        Public Sub MakeProofTo(bullets As Boolean, fire As Boolean, explosions As Boolean, collisions As Boolean, melee As Boolean)
            Dim names = {"bullets", "fire", "explosions", "collisions", "melee"}
            Dim flags = {bullets, fire, explosions, collisions, melee}
            Proofs = String.Join(" ", names.Where(Function(name, i) flags(i)))
            World.Note($"{Me} made proof to: {Proofs}")
        End Sub

        ''' <summary>
        ''' The push is only noted: Position and Velocity stay as they were and the rotation
        ''' argument is ignored, where in the game the force moves the entity.
        ''' </summary>
        Public Sub ApplyForce(direction As Vector3, Optional rotation As Vector3 = Nothing)
            World.Note($"{Me} pushed {direction}")
        End Sub

        Public Sub NoLongerNeeded()
            World.Note($"{Me} no longer needed")
        End Sub

        Public Sub Delete()
            If Deleted Then Return
            Deleted = True
            World.Remove(Me)
        End Sub

        Public Overrides Function ToString() As String
            Return If(Me Is World.Player?.Character, "player", $"{Me.GetType().Name.ToLowerInvariant()} {Id}")
        End Function
    End Class

    Public Class Ped
        Inherits Entity
        Public Health As Integer = 100, Armor As Integer, Accuracy As Integer = 50, CurrentRoom As Integer
        Public Heading As Single, Velocity As Vector3, CurrentVehicle As Vehicle
        Public RelationshipGroup As RelationshipGroup = RelationshipGroup.Civilian
        Public IsOnFire, Dead, Invincible, PreventRagdoll, HasBlip, WillDoDrivebys, PriorityTargetForEnemies, AlwaysDiesOnLowHealth As Boolean
        Public DuckWhenAimedAtByGroupMember As Boolean = True, WillFlyThroughWindscreen As Boolean = True, CanBeKnockedOffBike As Boolean = True
        Public ReadOnly Weapons As New WeaponCollection
        Friend PlayingAnimation As String = ""
        Friend RagdollUntil As Integer

        Public ReadOnly Property Task As New PedTasks With {.Ped = Me}
        Public ReadOnly Property Animation As New PedAnimation With {.Ped = Me}
        Public ReadOnly Property Euphoria As New Euphoria With {.Ped = Me}

        Public Shared Operator =(a As Ped, b As Ped) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As Ped, b As Ped) As Boolean
            Return a IsNot b
        End Operator

        ' Heading 0 faces +y; it turns anticlockwise.
        Public ReadOnly Property Direction As Vector3
            Get
                Dim angle = Heading * Math.PI / 180
                Return New Vector3(-Math.Sin(angle), Math.Cos(angle), 0)
            End Get
        End Property

        Public ReadOnly Property HeightAboveGround As Single
            Get
                Return Position.Z
            End Get
        End Property

        Public ReadOnly Property isRagdoll As Boolean
            Get
                Return World.Clock < RagdollUntil
            End Get
        End Property

        Public Function isDead() As Boolean
            Return Dead
        End Function

        ''' <summary>
        ''' Always False here, as is isGettingIntoAVehicle below; in the game both report what the
        ''' ped is doing at that moment.
        ''' </summary>
        Public Function isGettingUp() As Boolean
            Return False
        End Function

        Public Function isGettingIntoAVehicle() As Boolean
            Return False
        End Function

        Public Function isInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function

        Public Function isSittingInVehicle() As Boolean
            Return isInVehicle()
        End Function

        Public Sub Die()
            Health = 0
            Dead = True
        End Sub

        Public Sub ForceRagdoll(ms As Integer)
            RagdollUntil = World.Clock + ms
            World.Note($"{Me} ragdoll for {ms} ms")
        End Sub

        Public Sub AttachBlip()
            HasBlip = True
        End Sub

        Public Sub SetPathfinding(a As Boolean, b As Boolean, c As Boolean)
            World.Note($"{Me} pathfinding {a} {b} {c}")
        End Sub

        Public Sub ChangeRelationship(group As RelationshipGroup, relationship As Relationship)
            World.Note($"{Me} is {relationship} to group {group}")
        End Sub

        Public Sub CantBeDamagedByRelationshipGroup(group As RelationshipGroup, value As Boolean)
            World.Note($"{Me} can't be damaged by group {group}: {value}")
        End Sub
    End Class

    Public Class Vehicle
        Inherits Entity
        Public Speed As Single, Rotation As Vector3, PetrolTankHealth As Single = 1000
        Public CanBeDamaged As Boolean = True, CanBeVisiblyDamaged As Boolean = True, Visible As Boolean = True, EngineRunning As Boolean = True
        Friend Driver As Ped

        ''' <summary>
        ''' The seat argument is ignored: the ped last warped in comes back for any seat, or Nothing
        ''' if none was.
        ''' </summary>
        Public Function GetPedOnSeat(seat As VehicleSeat) As Ped
            Return Driver
        End Function

        ''' <summary>
        ''' Only noted: PetrolTankHealth and the other damage state are left untouched, unlike the
        ''' game, where a repair restores the vehicle.
        ''' </summary>
        Public Sub Repair()
            World.Note($"{Me} repaired")
        End Sub
    End Class

    Public Class [Object]
        Inherits Entity

        Public Sub Detach()
            World.Note($"{Me} detached")
        End Sub
    End Class

    Public Class PedTasks
        Friend Ped As Ped

        Public WriteOnly Property AlwaysKeepTask As Boolean
            Set(value As Boolean)
                World.Note($"{Ped} always keeps its task: {value}")
            End Set
        End Property

        Public Sub ClearAll()
            World.Note($"{Ped} tasks cleared")
        End Sub

        Public Sub ClearAllImmediately()
            Ped.PlayingAnimation = ""
            World.Note($"{Ped} tasks and animation cleared")
        End Sub

        ''' <summary>
        ''' The seat argument is ignored, and the ped is in the car at once as its driver, with no
        ''' walking to it or climbing in.
        ''' </summary>
        Public Sub WarpIntoVehicle(vehicle As Vehicle, seat As VehicleSeat)
            Ped.CurrentVehicle = vehicle
            Ped.Position = vehicle.Position
            vehicle.Driver = Ped
        End Sub

        ''' <summary>
        ''' This and the other task methods here, apart from TurnTo and PlayAnimation, only note the
        ''' call: nothing moves, where in the game the ped carries the task out over time.
        ''' </summary>
        Public Sub DriveTo(target As Vector3, speed As Single, option1 As Boolean, option2 As Boolean)
            World.Note($"{Ped} drives to {target} at {speed}")
        End Sub

        Public Sub CruiseWithVehicle(vehicle As Vehicle, speed As Single)
            World.Note($"{Ped} cruises off in {vehicle} at {speed}")
        End Sub

        Public Sub FleeFromChar(ped As Ped, option1 As Boolean, ms As Integer)
            World.Note($"{Me.Ped} flees from {ped} for {ms} ms")
        End Sub

        Public Sub TurnTo(target As Vector3)
            If target.X <> Ped.Position.X OrElse target.Y <> Ped.Position.Y Then
                Ped.Heading = Math.Atan2(Ped.Position.X - target.X, target.Y - Ped.Position.Y) * 180 / Math.PI
            End If
        End Sub

        Public Sub PlayAnimation(animationSet As AnimationSet, name As String, speed As Single, flags As AnimationFlags)
            Ped.Animation.Play(animationSet, name, speed, flags)
        End Sub
    End Class

    Public Class PedAnimation
        Friend Ped As Ped

        Public Sub Play(animationSet As AnimationSet, name As String, speed As Single, Optional flags As AnimationFlags = AnimationFlags.None)
            Ped.PlayingAnimation = animationSet.Name & "/" & name
            World.Note($"{Ped} plays {Ped.PlayingAnimation}")
        End Sub

        Public Function isPlaying(animationSet As AnimationSet, name As String) As Boolean
            Return Ped.PlayingAnimation = animationSet.Name & "/" & name
        End Function
    End Class

    Public Class Euphoria
        Friend Ped As Ped

        Public ReadOnly Property BodyBalance As EuphoriaMove
            Get
                Return New EuphoriaMove With {.Ped = Ped, .Name = "body balance"}
            End Get
        End Property
    End Class

    Public Class EuphoriaMove
        Friend Ped As Ped, Name As String

        Public Sub Start(ms As Integer)
            World.Note($"{Ped} {Name} for {ms} ms")
        End Sub
    End Class

    Public Class WeaponCollection
        Public Current As Weapon = Weapon.Unarmed
        Private ReadOnly Slots As New Dictionary(Of Weapon, WeaponSlot)

        Default Public ReadOnly Property Item(weapon As Weapon) As WeaponSlot
            Get
                If Not Slots.ContainsKey(weapon) Then Slots(weapon) = New WeaponSlot
                Return Slots(weapon)
            End Get
        End Property

        Public ReadOnly Property Knife As WeaponSlot = Item(Weapon.Knife)
        Public ReadOnly Property Grenades As WeaponSlot = Item(Weapon.Grenades)
        Public ReadOnly Property DesertEagle As WeaponSlot = Item(Weapon.DesertEagle)
        Public ReadOnly Property BarettaShotgun As WeaponSlot = Item(Weapon.BarettaShotgun)
        Public ReadOnly Property MP5 As WeaponSlot = Item(Weapon.MP5)
        Public ReadOnly Property AssaultRifle_M4 As WeaponSlot = Item(Weapon.AssaultRifle_M4)
        Public ReadOnly Property SniperRifle_M40A1 As WeaponSlot = Item(Weapon.SniperRifle_M40A1)
        Public ReadOnly Property RocketLauncher As WeaponSlot = Item(Weapon.RocketLauncher)

        Public Sub [Select](weapon As Weapon)
            Current = weapon
        End Sub

        Public Sub RemoveAll()
            For Each slot In Slots.Values
                slot.Ammo = 0
            Next
            Current = Weapon.Unarmed
        End Sub

        Public Overrides Function ToString() As String
            Return String.Join(", ", Slots.Where(Function(s) s.Value.Ammo > 0).Select(Function(s) $"{s.Key} {s.Value.Ammo}").Concat({$"holding {Current}"}))
        End Function
    End Class

    Public Class WeaponSlot
        Public Ammo As Integer
    End Class

End Namespace
