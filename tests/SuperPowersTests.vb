' The script's jobs, driven as the start drives them: typed commands, then the world is read.
' One class, so the tests, which share the stand-in's world, never run in parallel.
Public Class SuperPowersTests
    ''' <summary>
    ''' Everything the tests write lives under one temp folder; IniFile is the
    ''' Scripts\SuperPowersV2.ini path inside it, and Start makes this folder the current directory
    ''' before loading.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "superpowers-tests")
    Private Shared ReadOnly IniFile As String = Path.Combine(Folder, "Scripts", "SuperPowersV2.ini")

    ' A fresh world with the script loaded; the INI holds the given lines, or is missing.
    Private Shared Sub Start(ParamArray ini As String())
        ' The Scripts folder must exist before File.Delete, because File.Delete throws when the
        ' directory is missing but is silent when only the file is missing.
        Directory.CreateDirectory(Path.GetDirectoryName(IniFile))
        Environment.CurrentDirectory = Folder
        File.Delete(IniFile)
        ' With no lines given, as in most tests, the file stays deleted, so the load below runs
        ' against a missing INI and default hotkeys such as F5 apply.
        If ini.Length > 0 Then File.WriteAllLines(IniFile, ini)
        ' Loading comes last so the script reads the INI exactly as prepared above.
        Host.Load(GetType(SuperPowersV2).Assembly)
    End Sub

    ''' <summary>
    ''' Lines run in the given order, and tests depend on that, for example spawning a car before
    ''' "drive", or pressing F5 before any power key.
    ''' </summary>
    Private Shared Sub Run(ParamArray lines As String())
        For Each line In lines
            Host.Execute(line)
        Next
    End Sub

    ' Whether the last command noted a line holding the text.
    Private Shared Function Noted(text As String) As Boolean
        ' Matching is by substring, so "explosion " catches an explosion of any kind and power.
        Return World.Log.Any(Function(l) l.Contains(text))
    End Function

    Private Shared Function Player() As Ped
        Return World.Player.Character
    End Function

    Private Shared Function PedAt(x As Single, y As Single) As Ped
        ' Single throws unless exactly one ped stands at that exact X and Y, so each test spawns
        ' its peds at distinct whole-number spots where exact float comparison holds.
        Return World.GetAllPeds().Single(Function(p) p.Position.X = x AndAlso p.Position.Y = y)
    End Function

    Private Shared Function VehicleAt(x As Single, y As Single) As Vehicle
        Return World.GetAllVehicles().Single(Function(v) v.Position.X = x AndAlso v.Position.Y = y)
    End Function

