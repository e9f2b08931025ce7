Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Game script that keeps all of its state in fields. The constructor reads hotkeys from settings.
''' Key handlers flip feature flags or trigger one-shot powers. Several Tick handlers, run every
''' Interval milliseconds, apply whichever flags are set. Because the methods share fields such as
''' force, waitTime, speed and myFlyingVehicle, a change in one handler can alter what another does
''' on the next tick.
''' </summary>
Public Class SuperPowersV2
    Inherits GTA.Script

    ''' <summary>
    ''' Master switch, flipped by the PowersActivate key. Most features test it. WantedLevel_Tick,
    ''' FireVehicle_Tick and Riders_Tick test only their own flags, so those keep running after
    ''' powers are turned off if they were left on.
    ''' </summary>
    Dim bPowersOn As Boolean = False
    Dim bSON1 As Boolean = False
    Dim bNeverWantedOn As Boolean = False
    Dim bFireVehicleOn As Boolean = False
    Dim bRidersOn As Boolean = False

    ''' <summary>
    ''' Key codes for the features that Activate compares against e.Key by hand. They are filled in
    ''' New from the "HotKeys" settings section.
    ''' </summary>
    Dim PowersActivate, WantedActivate, hkFusRoDah, FireVehicle, Bikers, FlyActivate As Integer
    ''' <summary>
    ''' Delay in milliseconds before the in-vehicle blast in SuperAir. SuperAir_tick lowers it by
    ''' Interval while the key is held, down to 0. SuperAir resets it to 500 when the blast ends or
    ''' is cancelled.
    ''' </summary>
    Dim waitTime As Short = 500
    ''' <summary>
    ''' Both riders and bikes are created when the Bikers key turns riders on and deleted when it
    ''' turns them off. Riders_Tick uses all four every tick while bRidersOn is set, so they must
    ''' exist whenever that flag is true.
    ''' </summary>
    Dim rider1 As Ped = Nothing
    Dim bike1 As Vehicle = Nothing
    Dim rider2 As Ped = Nothing
    Dim bike2 As Vehicle = Nothing

    ''' <summary>
    ''' Hidden vehicle that the player is warped into for flight. Fly_tick drives it each tick and
    ''' playLandAnim deletes it. Nitro and FireVehicle_Tick check for it by reference so they leave
    ''' it alone.
    ''' </summary>
    Dim myFlyingVehicle As Vehicle = Nothing
    Dim animSetFlight As AnimationSet
    Dim PowerPunchAnim As AnimationSet
    ''' <summary>
    ''' Captured once, when the script object is built. Turning powers off restores this template in
    ''' Activate, and Health_Tick restores it again on every tick while powers are off.
    ''' </summary>
    Dim SavedSkin As SkinTemplate = Player.Skin
    ''' <summary>
    ''' Charge level for the air blast. SuperAir_tick adds 0.5 per tick while the key is held.
    ''' SuperAir uses 15 + force as the blast radius and scales the particle effect by it.
    ''' GraphicsEventHandler draws it as a bar. It goes back to 0.5 after each blast.
    ''' </summary>
    Dim force As Double = 0.5
    ''' <summary>
    ''' Opacity of the screen flash. SuperAir sets it to 100 and GraphicsEventHandler subtracts 10
    ''' per drawn frame, so the flash lasts 10 frames.
    ''' </summary>
    Dim effectAlpha As Double = 0
    Dim Model_Name As String
    ''' <summary>
    ''' Player group taken at construction. Duplicates are added to it and removed from it through
    ''' this reference.
    ''' </summary>
    Dim Group As Group = Player.Group
    Dim bFlightModeOn As Boolean = False
    ''' <summary>
    ''' Forward speed that Fly_tick pushes onto myFlyingVehicle every tick. The forward key raises
    ''' it by 1 per tick up to 133, and playLandAnim sets it to 0.
    ''' </summary>
    Dim speed As Double = 1
    ''' <summary>
    ''' Model used for duplicates and riders. It is read from the "Skin Name" entry in the "HotKeys"
    ''' section, with "none" written as the default when the entry is empty.
    ''' </summary>
    Dim PedModel As Model = ReadIniString("Skin Name", "HotKeys", "none")
    Dim animSetMelee As New AnimationSet("melee_counters")
    Dim iniFile As String = ".\Scripts\Super PowersV2.ini"
    ''' <summary>
    ''' Shows sMsg on screen at once for time milliseconds, through the game's print native.
    ''' </summary>
    Private Sub msg(ByVal sMsg As String, ByVal time As Integer)
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", sMsg, time, 1)
    End Sub
    ''' <summary>
    ''' Returns a setting, first writing def when the stored value is empty or missing, so the entry
    ''' appears in the settings from then on. For example, a missing "Skin Name" gets "none" written
    ''' and "none" returned.
    ''' </summary>
    Private Function ReadIniString(ByVal opt As String, ByVal cat As String, ByVal def As String) As String
        If Settings.GetValueString(opt, cat, "") = "" Then Settings.SetValue(opt, cat, def)
        Return Settings.GetValueString(opt, cat, def)
    End Function
    Sub New()
        ' Tick handlers run every 10 ms. SuperAir_tick subtracts this same Interval from waitTime,
        ' so the countdown is tied to this value.
        Interval = 10

        ' KeyCode Or Keys.Modifiers is used as a sentinel default that no stored key equals. A
        ' match means the entry is absent, and the real default is written; for example, a missing
        ' "Powers Activate" becomes F5. The same check follows for the five keys below.
        If Settings.GetValueKey("Powers Activate", "HotKeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then Settings.SetValue("Powers Activate", "HotKeys", Keys.F5)
        If Settings.GetValueKey("Never Wanted", "HotKeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then Settings.SetValue("Never Wanted", "HotKeys", Keys.F12)
        If Settings.GetValueKey("Super Air", "HotKeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then Settings.SetValue("Super Air", "HotKeys", Keys.J)
        If Settings.GetValueKey("Fire Vehicle", "HotKeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then Settings.SetValue("Fire Vehicle", "HotKeys", Keys.O)
        If Settings.GetValueKey("Fly Activate", "HotKeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then Settings.SetValue("Fly Activate", "HotKeys", Keys.X)
        If Settings.GetValueKey("Bikers", "HotKeys", Keys.KeyCode Or Keys.Modifiers) = (Keys.KeyCode Or Keys.Modifiers) Then Settings.SetValue("Bikers", "HotKeys", Keys.I)

        ' Writes the defaults filled in above back to the settings file, so they show up for the
        ' user to edit.
        Settings.Save()

        ' Reads the keys back after the defaults were stored. The fallbacks passed here only
        ' matter if the read still fails.
        PowersActivate = Settings.GetValueKey("Powers Activate", "HotKeys", Keys.F5)
        WantedActivate = Settings.GetValueKey("Never Wanted", "HotKeys", Keys.F12)
        hkFusRoDah = Settings.GetValueKey("Super Air", "HotKeys", Keys.J)
        FireVehicle = Settings.GetValueKey("Fire Vehicle", "HotKeys", Keys.O)
        FlyActivate = Settings.GetValueKey("Fly Activate", "HotKeys", Keys.X)
        Bikers = Settings.GetValueKey("Bikers", "HotKeys", Keys.I)

        ' These five powers are bound straight to handlers instead of being tested in Activate,
        ' and their defaults are not written to the file. Each handler checks bPowersOn itself, so
        ' the keys do nothing while powers are off.
        BindKey(Settings.GetValueKey("Fire Punch", "HotKeys", Keys.G), AddressOf FirePunch)
        BindKey(Settings.GetValueKey("Nitro", "HotKeys", Keys.N), AddressOf Nitro)
        BindKey(Settings.GetValueKey("Explosion And Repair", "HotKeys", Keys.K), AddressOf ExplosionAndRepair)
        BindKey(Settings.GetValueKey("Burn And Blast", "HotKeys", Keys.B), AddressOf Burn)
        BindKey(Settings.GetValueKey("Spawn Bike", "HotKeys", Keys.L), AddressOf SpawnBike)

        ' Applies the configured skin at load time, whether or not powers are on, and refreshes
        ' PedModel from the same entry.
        Player.Model = ReadIniString("Skin Name", "HotKeys", "none")
        PedModel = ReadIniString("Skin Name", "HotKeys", "none")

        ' Both animation sets name the "parachute" dictionary. It is requested here so the flight
        ' and punch animations are loaded before they are first played.
        PowerPunchAnim = New AnimationSet("parachute")
        animSetFlight = New AnimationSet("parachute")
        Native.Function.Call("request_anims", animSetFlight.Name)
    End Sub
    ''' <summary>
    ''' Single KeyDown handler for all toggles. The powers toggle is checked first, so the later
    ''' checks see its new state. The other features are ignored while bPowersOn is false. Insert
    ''' and Delete are fixed keys, not read from settings.
    ''' </summary>
    Private Sub Activate(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles Me.KeyDown
        If (e.Key = PowersActivate) Then
            bPowersOn = Not bPowersOn
            If bPowersOn Then
                ' Sets the middle three proof flags and leaves the first and last off. Health_Tick
                ' repeats this call on every tick while powers are on.
                Player.Character.MakeProofTo(False, True, True, True, False)
                Player.Model = ReadIniString("Skin Name", "HotKeys", "none")
                World.AddExplosion(Player.Character.Position)
                msg("Powers ON", 3000)
            Else
                ' Restores the skin saved at construction. The model set from the settings is not
                ' reverted separately.
                Player.Skin.Template = SavedSkin
                msg("Powers OFF", 3000)
            End If
        End If
        ' Key down only plays the charge sound. SuperAir_tick builds up the charge while the key
        ' is held, and the blast itself fires on key up in SuperAir.
        If (bPowersOn AndAlso e.Key = hkFusRoDah) Then
            If (Not Player.Character.isDead() AndAlso Not Player.Character.isGettingUp() AndAlso Not Player.Character.isGettingIntoAVehicle()) Then
                PlaySound(".\Scripts\SuperPowers\fdr1.wav")
            End If
        End If
        If bPowersOn Then
            Dim duplicate As Ped
            Dim member As Ped
            Select Case e.Key
                Case Keys.Insert
                    ' Creates a duplicate only while the group has fewer than 3 members, so this
                    ' path caps the group at three.
                    If Not (Group.MemberCount >= 3) Then
                        duplicate = World.CreatePed(PedModel, Player.Character.Position.Around(3), RelationshipGroup.Player)
                        AddToGroup(duplicate)
                    End If
                ' Strips weapons from every member, kills them, hands them back to the game, and
                ' then empties the group so new duplicates can be added.
                Case Keys.Delete
                    For Each member In Group
                        member.Weapons.RemoveAll()
                        member.Die()
                        member.NoLongerNeeded()
                    Next member
                    Group.RemoveAllMembers()
            End Select
        End If
        ' Only flips the flag. WantedLevel_Tick does the clearing on each tick.
        If (bPowersOn AndAlso e.Key = WantedActivate) Then
            bNeverWantedOn = Not bNeverWantedOn
            If bNeverWantedOn Then
                msg("Never Wanted ON", 3000)
            Else
                msg("Never Wanted OFF", 3000)
            End If
        End If
        If (bPowersOn AndAlso e.Key = FireVehicle) Then
            bFireVehicleOn = Not bFireVehicleOn
            If bFireVehicleOn Then
                msg("FireVehicle ON", 3000)
            Else
                msg("FireVehicle OFF", 3000)
            End If
        End If
        If bPowersOn AndAlso e.Key = FlyActivate Then
            ' Flight is toggled only while the player is not getting up, entering a vehicle or
            ' dead. Otherwise the key press is ignored and the flag stays as it was.
            If (Not Player.Character.isGettingUp() AndAlso Not Player.Character.isGettingIntoAVehicle() AndAlso Not Player.Character.isDead()) Then
                bFlightModeOn = Not bFlightModeOn
                If bFlightModeOn Then
                    msg("Flight ON", 3000)
                    ' The scooter is spawned high above a point near the player, then hidden, made
                    ' undamageable and moved in front of the player. The spawn point is never
                    ' where it is used.
                    myFlyingVehicle = World.CreateVehicle("faggio", Player.Character.Position.Around(20) + Vector3.WorldUp * 130)
                    myFlyingVehicle.Visible = False
                    myFlyingVehicle.CanBeDamaged = False
                    myFlyingVehicle.CanBeVisiblyDamaged = False

                    Player.Character.Task.ClearAllImmediately()
                    myFlyingVehicle.MakeProofTo(True, True, True, False, True)
                    myFlyingVehicle.Position = Player.Character.Position + Player.Character.Direction
                    myFlyingVehicle.Rotation = Game.CurrentCamera.Rotation
                    ' The player is warped in only if the brake animation is actually playing 100
                    ' ms later. The animation is then replayed once seated, so the player keeps
                    ' the flying pose inside the hidden vehicle.
                    Player.Character.Animation.Play(animSetFlight, "full_brake_for_landing", 5, AnimationFlags.None Or AnimationFlags.Unknown05)
                    Wait(100)
                    If Player.Character.Animation.isPlaying(animSetFlight, "full_brake_for_landing") Then
                        Player.Character.Task.WarpIntoVehicle(myFlyingVehicle, VehicleSeat.Driver)
                    End If
                    Wait(50)
                    Player.Character.Animation.Play(animSetFlight, "full_brake_for_landing", 5, AnimationFlags.None Or AnimationFlags.Unknown05)
                    myFlyingVehicle.ApplyForce(Vector3.WorldUp * 5)
                    ' Blocks this script for a second, so no other handler of it runs during
                    ' takeoff.
                    Wait(1000)
                Else
                    msg("Flight OFF", 3000)
                    ' Landing clears tasks, deletes the vehicle and runs the height-based landing
                    ' animations before this point is reached.
                    clearTasksAndPlayLandAnim()
                    myFlyingVehicle.Delete()
                End If
            End If
        End If
        ' Each rider and bike is spawned at its own random point up to 50 units away, so a rider
        ' can start far from the bike it is warped onto. The short waits give the game time to
        ' create each entity before the next step uses it.
        If bPowersOn AndAlso e.Key = Bikers Then
            bRidersOn = Not bRidersOn
            If bRidersOn Then
                rider1 = World.CreatePed(PedModel, Player.Character.Position.Around(50))
                bike1 = World.CreateVehicle("NRG900", Player.Character.Position.Around(50))
                Wait(100)
                rider2 = World.CreatePed(PedModel, Player.Character.Position.Around(50))
                bike2 = World.CreateVehicle("NRG900", Player.Character.Position.Around(50))
                Wait(100)
                rider1.Task.WarpIntoVehicle(bike1, VehicleSeat.Driver)
                rider2.Task.WarpIntoVehicle(bike2, VehicleSeat.Driver)
                Wait(100)
                rider1.AttachBlip()
                rider2.AttachBlip()
                ' Drives to where the player is right now. Riders_Tick issues this again on every
                ' tick so the riders keep following.
                rider1.Task.DriveTo(Player.Character.Position.Around(0), 50, False, True)
                rider1.Task.AlwaysKeepTask = True
                rider2.Task.DriveTo(Player.Character.Position.Around(0), 50, False, True)
                rider2.Task.AlwaysKeepTask = True
                rider1.CanBeKnockedOffBike = False
                rider2.CanBeKnockedOffBike = False
                msg("Rider Exist", 3000)
            Else
                msg("Rider Not Exist", 3000)
                ' Releases the entities to the game first, waits two seconds, then deletes them.
                rider1.NoLongerNeeded()
                bike1.NoLongerNeeded()
                rider2.NoLongerNeeded()
                bike2.NoLongerNeeded()
                Wait(2000)
                rider1.Delete()
                bike1.Delete()
                rider2.Delete()
                bike2.Delete()
            End If
        End If
    End Sub
    ''' <summary>
    ''' While powers are on, this re-applies the skin from the settings and the proof flags on every
    ''' tick. It heals whenever health or armor is under 100. Example: health 50 with armor 100
    ''' becomes 149 and 101. Because either value triggers it, health 120 with armor 90 still rises
    ''' to 219 while armor goes up by 1.
    ''' </summary>
    Private Sub Health_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Tick
        If bPowersOn Then
            Player.Model = ReadIniString("Skin Name", "HotKeys", "none")
            Player.Character.MakeProofTo(False, True, True, True, False)
            If Player.Character.Health < 100 Or Player.Character.Armor < 100 Then
                Player.Character.Health += 99
                Player.Character.Armor += 1
            End If
        Else
            ' While powers are off, this clears all proof flags and restores the saved skin on
            ' every tick. Any proof set elsewhere therefore lasts at most one tick in that state.
            Player.Character.MakeProofTo(False, False, False, False, False)
            Player.Skin.Template = SavedSkin
        End If
    End Sub
    ''' <summary>
    ''' Per-tick upkeep while powers are on. It makes the current vehicle proof and undamageable,
    ''' sets high accuracy and stops windscreen ejection. It raises any wanted level above 2
    ''' straight to 6. It tops up ammo.
    ''' </summary>
    Private Sub AmmoAndCarHealthAndOthers_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Tick
        If bPowersOn AndAlso Exists(Player.Character.CurrentVehicle) Then Player.Character.CurrentVehicle.MakeProofTo(True, True, True, True, True)
        If bPowersOn AndAlso Exists(Player.Character.CurrentVehicle) Then Player.Character.CurrentVehicle.CanBeDamaged = False
        If bPowersOn AndAlso Exists(Player.Character.CurrentVehicle) Then Player.Character.CurrentVehicle.CanBeVisiblyDamaged = False
        If bPowersOn Then Player.Character.Accuracy = 999
        If bPowersOn Then Player.Character.WillFlyThroughWindscreen = False
        If bPowersOn AndAlso Player.WantedLevel > 2 Then Player.WantedLevel = 6
        If bPowersOn Then
            ' The ammo cap is lifted so the 30000 refills below are not clamped. It is switched
            ' back on when powers are off.
            Game.DisableMaxAmmoLimit = True
            With Player.Character
                .Weapons.BarettaShotgun.Ammo = 30000
                .Weapons.Grenades.Ammo = 30000
                .Weapons.DesertEagle.Ammo = 30000
                .Weapons.Knife.Ammo = 1
                .Weapons.MP5.Ammo = 30000
                .Weapons.AssaultRifle_M4.Ammo = 30000
                .Weapons.SniperRifle_M40A1.Ammo = 30000
                .Weapons.RocketLauncher.Ammo = 30000
            End With
        Else
            Game.DisableMaxAmmoLimit = False
        End If
    End Sub
    ''' <summary>
    ''' Sets off an explosion at the player, then repairs the player's vehicle if there is one, so
    ''' the vehicle is fixed after the blast.
    ''' </summary>
    Private Sub ExplosionAndRepair()
        If bPowersOn Then
            World.AddExplosion(Player.Character.Position)
            If Exists(Player.Character.CurrentVehicle) Then Player.Character.CurrentVehicle.Repair()
        End If
    End Sub
    Private Sub Nitro()
        If bPowersOn Then
            ' Skipped in the flight vehicle, because Fly_tick sets that vehicle's speed on every
            ' tick.
            If Exists(Player.Character.CurrentVehicle) AndAlso Player.Character.CurrentVehicle Is myFlyingVehicle Then Return
            ' Adds 15 to the current speed and drops a small fire explosion at the player as the
            ' boost effect.
            If Exists(Player.Character.CurrentVehicle) Then Player.Character.CurrentVehicle.Speed += 15
            If Exists(Player.Character.CurrentVehicle) Then World.AddExplosion(Player.Character.Position, ExplosionType.Molotov, 2, False, False)
        End If
    End Sub
    Private Sub WantedLevel_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Tick
        If bNeverWantedOn Then
            ' Six is taken off any level above zero, and 6 is the highest level Activate sets, so
            ' one tick clears it.
            If (Player.WantedLevel > 0) Then Player.WantedLevel -= 6
        Else
            Player.WantedLevel += 0
        End If
    End Sub
    ''' <summary>
    ''' Sets up a new group member. It returns early for peds that do not exist or are already
    ''' members, so calling it twice is harmless. The member gets the player's current weapon and an
    ''' MP5 with 30000 rounds, joins the player's relationship group, and cannot be hurt by that
    ''' group.
    ''' </summary>
    Private Sub AddToGroup(ByVal p As Ped)
        If Not Exists(p) Then Return
        If Group.isMember(p) Then Return
        p.CurrentRoom = Player.Character.CurrentRoom
        p.WillDoDrivebys = True
        p.PriorityTargetForEnemies = True
        p.DuckWhenAimedAtByGroupMember = False
        p.SetPathfinding(True, True, True)
        p.AlwaysDiesOnLowHealth = True
        p.Accuracy = 100
        p.MakeProofTo(True, True, True, True, True)
        Dim w As Weapon = Player.Character.Weapons.Current
        p.Weapons(w).Ammo = 30000
        p.Weapons.MP5.Ammo = 30000
        p.Weapons.Select(w)
        p.RelationshipGroup = RelationshipGroup.Player
        p.ChangeRelationship(RelationshipGroup.Player, Relationship.Companion)
        p.CantBeDamagedByRelationshipGroup(RelationshipGroup.Player, True)
        Group.AddMember(p)
        ' Shows the new member count, which is at most 3 when this is called from the Insert key.
        Game.DisplayText(Group.MemberCount & " Duplicate")
    End Sub
    ''' <summary>
    ''' Fires the air blast when the hotkey is released, using the force and waitTime built up by
    ''' SuperAir_tick. In a vehicle it waits waitTime, then blows the player's own windows and a
    ''' door. On foot it faces the camera and plays a dodge; it cancels, resetting the charge, if
    ''' the player is ragdolled by then. Then it pushes vehicles, peds and objects in front of the
    ''' player.
    ''' </summary>
    Private Sub SuperAir(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles Me.KeyUp
        If (bPowersOn AndAlso e.Key = hkFusRoDah) Then
            If (Not Player.Character.isDead() AndAlso Not Player.Character.isGettingUp() AndAlso Not Player.Character.isGettingIntoAVehicle()) Then
                Dim dmg As Double
                Dim ownVehicle As Vehicle = Player.Character.CurrentVehicle
                ' Example: holding the key for 20 ticks makes force 0.5 + 20 × 0.5 = 10.5, which
                ' gives a radius of 25.5.
                Dim radius As Double = 15 + force
                dmg = 0

                ' The object list is taken before any waits. Entities that vanish in the meantime
                ' are filtered out by the Exists checks below.
                Dim objects() As [Object] = World.GetAllObjects()
                Dim forward As Vector3 = Game.CurrentCamera.Direction
                ' Sample points at 1, 8 and 20 units ahead along the aim direction. Targets count
                ' as hit when they are close enough to any of the three.
                Dim ViewFrontPoint As Vector3 = Player.Character.Position + forward
                Dim smashWindowNearPoint As Vector3 = Player.Character.Position + forward * 8
                Dim smashWindowFarPoint As Vector3 = Player.Character.Position + forward * 20

                If Exists(ownVehicle) Then
                    Wait(waitTime)
                    Native.Function.Call("BREAK_CAR_DOOR", ownVehicle, 4, False)
                    Native.Function.Call("SMASH_CAR_WINDOW", ownVehicle, 0)
                    Native.Function.Call("SMASH_CAR_WINDOW", ownVehicle, 1)
                    Native.Function.Call("SMASH_CAR_WINDOW", ownVehicle, 2)
                    Native.Function.Call("SMASH_CAR_WINDOW", ownVehicle, 3)
                Else
                    If Exists(Game.DefaultCamera) Then
                        Player.Character.Heading = Game.CurrentCamera.Heading

                        Player.Character.Animation.Play(animSetMelee, "dodge_back", 1)
                        Wait(1000)

                        If Player.Character.isRagdoll Then
                            force = 0.5
                            waitTime = 500
                            Return
                        End If
                    End If
                    ' On foot the push direction follows the body, which was just turned to the
                    ' camera heading, rather than the raw camera direction.
                    forward = Player.Character.Direction
                End If
                PlaySound(".\Scripts\SuperPowers\fdr2.wav")
                Dim effPos As Vector3 = Player.Character.Position
                effPos += forward
                ' The search sphere is centred radius units ahead of effPos and has that same
                ' radius, so it reaches from effPos out to twice the radius along forward.
                Dim vehicles() As Vehicle = World.GetVehicles(effPos + forward * radius, radius)
                Dim effect As Integer = Native.Function.Call(Of Integer)("START_PTFX_ON_PED_BONE", "bang_dusty", Player.Character, 0, 1.0, 0, 0, 0, 0, 1205, 1.0 * force)
                effectAlpha = 100
                Dim target As Ped = Nothing
                Dim veh As Vehicle
                Dim nearbyObject As [Object]
                Dim nearbyPed As Ped
                Dim car As Vehicle
                For Each veh In vehicles
                    If (Exists(veh)) Then
                        If (veh.Position.DistanceTo(ViewFrontPoint) <= 2) OrElse (veh.Position.DistanceTo(smashWindowNearPoint) <= 8) OrElse (veh.Position.DistanceTo(smashWindowFarPoint) <= 26) Then
                            ' Push strength falls off with distance and never goes below 1.
                            ' Example: radius 25.5 and a vehicle 10.5 away gives 15, while a
                            ' vehicle 30 away gives -4.5, which is raised to 1.
                            dmg = radius - effPos.DistanceTo(veh.Position)

                            If dmg < 1 Then dmg = 1

                            veh.ApplyForce(Vector3.WorldUp * 2 + forward * dmg, Vector3.WorldUp)

                            ' Only vehicles within 10 units of effPos lose all their windows and
                            ' doors. Farther ones are only pushed.
                            If (effPos.DistanceTo(veh.Position) < 10) Then
                                Native.Function.Call("SMASH_CAR_WINDOW", veh, 0)
                                Native.Function.Call("SMASH_CAR_WINDOW", veh, 1)
                                Native.Function.Call("SMASH_CAR_WINDOW", veh, 2)
                                Native.Function.Call("SMASH_CAR_WINDOW", veh, 3)
                                Native.Function.Call("BREAK_CAR_DOOR", veh, 0, False)
                                Native.Function.Call("BREAK_CAR_DOOR", veh, 1, False)
                                Native.Function.Call("BREAK_CAR_DOOR", veh, 2, False)
                                Native.Function.Call("BREAK_CAR_DOOR", veh, 3, False)
                                Native.Function.Call("BREAK_CAR_DOOR", veh, 4, False)
                                Native.Function.Call("BREAK_CAR_DOOR", veh, 5, False)
                            End If
                            ' Stops pushed vehicles from blowing up during the blast. Near the end
                            ' of this method it is switched back on only for vehicles still within
                            ' 8 units of effPos.
                            Native.Function.Call("SET_VEHICLE_EXPLODES_ON_HIGH_EXPLOSION_DAMAGE", veh, False)
                            target = veh.GetPedOnSeat(VehicleSeat.Driver)
                            ' Other drivers are made to drive off at speed. The player is never
                            ' retasked.
                            If (Exists(target)) AndAlso target <> Player.Character Then
                                target.Task.ClearAll()
                                target.Task.CruiseWithVehicle(veh, 100)
                            End If
                        End If
                    End If
                Next veh
                Dim peds() As Ped = World.GetPeds(effPos + forward * radius, radius)
                For Each nearbyPed In peds
                    ' Peds sitting in vehicles are skipped, so they are moved only through their
                    ' vehicle. Peds use a 6-unit test at the nearest point, where vehicles use 2.
                    If Exists(nearbyPed) AndAlso nearbyPed <> Player.Character AndAlso Not nearbyPed.isSittingInVehicle() Then
                        If (nearbyPed.Position.DistanceTo(ViewFrontPoint) <= 6) OrElse (nearbyPed.Position.DistanceTo(smashWindowNearPoint) <= 8) OrElse (nearbyPed.Position.DistanceTo(smashWindowFarPoint) <= 26) Then
                            nearbyPed.Task.ClearAll()
                            nearbyPed.PreventRagdoll = False
                            nearbyPed.Euphoria.BodyBalance.Start(5000)

                            If (Exists(nearbyPed.CurrentVehicle)) Then
                                nearbyPed.Task.ClearAll()
                                nearbyPed.WillFlyThroughWindscreen = True
                                Native.Function.Call("SET_PED_FORCE_FLY_THROUGH_WINDSCREEN", nearbyPed)
                            End If
                            dmg = radius - effPos.DistanceTo(nearbyPed.Position)

                            If dmg < 1 Then dmg = 1

                            ' Adds (up / 4 + forward) × dmg to the velocity. For example, dmg 15
                            ' adds 3.75 upward plus 15 times the forward vector.
                            nearbyPed.Velocity += (Vector3.WorldUp / 4 + forward) * dmg
                            nearbyPed.ApplyForce(Vector3.WorldUp, Vector3.WorldUp)
                            nearbyPed.Task.FleeFromChar(Player.Character, False, 5000)
                        End If
                    End If
                Next nearbyPed
                For Each nearbyObject In objects
                    If Exists(nearbyObject) Then
                        ' Objects use only the search sphere plus an on-screen test, not the three
                        ' sample points. They are detached before being pushed so attached props
                        ' can move.
                        If (nearbyObject.Position.DistanceTo(effPos + forward * radius) < radius) Then
                            If Native.Function.Call(Of Boolean)("IS_OBJECT_ON_SCREEN", nearbyObject) Then
                                dmg = radius - effPos.DistanceTo(nearbyObject.Position)

                                If dmg < 1 Then dmg = 1

                                nearbyObject.Detach()
                                nearbyObject.ApplyForce(Vector3.WorldUp * 2 + forward * dmg, Vector3.WorldUp)
                            End If
                        End If
                    End If
                Next nearbyObject
                ' After 200 ms, peds that still meet the hit test but did not fall into ragdoll
                ' are killed outright.
                Wait(200)
                For Each nearbyPed In peds
                    If Exists(nearbyPed) AndAlso nearbyPed <> Player.Character AndAlso Not nearbyPed.isSittingInVehicle() Then
                        If (nearbyPed.Position.DistanceTo(ViewFrontPoint) <= 6) OrElse (nearbyPed.Position.DistanceTo(smashWindowNearPoint) <= 8) OrElse (nearbyPed.Position.DistanceTo(smashWindowFarPoint) <= 26) Then
                            If Not nearbyPed.isRagdoll Then nearbyPed.Die()
                        End If
                    End If
                Next nearbyPed
                ' The dust effect is kept for about a second before it is stopped.
                Wait(1000)

                Native.Function.Call("stop_ptfx", effect)

                For Each car In vehicles
                    If Exists(car) Then
                        If car.Position.DistanceTo(effPos) <= 8 Then
                            Native.Function.Call("SET_VEHICLE_EXPLODES_ON_HIGH_EXPLOSION_DAMAGE", car, True)
                        End If
                    End If
                Next car

                Player.Character.Invincible = False
                ' Resets the charge so the next press starts again from 0.5 and a 500 ms delay.
                force = 0.5
                waitTime = 500
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds the charge while the air-blast key is held and the player is able to act. Example: 50
    ''' ticks bring waitTime from 500 down to 0 and force from 0.5 up to 25.5. On foot with no
    ''' movement key held, the player is turned to face the camera, so the blast goes where the view
    ''' points.
    ''' </summary>
    Private Sub SuperAir_tick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Tick
        If bPowersOn AndAlso Game.isKeyPressed(hkFusRoDah) Then
            If (Not Player.Character.isDead() AndAlso Not Player.Character.isGettingUp() AndAlso Not Player.Character.isGettingIntoAVehicle()) Then
                If waitTime > 0 Then
                    waitTime -= Interval
                    If waitTime < 0 Then
                        waitTime = 0
                    End If
                End If
                force += 0.5
                If Not Player.Character.isSittingInVehicle() AndAlso
                    Not Game.isGameKeyPressed(GameKey.MoveForward) AndAlso
                    Not Game.isGameKeyPressed(GameKey.MoveBackward) AndAlso
                    Not Game.isGameKeyPressed(GameKey.MoveLeft) AndAlso
                    Not Game.isGameKeyPressed(GameKey.MoveRight) Then

                    Player.Character.Task.TurnTo(Player.Character.Position + Game.CurrentCamera.Direction)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Draws two things while powers are on: the fading blue flash set by SuperAir, and a red
    ''' charge bar. The bar loop draws rectangles of width 10 × i for each whole i from 0 to force,
    ''' so the widest is 10 × floor(force); force 3.5 draws widths 0, 10, 20 and 30.
    ''' </summary>
    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GraphicsEventArgs) Handles MyBase.PerFrameDrawing
        If bPowersOn Then
            If effectAlpha > 0 Then
                e.Graphics.DrawRectangle(Game.Resolution.Width / 2, Game.Resolution.Height / 2, Game.Resolution.Width, Game.Resolution.Height, Color.FromArgb(effectAlpha, 0, 100, 200))
                effectAlpha -= 10
            End If
            Dim i As Double
            For i = 0 To force
                e.Graphics.DrawRectangle(Game.Resolution.Width / 2, Game.Resolution.Height - 50, 10 * i, 10, Color.FromArgb(100, 255, 0, 0))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Loads the file and then plays it without waiting for it to finish. Any exception, such as a
    ''' missing file, is swallowed, so a missing sound never stops a power.
    ''' </summary>
    Private Sub PlaySound(ByVal sFile)
        Try
            Dim sPlayer As New System.Media.SoundPlayer()
            sPlayer.SoundLocation = sFile
            sPlayer.Load()
            sPlayer.Play()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Sets every ped within 10 units on fire, then sets off a rocket-type explosion on the ground
    ''' under every vehicle within 10 units, including any vehicle the player is in.
    ''' </summary>
    Private Sub Burn()
        If bPowersOn Then
            Dim nearbyPed As Ped
            Dim peds() As Ped = World.GetPeds(Player.Character.Position, 10)
            For Each nearbyPed In peds
                nearbyPed.isOnFire = True
            Next nearbyPed
        End If
        If bPowersOn Then
            Dim veh As Vehicle
            Dim vehicles() As Vehicle = World.GetVehicles(Player.Character.Position, 10)
            For Each veh In vehicles
                World.AddExplosion(veh.Position.ToGround(), ExplosionType.Rocket, 5, True, False)
            Next veh
        End If
    End Sub
    ''' <summary>
    ''' Each tick while enabled, driving faster than 15 drops fire at the player, ignites nearby
    ''' peds, and sets other nearby vehicles' fuel tanks to -1 with a fire explosion under them.
    ''' Above 30 they also get a rocket explosion, so both blasts land on the same tick. The flight
    ''' vehicle returns early, so flying never triggers this.
    ''' </summary>
    Private Sub FireVehicle_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Tick
        If bFireVehicleOn Then
            If Exists(Player.Character.CurrentVehicle) AndAlso Player.Character.CurrentVehicle Is myFlyingVehicle Then Return
            If Exists(Player.Character.CurrentVehicle) AndAlso Player.Character.CurrentVehicle.Speed > 15 Then World.AddExplosion(Player.Character.Position, ExplosionType.Molotov, 2, False, False)
        End If
        If bFireVehicleOn Then
            Dim nearbyPed As Ped
            Dim peds() As Ped = World.GetPeds(Player.Character.Position, 10)
            For Each nearbyPed In peds
                If (Exists(Player.Character.CurrentVehicle) AndAlso Player.Character.CurrentVehicle.Speed > 15 AndAlso Exists(nearbyPed)) Then nearbyPed.isOnFire = True
            Next nearbyPed
        End If
        If bFireVehicleOn Then
            Dim veh As Vehicle
            Dim vehicles() As Vehicle = World.GetVehicles(Player.Character.Position, 10)
            For Each veh In vehicles
                If (Exists(Player.Character.CurrentVehicle) AndAlso Player.Character.CurrentVehicle.Speed > 15 AndAlso Exists(veh)) AndAlso Not veh Is Player.Character.CurrentVehicle Then
                    veh.PetrolTankHealth = -1
                    World.AddExplosion(veh.Position.ToGround(), ExplosionType.Molotov, 5, True, False)
                End If
            Next veh
        End If
        If bFireVehicleOn Then
            Dim veh As Vehicle
            Dim vehicles() As Vehicle = World.GetVehicles(Player.Character.Position, 10)
            For Each veh In vehicles
                If (Exists(Player.Character.CurrentVehicle) AndAlso Player.Character.CurrentVehicle.Speed > 30 AndAlso Exists(veh)) AndAlso Not veh Is Player.Character.CurrentVehicle Then
                    veh.PetrolTankHealth = -1
                    World.AddExplosion(veh.Position.ToGround(), ExplosionType.Rocket, 5, True, False)
                End If
            Next veh
        End If
    End Sub
    ''' <summary>
    ''' Works only on foot. It spawns a bike at the player's position and hands it straight to the
    ''' game, so the script keeps no reference to it.
    ''' </summary>
    Private Sub SpawnBike()
        If bPowersOn Then
            If Player.Character.isInVehicle() Then Return
            Dim v As Vehicle = World.CreateVehicle("NRG900", Player.Character.Position.Around(0))
            v.NoLongerNeeded()
        End If
    End Sub
    ''' <summary>
    ''' Ground-pound power that works only on foot. The player is made fully proof, switched to
    ''' fists and wrapped in fire for about 2.3 seconds while the landing animation plays. Then six
    ''' rings fire outward 175 ms apart: up to 15, 14–30, 29–45, 44–60, 59–75 and 74–90 units. The
    ''' upward push falls from 8 to 2. Rings overlap by one unit, so something at 14.5 is hit twice.
    ''' Proofs are cleared at the end.
    ''' </summary>
    Private Sub FirePunch()
        If (bPowersOn AndAlso Exists(Player.Character) AndAlso Not Player.Character.isInVehicle()) Then
            Player.Character.MakeProofTo(True, True, True, True, True)
            Player.Character.Weapons.Select(Weapon.Unarmed)
            World.AddExplosion(Player.Character.Position, ExplosionType.Molotov, 5, True, False)
            Dim fireEffect As Integer = Native.Function.Call(Of Integer)("START_PTFX_ON_PED_BONE", "ambient_fire_generic", Player.Character, 0, 0, 0, 0, 0, 0, 1232, 1.0)
            Wait(1500)
            Player.Character.Task.PlayAnimation(PowerPunchAnim, "land_safe", 10, AnimationFlags.Unknown01)
            Wait(800)
            Native.Function.Call("STOP_PTFX", fireEffect)
            Dim ped1 As Ped
            Dim peds1 As Ped()

            Dim vehicle1 As Vehicle
            Dim vehicles1 As Vehicle()

            Dim object1 As [Object]
            Dim objects1 As [Object]()

            peds1 = World.GetAllPeds()

            For Each ped1 In peds1
                ' Peds in the player's relationship group are spared, which includes duplicates
                ' added by AddToGroup. Peds created without that group, such as the riders, are
                ' not spared.
                If Exists(ped1) AndAlso Not ped1.RelationshipGroup = RelationshipGroup.Player Then
                    If Player.Character.Position.DistanceTo(ped1.Position) <= 15 Then
                        ' The lower bound of 1 keeps the ring from acting on anything standing
                        ' right on the player.
                        If Player.Character.Position.DistanceTo(ped1.Position) >= 1 Then
                            ped1.ForceRagdoll(2000)
                            Native.Function.Call("APPLY_FORCE_TO_PED", ped1, True, 0.0F, 0.0F, 8.0F, 0.0F, 0.0F, 0.0F, True, False, True, True)
                            ped1.IsOnFire = True
                        End If
                    End If
                End If
            Next ped1

            vehicles1 = World.GetAllVehicles()

            For Each vehicle1 In vehicles1
                If Exists(vehicle1) Then
                    ' Vehicles in the first ring are lifted, set on fire and have their fuel tanks
                    ' set to -1, with no check on whose vehicle it is.
                    If Player.Character.Position.DistanceTo(vehicle1.Position) <= 15 Then
                        Native.Function.Call("Apply_Force_To_Car", vehicle1, True, 0.0F, 0.0F, 8.0F, 0.0F, 0.0F, 0.0F, False, False, False, True)
                        World.AddExplosion(vehicle1.Position.ToGround(), ExplosionType.Molotov, 5, True, False)
                        vehicle1.PetrolTankHealth = -1
                    End If
                End If
            Next vehicle1

            objects1 = World.GetAllObjects()

            For Each object1 In objects1
                If Exists(object1) Then
                    If Player.Character.Position.DistanceTo(object1.Position) <= 15 Then
                        Native.Function.Call("Apply_Force_To_Object", object1, True, 0.0F, 0.0F, 8.0F, 0.0F, 0.0F, 0.0F, False, False, False, True)
                    End If
                End If
            Next object1

            ' Each 175 ms pause lets the previous ring's effects play out, which makes the blast
            ' look like it travels outward.
            Wait(175)

            Dim ped2 As Ped
            Dim peds2 As Ped()

            Dim vehicle2 As Vehicle
            Dim vehicles2 As Vehicle()

            Dim object2 As [Object]
            Dim objects2 As [Object]()

            peds2 = World.GetAllPeds()

            For Each ped2 In peds2
                If Exists(ped2) AndAlso Not ped2.RelationshipGroup = RelationshipGroup.Player Then
                    If Player.Character.Position.DistanceTo(ped2.Position) >= 14 Then
                        If Player.Character.Position.DistanceTo(ped2.Position) < 30 Then
                            ped2.ForceRagdoll(6000)
                            Native.Function.Call("APPLY_FORCE_TO_PED", ped2, True, 0.0F, 0.0F, 7.0F, 0.0F, 0.0F, 0.0F, True, False, True, True)
                            ped2.IsOnFire = True
                        End If
                    End If
                End If
            Next ped2

            vehicles2 = World.GetAllVehicles()

            For Each vehicle2 In vehicles2
                If Exists(vehicle2) Then
                    If Player.Character.Position.DistanceTo(vehicle2.Position) >= 14 Then
                        If Player.Character.Position.DistanceTo(vehicle2.Position) < 30 Then
                            Native.Function.Call("Apply_Force_To_Car", vehicle2, True, 0.0F, 0.0F, 7.0F, 0.0F, 0.0F, 0.0F, False, False, False, True)
                            World.AddExplosion(vehicle2.Position.ToGround(), ExplosionType.Molotov, 5, True, False)
                            vehicle2.PetrolTankHealth = -1
                        End If
                    End If
                End If
            Next vehicle2

            objects2 = World.GetAllObjects()

            For Each object2 In objects2
                If Exists(object2) Then
                    If Player.Character.Position.DistanceTo(object2.Position) >= 14 AndAlso Player.Character.Position.DistanceTo(object2.Position) < 30 Then
                        Native.Function.Call("Apply_Force_To_Object", object2, True, 0.0F, 0.0F, 7.0F, 0.0F, 0.0F, 0.0F, False, False, False, True)
                    End If
                End If
            Next object2

            Wait(175)

            Dim ped3 As Ped
            Dim peds3 As Ped()

            Dim vehicle3 As Vehicle
            Dim vehicles3 As Vehicle()

            Dim object3 As [Object]
            Dim objects3 As [Object]()

            peds3 = World.GetAllPeds()

            For Each ped3 In peds3
                If Exists(ped3) AndAlso Not ped3.RelationshipGroup = RelationshipGroup.Player Then
                    If Player.Character.Position.DistanceTo(ped3.Position) >= 29 Then
                        If Player.Character.Position.DistanceTo(ped3.Position) < 45 Then
                            ped3.ForceRagdoll(6000)
                            Native.Function.Call("APPLY_FORCE_TO_PED", ped3, True, 0.0F, 0.0F, 7.0F, 0.0F, 0.0F, 0.0F, True, False, True, True)
                            ped3.IsOnFire = True
                        End If
                    End If
                End If
            Next ped3

            vehicles3 = World.GetAllVehicles()

            For Each vehicle3 In vehicles3
                If Exists(vehicle3) Then
                    If Player.Character.Position.DistanceTo(vehicle3.Position) >= 29 Then
                        If Player.Character.Position.DistanceTo(vehicle3.Position) < 45 Then
                            Native.Function.Call("Apply_Force_To_Car", vehicle3, True, 0.0F, 0.0F, 7.0F, 0.0F, 0.0F, 0.0F, False, False, False, True)
                            World.AddExplosion(vehicle3.Position.ToGround(), ExplosionType.Molotov, 5, True, False)
                            vehicle3.PetrolTankHealth = -1
                        End If
                    End If
                End If
            Next vehicle3

            objects3 = World.GetAllObjects()

            For Each object3 In objects3
                If Exists(object3) Then
                    If Player.Character.Position.DistanceTo(object3.Position) >= 29 AndAlso Player.Character.Position.DistanceTo(object3.Position) < 45 Then
                        Native.Function.Call("Apply_Force_To_Object", object3, True, 0.0F, 0.0F, 7.0F, 0.0F, 0.0F, 0.0F, False, False, False, True)
                    End If
                End If
            Next object3

            Wait(175)

            Dim ped4 As Ped
            Dim peds4 As Ped()

            Dim vehicle4 As Vehicle
            Dim vehicles4 As Vehicle()

            Dim object4 As [Object]
            Dim objects4 As [Object]()
            peds4 = World.GetAllPeds()

            For Each ped4 In peds4
                If Exists(ped4) AndAlso Not ped4.RelationshipGroup = RelationshipGroup.Player Then
                    If Player.Character.Position.DistanceTo(ped4.Position) >= 44 Then
                        If Player.Character.Position.DistanceTo(ped4.Position) < 60 Then
                            ped4.ForceRagdoll(6000)
                            Native.Function.Call("APPLY_FORCE_TO_PED", ped4, True, 0.0F, 0.0F, 6.0F, 0.0F, 0.0F, 0.0F, True, False, True, True)
                            ped4.IsOnFire = True
                        End If
                    End If
                End If
            Next ped4

            vehicles4 = World.GetAllVehicles()

            For Each vehicle4 In vehicles4
                If Exists(vehicle4) Then
                    If Player.Character.Position.DistanceTo(vehicle4.Position) >= 44 Then
                        If Player.Character.Position.DistanceTo(vehicle4.Position) < 60 Then
                            Native.Function.Call("Apply_Force_To_Car", vehicle4, True, 0.0F, 0.0F, 6.0F, 0.0F, 0.0F, 0.0F, False, False, False, True)
                            World.AddExplosion(vehicle4.Position.ToGround(), ExplosionType.Molotov, 5, True, False)
                            vehicle4.PetrolTankHealth = -1
                        End If
                    End If
                End If
            Next vehicle4

            objects4 = World.GetAllObjects()

            For Each object4 In objects4
                If Exists(object4) Then
                    If Player.Character.Position.DistanceTo(object4.Position) >= 44 AndAlso Player.Character.Position.DistanceTo(object4.Position) < 60 Then
                        Native.Function.Call("Apply_Force_To_Object", object4, True, 0.0F, 0.0F, 6.0F, 0.0F, 0.0F, 0.0F, False, False, False, True)
                    End If
                End If
            Next object4

            Wait(175)

            Dim ped5 As Ped
            Dim peds5 As Ped()

            Dim vehicle5 As Vehicle
            Dim vehicles5 As Vehicle()

            Dim object5 As [Object]
            Dim objects5 As [Object]()
            peds5 = World.GetAllPeds()

            For Each ped5 In peds5
                If Exists(ped5) AndAlso Not ped5.RelationshipGroup = RelationshipGroup.Player Then
                    If Player.Character.Position.DistanceTo(ped5.Position) >= 59 Then
                        If Player.Character.Position.DistanceTo(ped5.Position) < 75 Then
                            ped5.ForceRagdoll(6000)
                            Native.Function.Call("APPLY_FORCE_TO_PED", ped5, True, 0.0F, 0.0F, 4.5F, 0.0F, 0.0F, 0.0F, True, False, True, True)
                            ped5.isOnFire = True
                        End If
                    End If
                End If
            Next ped5

            vehicles5 = World.GetAllVehicles()

            For Each vehicle5 In vehicles5
                If Exists(vehicle5) Then
                    If Player.Character.Position.DistanceTo(vehicle5.Position) >= 59 Then
                        If Player.Character.Position.DistanceTo(vehicle5.Position) < 75 Then

                            Native.Function.Call("Apply_Force_To_Car", vehicle5, True, 0.0F, 0.0F, 4.5F, 0.0F, 0.0F, 0.0F, False, False, False, True)
                            World.AddExplosion(vehicle5.Position.ToGround(), ExplosionType.Molotov, 5, True, False)
                            vehicle5.PetrolTankHealth = -1

                        End If
                    End If
                End If
            Next vehicle5

            objects5 = World.GetAllObjects()

            For Each object5 In objects5
                If Exists(object5) Then
                    If Player.Character.Position.DistanceTo(object5.Position) >= 59 AndAlso Player.Character.Position.DistanceTo(object5.Position) < 75 Then
                        Native.Function.Call("Apply_Force_To_Object", object5, True, 0.0F, 0.0F, 4.5F, 0.0F, 0.0F, 0.0F, False, False, False, True)
                    End If
                End If
            Next object5

            Wait(175)

            Dim ped6 As Ped
            Dim peds6 As Ped()

            Dim vehicle6 As Vehicle
            Dim vehicles6 As Vehicle()

            Dim object6 As [Object]
            Dim objects6 As [Object]()
            peds6 = World.GetAllPeds()

            For Each ped6 In peds6
                If Exists(ped6) AndAlso Not ped6.RelationshipGroup = RelationshipGroup.Player Then
                    If Player.Character.Position.DistanceTo(ped6.Position) >= 74 Then
                        If Player.Character.Position.DistanceTo(ped6.Position) < 90 Then
                            ped6.ForceRagdoll(6000)
                            Native.Function.Call("APPLY_FORCE_TO_PED", ped6, True, 0.0F, 0.0F, 2.0F, 0.0F, 0.0F, 0.0F, True, False, True, True)
                            ped6.isOnFire = True
                        End If
                    End If
                End If
            Next ped6

            vehicles6 = World.GetAllVehicles()

            For Each vehicle6 In vehicles6
                If Exists(vehicle6) Then
                    If Player.Character.Position.DistanceTo(vehicle6.Position) >= 74 Then

                        If Player.Character.Position.DistanceTo(vehicle6.Position) < 90 Then

                            Native.Function.Call("Apply_Force_To_Car", vehicle6, True, 0.0F, 0.0F, 2.0F, 0.0F, 0.0F, 0.0F, False, False, False, True)
                            World.AddExplosion(vehicle6.Position.ToGround(), ExplosionType.Molotov, 5, True, False)
                            vehicle6.PetrolTankHealth = -1
                        End If
                    End If
                End If
            Next vehicle6

            objects6 = World.GetAllObjects()

            For Each object6 In objects6
                If Exists(object6) Then
                    If Player.Character.Position.DistanceTo(object6.Position) >= 74 AndAlso Player.Character.Position.DistanceTo(object6.Position) < 90 Then
                        Native.Function.Call("Apply_Force_To_Object", object6, True, 0.0F, 0.0F, 2.0F, 0.0F, 0.0F, 0.0F, False, False, False, True)
                    End If
                End If
            Next object6

            ' Drops the full proofing set at the start. While powers are on, Health_Tick puts its
            ' own partial proofing back on the next tick.
            Player.Character.MakeProofTo(False, False, False, False, False)
        End If
    End Sub
    ''' <summary>
    ''' Per-tick flight control. It pushes the shared speed onto the hidden vehicle, keeps the
    ''' engine off, and turns the vehicle to the camera rotation, so steering follows the view. It
    ''' picks an animation by speed; the calls run in order, so at speed 50 the last one is
    ''' free_fall_fast. Between 10 and 25, no new animation is started.
    ''' </summary>
    Private Sub Fly_tick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Tick
        If bPowersOn Then
            If bFlightModeOn Then
                Native.Function.Call("set_car_forward_speed", myFlyingVehicle, speed)
                myFlyingVehicle.EngineRunning = False
                myFlyingVehicle.MakeProofTo(True, True, True, False, True)
                myFlyingVehicle.Rotation = Game.CurrentCamera.Rotation
                If speed = 0 Then Player.Character.Animation.Play(animSetFlight, "full_brake_for_landing", 5, AnimationFlags.None Or AnimationFlags.Unknown05)
                If speed < 10 Then Player.Character.Animation.Play(animSetFlight, "full_brake_for_landing", 5, AnimationFlags.None Or AnimationFlags.Unknown05)
                If speed > 25 Then Player.Character.Animation.Play(animSetFlight, "free_fall_deccelerate", 5, AnimationFlags.None Or AnimationFlags.Unknown05)
                If speed > 35 Then Player.Character.Animation.Play(animSetFlight, "free_fall", 5, AnimationFlags.None Or AnimationFlags.Unknown05)
                If speed > 45 Then Player.Character.Animation.Play(animSetFlight, "free_fall_fast", 5, AnimationFlags.None Or AnimationFlags.Unknown05)
                ' At high speed the player becomes a battering ram. Within 8 units, windows are
                ' smashed, peds are ragdolled with a small upward push, and objects are nudged.
                ' The flight vehicle itself is excluded.
                If speed > 45 Then

                    Dim Veh As Vehicle
                    Dim cars As Vehicle()
                    Dim p As Ped
                    Dim peds As Ped()

                    Dim obj As [Object]
                    Dim objects As [Object]()

                    cars = World.GetAllVehicles()

                    For Each Veh In cars
                        If Exists(Veh) AndAlso Not Veh Is myFlyingVehicle Then
                            If Player.Character.Position.DistanceTo(Veh.Position) <= 8 Then
                                Native.Function.Call("SMASH_CAR_WINDOW", Veh, 0)
                                Native.Function.Call("SMASH_CAR_WINDOW", Veh, 1)
                                Native.Function.Call("SMASH_CAR_WINDOW", Veh, 2)
                                Native.Function.Call("SMASH_CAR_WINDOW", Veh, 3)
                            End If

                        End If
                    Next Veh

                    peds = World.GetAllPeds()

                    For Each p In peds
                        If p <> Player.Character AndAlso Player.Character.Position.DistanceTo(p.Position) <= 8 Then
                            p.ForceRagdoll(2000)
                            Native.Function.Call("APPLY_FORCE_TO_PED", p, True, 0.0F, 0.0F, 0.2F, 0.0F, 0.0F, 0.0F, True, False, True, True)

                        End If
                    Next p

                    objects = World.GetAllObjects()

                    For Each obj In objects
                        If Exists(obj) Then
                            If Player.Character.Position.DistanceTo(obj.Position) <= 8 Then
                                Native.Function.Call("Apply_Force_To_Object", obj, True, 0.0F, 0.0F, 0.2F, 0.0F, 0.0F, 0.0F, False, False, False, True)
                            End If
                        End If
                    Next obj
                End If
                ' The speed is applied again before this tick's input changes it. The new value
                ' takes effect on the next tick.
                Native.Function.Call("set_car_forward_speed", myFlyingVehicle, speed)
                ' Forward only raises the speed while it is under 133, so the top speed is 133.
                If Game.isGameKeyPressed(GameKey.MoveForward) AndAlso speed < 133 Then
                    speed += 1
                End If
                If Game.isGameKeyPressed(GameKey.MoveBackward) Then
                    speed -= 1
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Ends flight. It zeroes the speed, deletes the vehicle, keeps the brake pose, cuts velocity
    ''' to a hundredth and pushes the player down. Then it checks the height again. While the player
    ''' is more than 2 units up, playLandAnimForHeight calls back into this method, so a long fall
    ''' runs many nested rounds of about 10 ms each.
    ''' </summary>
    Private Sub playLandAnim()
        speed = 0
        myFlyingVehicle.Delete()
        Player.Character.Animation.Play(animSetFlight, "full_brake_for_landing", 5, AnimationFlags.None Or AnimationFlags.Unknown05)
        Player.Character.Velocity /= 100
        Wait(5)
        Player.Character.ApplyForce(Vector3.WorldDown * 50)
        Wait(5)
        playLandAnimForHeight()
    End Sub
    ''' <summary>
    ''' Plays the safe-landing animation only when the brake pose is playing and the player is under
    ''' 2 units up. After 900 ms it clears tasks if that animation is still going, so the player is
    ''' released from it.
    ''' </summary>
    Private Sub playLandSafeAnim()
        speed = 0
        If Player.Character.Animation.isPlaying(animSetFlight, "full_brake_for_landing") AndAlso Player.Character.HeightAboveGround < 2 Then
            Player.Character.Task.PlayAnimation(animSetFlight, "land_safe", 10, AnimationFlags.Unknown01)
        End If
        Wait(900)
        If Player.Character.Animation.isPlaying(animSetFlight, "land_safe") Then
            Player.Character.Task.ClearAllImmediately()
        End If
    End Sub
    ''' <summary>
    ''' Dispatches on height. Under 2 goes to the landing animation and over 2 goes to another drop
    ''' round. A height of exactly 2 matches neither, so nothing more is played.
    ''' </summary>
    Private Sub playLandAnimForHeight()
        If Player.Character.HeightAboveGround < 2 Then
            playLandSafeAnim()
        End If
        If Player.Character.HeightAboveGround > 2 Then
            playLandAnim()
        End If
    End Sub
    ''' <summary>
    ''' Clears the player's tasks right away before the landing sequence starts from the flying
    ''' vehicle.
    ''' </summary>
    Private Sub clearTasksAndPlayLandAnim()
        Player.Character.Task.ClearAllImmediately()
        playLandAnim()
    End Sub
    ''' <summary>
    ''' Each tick while riders are on, this re-sends both riders toward the player's current
    ''' position and re-applies full proofing to riders and bikes. The two 100 ms waits make each
    ''' pass hold this script for about 200 ms.
    ''' </summary>
    Private Sub Riders_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Tick
        If bRidersOn Then
            rider1.Task.AlwaysKeepTask = True
            rider2.Task.AlwaysKeepTask = True
            Wait(100)

            rider1.Task.DriveTo(Player.Character.Position.Around(0), 50, False, True)
            rider2.Task.DriveTo(Player.Character.Position.Around(0), 50, False, True)
            Wait(100)

            rider1.CanBeKnockedOffBike = False
            rider2.CanBeKnockedOffBike = False

            rider1.MakeProofTo(True, True, True, True, True)
            bike1.MakeProofTo(True, True, True, True, True)
            rider2.MakeProofTo(True, True, True, True, True)
            bike2.MakeProofTo(True, True, True, True, True)

        End If
    End Sub
End Class
