' Stand-in for the game's world and game state (namespace GTA), which can't be had here: a flat world
' (the ground is z = 0) that keeps peds, vehicles and objects, a clock in ms, and a record of what the
' script did, for the start to print. No physics, rendering or sound.
Namespace GTA

    Public NotInheritable Class World
        Public Shared ReadOnly Entities As New List(Of Entity)
        Public Shared ReadOnly Log As New List(Of String)
        Public Shared Player As Player
        Public Shared Clock As Integer
        Friend Shared Random As Random
        Private Shared ReadOnly Shown As New Dictionary(Of Object, Dictionary(Of String, String))
        Private Shared LastId As Integer

        ' A fresh world: the player's ped alone, at the origin, facing +y.
        Friend Shared Sub Reset()
            Entities.Clear()
            Log.Clear()
            Shown.Clear()
            Clock = 0
            LastId = 0
            Random = New Random(1)
            Game.Reset()
            Player = New Player(Add(New Ped With {.Model = "player", .RelationshipGroup = RelationshipGroup.Player}))
            Shown(Player) = Fields(Player)
            Shown(GetType(Game)) = Fields(GetType(Game))
        End Sub

        Friend Shared Function Add(Of T As Entity)(thing As T) As T
            LastId += 1
            thing.Id = LastId
            Entities.Add(thing)
            Shown(thing) = Fields(thing)
            Note($"created {thing} {thing.Model} at {thing.Position}")
            Return thing
        End Function

        Friend Shared Sub Remove(thing As Entity)
            Entities.Remove(thing)
            Shown.Remove(thing)
            For Each ped In Entities.OfType(Of Ped)().Where(Function(p) p.CurrentVehicle Is thing)
                ped.CurrentVehicle = Nothing
            Next
            Note($"deleted {thing}")
        End Sub

        Friend Shared Sub Note(text As String)
            Log.Add(text)
        End Sub

        ' The public fields, and public properties of value types, of an entity, the player, or (given a type) its shared ones.
        Friend Shared Function Fields(thing As Object) As Dictionary(Of String, String)
            Dim target = If(TypeOf thing Is Type, Nothing, thing)
            Dim type = If(TryCast(thing, Type), thing.GetType())
            Dim flags = BindingFlags.Public Or If(target Is Nothing, BindingFlags.Static, BindingFlags.Instance)
            Dim values = type.GetFields(flags).Select(Function(f) New KeyValuePair(Of String, Object)(f.Name, f.GetValue(target))).Concat(
                type.GetProperties(flags).Where(Function(p) p.PropertyType.IsValueType AndAlso p.GetIndexParameters().Length = 0).
                Select(Function(p) New KeyValuePair(Of String, Object)(p.Name, p.GetValue(target))))
            Return values.ToDictionary(Function(v) v.Key, Function(v) Convert.ToString(v.Value))
        End Function

        ' What changed since the last call, one line a field.
        Friend Shared Function Changes() As List(Of String)
            Dim lines As New List(Of String)
            For Each thing In Shown.Keys.ToList()
                Dim now = Fields(thing)
                lines.AddRange(now.Where(Function(f) Shown(thing)(f.Key) <> f.Value).Select(Function(f) $"{If(TypeOf thing Is Type, "game", thing)} {f.Key}: {Shown(thing)(f.Key)} -> {f.Value}"))
                Shown(thing) = now
            Next
            Return lines
        End Function

        Public Shared Function CreatePed(model As Model, position As Vector3, Optional group As RelationshipGroup = RelationshipGroup.Civilian) As Ped
            Return Add(New Ped With {.Model = model, .Position = position, .RelationshipGroup = group})
        End Function

        Public Shared Function CreateVehicle(model As Model, position As Vector3) As Vehicle
            Return Add(New Vehicle With {.Model = model, .Position = position})
        End Function

        ''' <summary>
        ''' Only noted: no ped or vehicle nearby is hurt, set on fire or moved, unlike the game.
        ''' </summary>
        Public Shared Sub AddExplosion(position As Vector3, Optional type As ExplosionType = ExplosionType.Default, Optional power As Single = 1, Optional playSound As Boolean = True, Optional invisible As Boolean = False)
            Note($"explosion {type} of power {power} at {position}")
        End Sub

        Public Shared Function GetAllPeds() As Ped()
            Return Entities.OfType(Of Ped)().ToArray()
        End Function

        Public Shared Function GetAllVehicles() As Vehicle()
            Return Entities.OfType(Of Vehicle)().ToArray()
        End Function

        Public Shared Function GetAllObjects() As [Object]()
            Return Entities.OfType(Of [Object])().ToArray()
        End Function

        Public Shared Function GetPeds(position As Vector3, radius As Single) As Ped()
            Return GetAllPeds().Where(Function(p) p.Position.DistanceTo(position) <= radius).ToArray()
        End Function

        Public Shared Function GetVehicles(position As Vector3, radius As Single) As Vehicle()
            Return GetAllVehicles().Where(Function(v) v.Position.DistanceTo(position) <= radius).ToArray()
        End Function
    End Class

    Public NotInheritable Class Game
        Public Shared DisableMaxAmmoLimit As Boolean
        Friend Shared ReadOnly Property Held As New HashSet(Of Keys)
        Public Shared Property LastFrame As New Graphics
        Public Shared ReadOnly Property CurrentCamera As New Camera
        Public Shared ReadOnly Property DefaultCamera As Camera = CurrentCamera
        ''' <summary>
        ''' A fixed size, whatever the real screen is.
        ''' </summary>
        Public Shared ReadOnly Property Resolution As New Size(1280, 720)

        Friend Shared Sub Reset()
            DisableMaxAmmoLimit = False
            Held.Clear()
            LastFrame = New Graphics
        End Sub

        Public Shared Function isKeyPressed(key As Keys) As Boolean
            Return Held.Contains(key)
        End Function

        Public Shared Function isGameKeyPressed(key As GameKey) As Boolean
            ' Game keys map to W, S, A and D by their order in GameKey, whatever the player's
            ' control settings, which the game goes by.
            Return Held.Contains({Keys.W, Keys.S, Keys.A, Keys.D}(key))
        End Function

        Public Shared Sub DisplayText(text As String)
            World.Note($"text: {text}")
        End Sub
    End Class

    ' The camera looks where the player faces.
    Public Class Camera
        Public ReadOnly Property Heading As Single
            Get
                Return World.Player.Character.Heading
            End Get
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Return World.Player.Character.Direction
            End Get
        End Property

        Public ReadOnly Property Rotation As Vector3
            Get
                Return New Vector3(0, 0, Heading)
            End Get
        End Property
    End Class

    Public Class Player
        Public ReadOnly Character As Ped
        Public ReadOnly Group As New Group
        Private Wanted As Integer

        Public Sub New(character As Ped)
            Me.Character = character
        End Sub

        Public Property WantedLevel As Integer
            Get
                Return Wanted
            End Get
            Set(value As Integer)
                Wanted = Math.Max(0, Math.Min(6, value))
            End Set
        End Property

        Public Property Model As Model
            Get
                Return Character.Model
            End Get
            Set(value As Model)
                Character.Model = value
            End Set
        End Property

        Public ReadOnly Property Skin As Skin
            Get
                Return New Skin With {.Ped = Character}
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "player"
        End Function
    End Class

    Public Class Group
        Private ReadOnly Members As New List(Of Ped)

        Public ReadOnly Property MemberCount As Integer
            Get
                Return Members.Count
            End Get
        End Property

        Public Function isMember(ped As Ped) As Boolean
            Return Members.Contains(ped)
        End Function

        Public Sub AddMember(ped As Ped)
            Members.Add(ped)
        End Sub

        Public Sub RemoveAllMembers()
            Members.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Ped)
            Return Members.ToList().GetEnumerator()
        End Function

        Public Overrides Function ToString() As String
            Return String.Join(", ", Members)
        End Function
    End Class

    Public Class Skin
        Friend Ped As Ped

        Public Property Template As SkinTemplate
            Get
                Return New SkinTemplate With {.Model = Ped.Model}
            End Get
            Set(value As SkinTemplate)
                Ped.Model = value.Model
            End Set
        End Property

        Public Shared Widening Operator CType(skin As Skin) As SkinTemplate
            Return skin.Template
        End Operator
    End Class

    Public Class SkinTemplate
        Friend Model As Model
    End Class

    Public Class Model
        Private ReadOnly Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Shared Widening Operator CType(name As String) As Model
            Return New Model(name)
        End Operator

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class AnimationSet
        Public ReadOnly Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Structure Vector3
        Public X, Y, Z As Single
        Public Shared ReadOnly WorldUp As New Vector3(0, 0, 1), WorldDown As New Vector3(0, 0, -1)

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator *(a As Vector3, factor As Single) As Vector3
            Return New Vector3(a.X * factor, a.Y * factor, a.Z * factor)
        End Operator

        Public Shared Operator /(a As Vector3, divisor As Single) As Vector3
            Return a * (1 / divisor)
        End Operator

        ' A point at this distance in a random direction on the same level.
        Public Function Around(distance As Single) As Vector3
            ' World.Random is seeded with 1 on every Reset, so the same commands give the same
            ' points on each run, unlike the game.
            Dim angle = World.Random.NextDouble() * 2 * Math.PI
            Return New Vector3(X + distance * Math.Cos(angle), Y + distance * Math.Sin(angle), Z)
        End Function

        Public Function DistanceTo(other As Vector3) As Single
            Return Math.Sqrt((X - other.X) ^ 2 + (Y - other.Y) ^ 2 + (Z - other.Z) ^ 2)
        End Function

        Public Function ToGround() As Vector3
            Return New Vector3(X, Y, 0)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", X, Y, Z)
        End Function
    End Structure

    Public Enum RelationshipGroup
        Civilian
        Player
    End Enum

    Public Enum Relationship
        Companion
    End Enum

    Public Enum ExplosionType
        [Default]
        Molotov
        Rocket
    End Enum

    <Flags>
    Public Enum AnimationFlags
        None = 0
        Unknown01 = 1
        Unknown05 = 16
    End Enum

    Public Enum VehicleSeat
        Driver
    End Enum

    Public Enum GameKey
        MoveForward
        MoveBackward
        MoveLeft
        MoveRight
    End Enum

    Public Enum Weapon
        Unarmed
        Knife
        Grenades
        DesertEagle
        BarettaShotgun
        MP5
        AssaultRifle_M4
        SniperRifle_M40A1
        RocketLauncher
    End Enum

End Namespace