#Region "The jobs"

    <Fact>
    Public Sub LoadWritesTheMissingHotkeysAndReadsThemBack()
        ' The INI gives only the activate key and a skin, so loading must add the missing hotkeys
        ' with defaults, keep F6 and apply the skin.
        Start("[HotKeys]", "Powers Activate=F6", "Skin Name=m_y_runner")
        Dim ini = File.ReadAllLines(IniFile)
        Assert.Contains("Never Wanted=F12", ini)
        Assert.Contains("Bikers=I", ini)
        Assert.Contains("Powers Activate=F6", ini)
        Assert.Equal("m_y_runner", Player.Model.ToString())
        Assert.True(Noted("REQUEST_ANIMS parachute"))
        ' F5 is only the default; with activation rebound to F6 it must do nothing.
        Run("F5")
        Assert.False(Noted("Powers ON"))
        Run("F6")
        Assert.True(Noted("Powers ON"))
    End Sub

    <Fact>
    Public Sub PowersTurnOnWithProofsAndAnExplosionAndOffWithTheSavedSkin()
        ' No INI, so F5 activates; turning on sets the "none" model, and turning off restores the
        ' saved "player" model.
        Start()
        Run("F5")
        Assert.True(Noted("Powers ON"))
        Assert.True(Noted("explosion Default of power 1 at (0, 0, 0)"))
        Assert.Equal("fire explosions collisions", Player.Proofs)
        Assert.Equal("none", Player.Model.ToString())
        Run("F5")
        Assert.True(Noted("Powers OFF"))
        Assert.Equal("player", Player.Model.ToString())
    End Sub

    <Fact>
    Public Sub UpkeepRefillsAndArmsWhileOnAndClearsWhenOff()
        Start()
        ' Powers on, the player drives a car at speed 1 with health 50 and wanted level 3; one
        ' tick of upkeep must give the values below.
        Run("F5", "car 0 0 0", "drive 1", "health 50", "wanted 3", "tick 1")
        Assert.Equal(149, Player.Health)
        Assert.Equal(1, Player.Armor)
        Assert.Equal(999, Player.Accuracy)
        Assert.Equal(30000, Player.Weapons.RocketLauncher.Ammo)
        Assert.True(Game.DisableMaxAmmoLimit)
        Assert.Equal(6, World.Player.WantedLevel)
        Assert.False(Player.CurrentVehicle.CanBeDamaged)
        Assert.Equal("bullets fire explosions collisions melee", Player.CurrentVehicle.Proofs)
        ' After turning off, the next tick must strip the proofs and restore the ammo limit.
        Run("F5", "tick 1")
        Assert.Equal("", Player.Proofs)
        Assert.False(Game.DisableMaxAmmoLimit)
    End Sub

    <Fact>
    Public Sub NeverWantedDropsTheWantedLevelEachTick()
        Start()
        ' Never Wanted toggles on F12 only once powers are on.
        Run("F5", "F12")
        Assert.True(Noted("Never Wanted ON"))
        Run("wanted 4", "tick 1")
        Assert.Equal(0, World.Player.WantedLevel)
        ' A second F12 turns it off, so the next wanted level survives the tick.
        Run("F12", "wanted 2", "tick 1")
        Assert.Equal(2, World.Player.WantedLevel)
    End Sub

    <Fact>
    Public Sub SuperAirChargesWhileHeldAndOnReleasePushesWhatIsInFront()
        Start()
        ' Ped at y 5 and object at y 10 lie in front; the ped and object at y -10 lie behind; the
        ' car at (3, 8) gets a driver below. The car is the fourth entity made here and is logged
        ' as vehicle 4.
        Run("F5", "ped 0 5 0", "ped 0 -10 0", "car 3 8 0", "object 0 10 0", "object 0 -10 0")
        Dim driver = World.CreatePed("ped", New Vector3(3, 8, 0))
        driver.Task.WarpIntoVehicle(VehicleAt(3, 8), VehicleSeat.Driver)
        ' Holding J for 10 charges; the release hits only what is in front: the near ped dies, the
        ' driver drives off, object 5 is pushed, and object 6 and the ped behind are left alone.
        Run("hold J 10")
        Assert.True(Noted("plays melee_counters/dodge_back"))
        Assert.True(Noted("SMASH_CAR_WINDOW vehicle 4, 0"))
        Assert.True(Noted($"{driver} cruises off in vehicle 4"))
        Assert.True(Noted("object 5 pushed"))
        Assert.False(Noted("object 6 pushed"))
        Assert.True(PedAt(0, 5).isDead())
        Assert.True(Noted("flees from player"))
        Assert.False(PedAt(0, -10).isDead())
        ' While charging, the frame draws 6 items; one tick later only 2 remain, one a full-screen
        ' 1280 x 720 rectangle.
        Assert.Equal(6, Game.LastFrame.Drawn.Count)
        Run("tick 1")
        Assert.Contains(Game.LastFrame.Drawn, Function(d) d.StartsWith("rectangle 1280 x 720"))
        Assert.Equal(2, Game.LastFrame.Drawn.Count)
    End Sub

    <Fact>
    Public Sub DuplicatesJoinThePlayersGroupUpToThreeAndAreDismissed()
        Start()
        ' Four presses yield only three duplicates, the cap this test checks.
        Run("F5", "Insert", "Insert", "Insert", "Insert")
        Dim duplicates = World.GetAllPeds().Where(Function(p) p IsNot Player()).ToList()
        Assert.Equal(3, duplicates.Count)
        Assert.Equal(3, World.Player.Group.MemberCount)
        Assert.All(duplicates, Sub(p)
                                   Assert.Equal(RelationshipGroup.Player, p.RelationshipGroup)
                                   Assert.Equal(30000, p.Weapons.MP5.Ammo)
                                   Assert.Equal("none", p.Model.ToString())
                                   ' The 0.01 margin allows for float rounding at a spawn distance
                                   ' of 3.
                                   Assert.True(p.Position.DistanceTo(Player.Position) <= 3.01)
                               End Sub)
        ' Delete must empty the group, kill each duplicate and take its MP5 ammo.
        Run("Delete")
        Assert.Equal(0, World.Player.Group.MemberCount)
        Assert.All(duplicates, Sub(p) Assert.True(p.isDead() AndAlso p.Weapons.MP5.Ammo = 0))
    End Sub

    <Fact>
    Public Sub FireVehicleSetsAlightAndBlowsUpWhatIsWithinTen()
        Start()
        ' Fire Vehicle is on and the player drives at 20; one tick must burn and blow up only what
        ' lies within 10 of the origin. The ped at (3, 3), about 4.2 away, burns; the car at 5
        ' loses its tank; the car at 20, the far ped and the player's own car are spared.
        Run("F5", "O", "car 0 0 0", "car 5 0 0", "car 20 0 0", "ped 3 3 0", "ped 30 0 0", "drive 20", "tick 1")
        Assert.True(Noted("explosion Molotov of power 2 at (0, 0, 0)"))
        Assert.True(PedAt(3, 3).IsOnFire)
        Assert.False(PedAt(30, 0).IsOnFire)
        Assert.Equal(-1, VehicleAt(5, 0).PetrolTankHealth)
        Assert.Equal(1000, VehicleAt(20, 0).PetrolTankHealth)
        Assert.Equal(1000, VehicleAt(0, 0).PetrolTankHealth)
        ' At speed 20 no Rocket explosion is added; rockets need more than 30, as checked later.
        Assert.False(Noted("Rocket"))
    End Sub

    <Fact>
    Public Sub FlightFliesAnInvisibleBikeWithTheMoveKeysAndLands()
        Start()
        ' The car and ped near the player are things the flight is expected to hit.
        Run("F5", "car 3 3 0", "ped 2 2 0", "X")
        Dim bike = Player.CurrentVehicle
        Assert.Equal("faggio", bike.Model.ToString())
        Assert.False(bike.Visible)
        Assert.True(Noted("plays parachute/full_brake_for_landing"))
        ' Holding W for 50 sets the bike's speed to 50 and hits the nearby car and ped, while the
        ' player stays upright.
        Run("hold W 50")
        Assert.Equal(50, bike.Speed)
        Assert.True(Noted("plays parachute/free_fall_fast"))
        Assert.True(Noted("SMASH_CAR_WINDOW vehicle 2, 0"))
        Assert.True(PedAt(2, 2).isRagdoll)
        Assert.False(Player.isRagdoll)
        ' Holding S for 3 brings the speed down to 49.
        Run("hold S 3")
        Assert.Equal(49, bike.Speed)
        ' A second X lands: the bike is removed and the player is on foot.
        Run("X")
        Assert.True(Noted("plays parachute/land_safe"))
        Assert.False(World.Entities.Contains(bike))
        Assert.Null(Player.CurrentVehicle)
    End Sub

    <Fact>
    Public Sub BikersRideToThePlayerAndAreDeletedOnTheSecondPress()
        Start()
        ' The first press spawns two proofed riders with blips on NRG900 bikes within 50 of the
        ' player.
        Run("F5", "I")
        Assert.True(Noted("Rider Exist"))
        Dim riders = World.GetAllPeds().Where(Function(p) p IsNot Player()).ToList()
        Assert.Equal(2, riders.Count)
        Assert.All(riders, Sub(p)
                               Assert.Equal("NRG900", p.CurrentVehicle.Model.ToString())
                               Assert.True(p.HasBlip AndAlso Not p.CanBeKnockedOffBike)
                               Assert.True(p.Position.DistanceTo(Player.Position) <= 50.01)
                           End Sub)
        Run("tick 1")
        ' After a tick the first rider heads for the player at the origin.
        Assert.True(Noted($"{riders(0)} drives to (0, 0, 0)"))
        Assert.Equal("bullets fire explosions collisions melee", riders(1).CurrentVehicle.Proofs)
        ' A second press deletes riders and bikes, leaving only the player in the world.
        Run("I")
        Assert.True(Noted("Rider Not Exist"))
        Assert.Same(Player(), World.Entities.Single())
    End Sub

    <Fact>
    Public Sub FirePunchSendsRingsOfFireOutToNinety()
        Start()
        ' Peds stand at 10, 20, 50, 80 and 100 along y; Insert first adds a duplicate, which must
        ' not burn.
        Run("F5", "Insert", "ped 0 10 0", "ped 0 20 0", "ped 0 50 0", "ped 0 80 0", "ped 0 100 0", "car 10 0 0", "car 40 0 0", "object 5 5 0", "G")
        Assert.True(Noted("plays parachute/land_safe"))
        Assert.True(Noted("explosion Molotov of power 5 at (0, 0, 0)"))
        ' Rings reach 90, so every ped up to 80 burns and falls, while the one at 100 is spared.
        For Each y In {10, 20, 50, 80}
            Assert.True(PedAt(0, y).IsOnFire AndAlso PedAt(0, y).isRagdoll)
        Next
        Assert.False(PedAt(0, 100).IsOnFire)
        Assert.False(World.GetAllPeds()(1).IsOnFire)
        Assert.Equal(-1, VehicleAt(10, 0).PetrolTankHealth)
        Assert.Equal(-1, VehicleAt(40, 0).PetrolTankHealth)
        Assert.True(Noted("APPLY_FORCE_TO_OBJECT object"))
    End Sub

    <Fact>
    Public Sub NitroSpeedsUpTheCarWithAnExplosion()
        Start()
        ' Nitro must lift a car driven at 10 to 25.
        Run("F5", "car 0 0 0", "drive 10", "N")
        Assert.Equal(25, Player.CurrentVehicle.Speed)
        Assert.True(Noted("explosion Molotov of power 2"))
    End Sub

    <Fact>
    Public Sub ExplosionAndRepairBlowsUpAtThePlayerAndRepairsTheCar()
        Start()
        ' K logs an explosion at the player's spot and repairs vehicle 2, the car.
        Run("F5", "car 0 0 0", "drive 0", "K")
        Assert.True(Noted("explosion Default of power 1 at (0, 0, 0)"))
        Assert.True(Noted("vehicle 2 repaired"))
    End Sub

    <Fact>
    Public Sub BurnAndBlastActsWithinTen()
        Start()
        ' Only targets within 10 are hit: the ped at 5 and the car at 8, not those at 15 and 12.
        Run("F5", "ped 0 5 0", "ped 0 15 0", "car 8 0 0", "car 12 0 0", "B")
        Assert.True(PedAt(0, 5).IsOnFire)
        Assert.False(PedAt(0, 15).IsOnFire)
        Assert.True(Noted("explosion Rocket of power 5 at (8, 0, 0)"))
        Assert.False(Noted("at (12, 0, 0)"))
    End Sub

    <Fact>
    Public Sub SpawnBikeLeavesAReleasedBikeAtThePlayer()
        Start()
        ' L leaves exactly one NRG900, released with "no longer needed".
        Run("F5", "L")
        Assert.Equal("NRG900", World.GetAllVehicles().Single().Model.ToString())
        Assert.True(Noted("vehicle 2 no longer needed"))
    End Sub

