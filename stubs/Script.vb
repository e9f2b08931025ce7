' Stand-in for the game's .NET script host (namespace GTA), which can't be had here: the Script base
' class that the host loads and drives, its INI settings, and the key and drawing events it raises.
Namespace GTA

    Public Class Script
        Public Interval As Integer = 100
        Public ReadOnly Settings As New SettingsFile(Path.Combine("Scripts", Me.GetType().Name & ".ini"))
        Public Event Tick As EventHandler
        Public Event KeyDown(sender As Object, e As KeyEventArgs)
        Public Event KeyUp(sender As Object, e As KeyEventArgs)
        Public Event PerFrameDrawing(sender As Object, e As GraphicsEventArgs)
        Private ReadOnly Bindings As New List(Of Tuple(Of Keys, Action))

        Public ReadOnly Property Player As Player
            Get
                Return World.Player
            End Get
        End Property

        Public Sub BindKey(key As Keys, method As Action)
            Bindings.Add(Tuple.Create(key, method))
        End Sub

        ' Game time passes without a tick.
        Public Sub Wait(ms As Integer)
            World.Clock += ms
        End Sub

        Public Function Exists(thing As Object) As Boolean
            Return thing IsNot Nothing AndAlso Not (TypeOf thing Is Entity AndAlso DirectCast(thing, Entity).Deleted)
        End Function

        ' The host's part: a key goes down (bound methods fire then) or up.
        Friend Sub RaiseKey(key As Keys, down As Boolean)
            If Not down Then
                RaiseEvent KeyUp(Me, New KeyEventArgs(key))
                Return
            End If
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
            For Each binding In Bindings.Where(Function(b) b.Item1 = key).ToList()
                binding.Item2.Invoke()
            Next
        End Sub

        Friend Sub RaiseTick(frame As GraphicsEventArgs)
            ' Each script's tick advances the shared clock by its own Interval, so with two
            ' scripts at 100 one host tick moves it 200 ms; in the game, time runs on its own,
            ' whatever the scripts do.
            World.Clock += Interval
            RaiseEvent Tick(Me, EventArgs.Empty)
            RaiseEvent PerFrameDrawing(Me, frame)
        End Sub
    End Class

    ' The script's INI file: [category] lines, then name=value lines.
    Public Class SettingsFile
        Private ReadOnly FileName As String
        Private ReadOnly Categories As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Public Sub New(fileName As String)
            Me.FileName = fileName
            If Not File.Exists(fileName) Then Return
            Dim category = ""
            For Each line In File.ReadAllLines(fileName).Select(Function(l) l.Trim())
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    category = line.Substring(1, line.Length - 2)
                ElseIf line.Contains("=") Then
                    SetValue(line.Substring(0, line.IndexOf("=")).Trim(), category, line.Substring(line.IndexOf("=") + 1).Trim())
                End If
            Next
        End Sub

        Public Function GetValueString(name As String, category As String, defaultValue As String) As String
            Dim value As String = Nothing
            If Categories.ContainsKey(category) AndAlso Categories(category).TryGetValue(name, value) Then Return value
            Return defaultValue
        End Function

        Public Function GetValueKey(name As String, category As String, defaultValue As Keys) As Keys
            Dim key As Keys
            If [Enum].TryParse(GetValueString(name, category, ""), True, key) Then Return key
            Return defaultValue
        End Function

        Public Sub SetValue(name As String, category As String, value As Object)
            If Not Categories.ContainsKey(category) Then Categories(category) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Categories(category)(name) = Convert.ToString(value)
        End Sub

        Public Sub Save()
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(FileName)))
            File.WriteAllLines(FileName, Categories.SelectMany(Function(c) {"[" & c.Key & "]"}.Concat(c.Value.Select(Function(v) v.Key & "=" & v.Value))))
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys

        Public Sub New(key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As New Graphics
    End Class

    ' One frame's drawing, kept as text: nothing is rendered.
    Public Class Graphics
        Public ReadOnly Drawn As New List(Of String)

        Public Sub DrawRectangle(x As Single, y As Single, width As Single, height As Single, color As Color)
            Drawn.Add($"rectangle {width} x {height} at ({x}, {y}) {color}")
        End Sub
    End Class

End Namespace
