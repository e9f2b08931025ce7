' The start: does the part of the game's script host for the stand-in. It creates the GTA.Script classes
' of the assembly named on the command line, then runs the commands typed on standard input (see README)
' and prints, after each, what was done and what changed in the world.
Public Module Host
    Public ReadOnly Scripts As New List(Of Script)

    Sub Main(args As String())
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Load(Assembly.LoadFrom(args(0)))
        Dim line = Console.ReadLine()
        Do Until line Is Nothing
            Execute(line)
            line = Console.ReadLine()
        Loop
    End Sub

    Public Sub Load(assembly As Assembly)
        World.Reset()
        Scripts.Clear()
        For Each type In assembly.GetTypes().Where(Function(t) t.IsSubclassOf(GetType(Script)))
            Guard(Sub() Scripts.Add(Activator.CreateInstance(type)))
        Next
        Report()
    End Sub

    Public Sub Execute(line As String)
        World.Log.Clear()
        Dim words = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim number = Function(i As Integer) Single.Parse(words(i), CultureInfo.InvariantCulture)
        Dim place = Function() New Vector3(number(1), number(2), number(3))
        Try
            Select Case If(words.FirstOrDefault(), "").ToLowerInvariant()
                Case ""
                Case "tick"
                    Ticks(number(1))
                Case "hold"
                    Dim key = ParseKey(words(1))
                    ' Held is what Game.isKeyPressed reads, so a key counts as pressed only until
                    ' the matching Remove; a bare key command presses and releases with no tick
                    ' between, so no tick ever sees that key held.
                    Game.Held.Add(key)
                    Press(key, True)
                    Ticks(number(2))
                    Press(key, False)
                    Game.Held.Remove(key)
                Case "ped"
                    World.CreatePed("ped", place())
                Case "car"
                    World.CreateVehicle("car", place())
                Case "object"
                    World.Add(New GTA.Object With {.Model = "object", .Position = place()})
                Case "drive"
                    Dim player = World.Player.Character
                    Dim car = World.GetAllVehicles().OrderBy(Function(v) v.Position.DistanceTo(player.Position)).First()
                    player.Task.WarpIntoVehicle(car, VehicleSeat.Driver)
                    car.Speed = number(1)
                Case "wanted"
                    World.Player.WantedLevel = number(1)
                Case "health"
                    World.Player.Character.Health = number(1)
                Case "state"
                    For Each thing In New Object() {World.Player, GetType(Game)}.Concat(World.Entities)
                        Console.WriteLine($"{If(TypeOf thing Is Type, "game", thing)}: " & String.Join(", ", World.Fields(thing).Select(Function(f) $"{f.Key} {f.Value}")))
                    Next
                    Console.WriteLine($"clock {World.Clock} ms; the last frame drew {Game.LastFrame.Drawn.Count}:")
                    Game.LastFrame.Drawn.ForEach(AddressOf Console.WriteLine)
                Case Else
                    Dim key = ParseKey(words(0))
                    Press(key, True)
                    Press(key, False)
            End Select
        Catch ex As Exception
            Console.WriteLine($"? {line}: {ex.Message}")
        End Try
        Report()
    End Sub

    Private Function ParseKey(name As String) As Keys
        Return [Enum].Parse(GetType(Keys), name, True)
    End Function

    Private Sub Press(key As Keys, down As Boolean)
        For Each script In Scripts
            Guard(Sub() script.RaiseKey(key, down))
        Next
    End Sub

    Private Sub Ticks(count As Integer)
        For i = 1 To count
            Dim frame As New GraphicsEventArgs
            For Each script In Scripts
                Guard(Sub() script.RaiseTick(frame))
            Next
            Game.LastFrame = frame.Graphics
        Next
    End Sub

    ' A script's exception is noted, and the run goes on.
    Private Sub Guard(action As Action)
        Try
            action()
        Catch ex As Exception
            Dim cause = If(TypeOf ex Is TargetInvocationException, ex.InnerException, ex)
            World.Note($"script error: {cause.GetType().Name}: {cause.Message}")
        End Try
    End Sub

    ' What was done, the same line repeated shown once with its count, then what changed.
    Private Sub Report()
        For Each same In World.Log.GroupBy(Function(l) l)
            Console.WriteLine(If(same.Count() > 1, $"{same.Key} (x{same.Count()})", same.Key))
        Next
        World.Changes().ForEach(AddressOf Console.WriteLine)
    End Sub
End Module
