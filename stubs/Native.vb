' Stand-in for the game's native functions (namespace GTA.Native), which can't be had here: every call
' is taken by name in any case and noted; those the script reads back answer from the stand-in's world.
Namespace GTA.Native

    Public NotInheritable Class [Function]
        Private Shared LastEffect As Integer

        Public Shared Sub [Call](name As String, ParamArray args As Object())
            Run(name, args)
        End Sub

        Public Shared Function [Call](Of T)(name As String, ParamArray args As Object()) As T
            Return CType(Run(name, args), T)
        End Function

        Private Shared Function Run(name As String, args As Object()) As Object
            name = name.ToUpperInvariant()
            World.Note($"{name} {String.Join(", ", args)}")
            Select Case name
                Case "SET_CAR_FORWARD_SPEED"
                    DirectCast(args(0), Vehicle).Speed = args(1)
                Case "START_PTFX_ON_PED_BONE"
                    LastEffect += 1
                    Return LastEffect
                Case "IS_OBJECT_ON_SCREEN"
                    Dim camera = World.Player.Character
                    Dim offset = DirectCast(args(0), [Object]).Position + camera.Position * -1
                    Return offset.X * camera.Direction.X + offset.Y * camera.Direction.Y > 0
            End Select
            Return Nothing
        End Function
    End Class

End Namespace