#End Region

#Region "The rules the jobs rest on"

    <Fact>
    Public Sub NothingButPowersActivateActsWhileThePowersAreOff()
        Start()
        Run("ped 0 5 0", "car 0 0 0", "object 0 8 0")
        ' Each key, plus ticks and a held J, runs alone with powers off, and its log is checked
        ' right after; the key is passed as the failure message.
        For Each key In {"F12", "J", "Insert", "Delete", "O", "X", "I", "G", "N", "K", "B", "L", "tick 3", "hold J 3"}
            Run(key)
            Assert.False(Noted("explosion ") OrElse Noted("PRINT_STRING") OrElse Noted("created") OrElse Noted("pushed") OrElse Noted("text:"), key)
        Next
        Assert.False(PedAt(0, 5).IsOnFire OrElse PedAt(0, 5).isDead())
    End Sub

    <Fact>
    Public Sub BrokenHotkeyInTheIniIsWrittenBackAsItsDefault()
        ' A value that is not a key falls back to F5 and is written back.
        Start("[HotKeys]", "Powers Activate=NotAKey")
        Assert.Contains("Powers Activate=F5", File.ReadAllLines(IniFile))
        Run("F5")
        Assert.True(Noted("Powers ON"))
    End Sub

    <Fact>
    Public Sub FireVehicleDoesNothingAtTenAndAddsRocketsAboveThirty()
        Start()
        ' At speed 10, Fire Vehicle neither explodes nor burns.
        Run("F5", "O", "car 0 0 0", "car 5 0 0", "ped 3 3 0", "drive 10", "tick 1")
        Assert.False(Noted("explosion "))
        Assert.False(PedAt(3, 3).IsOnFire)
        ' Above 30 a Rocket explosion is added at the car within range.
        Run("drive 35", "tick 1")
        Assert.True(Noted("explosion Rocket of power 5 at (5, 0, 0)"))
    End Sub

    <Fact>
    Public Sub SuperAirInAVehicleBreaksItsOwnDoorAndWindowsInsteadOfDodging()
        Start()
        ' In a car, J breaks door 4 and window 3 of that car, vehicle 2, and the dodge animation
        ' does not play.
        Run("F5", "car 0 0 0", "drive 0", "J")
        Assert.True(Noted("BREAK_CAR_DOOR vehicle 2, 4"))
        Assert.True(Noted("SMASH_CAR_WINDOW vehicle 2, 3"))
        Assert.False(Noted("dodge_back"))
    End Sub

    <Fact>
    Public Sub FirePunchSpawnBikeAndNitroAreRefusedWhereTheCodeSays()
        Start()
        ' In a car, G sets no one alight and L spawns no bike.
        Run("F5", "ped 0 10 0", "car 0 0 0", "drive 0", "G", "L")
        Assert.False(PedAt(0, 10).IsOnFire)
        Assert.Single(World.GetAllVehicles())
        ' After X, N leaves the current vehicle at speed 0 and logs no explosion.
        Run("car 50 50 0", "X", "N")
        Assert.Equal(0, Player.CurrentVehicle.Speed)
        Assert.False(Noted("explosion "))
    End Sub

#End Region
End Class
