' The script's jobs, driven as the start drives them: typed commands, then the world is read.
Public Class SuperPowersTests
    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "superpowers-tests")
    Private Shared ReadOnly IniFile As String = Path.Combine(Folder, "Scripts", "SuperPowersV2.ini")

    ' A fresh world with the script loaded; the INI holds the given lines, or is missing.
    Private Shared Sub Start(ParamArray ini As String())
        Directory.CreateDirectory(Path.GetDirectoryName(IniFile))
        Environment.CurrentDirectory = Folder
        File.Delete(IniFile)
        If ini.Length > 0 Then File.WriteAllLines(IniFile, ini)
        Host.Load(GetType(SuperPowersV2).Assembly)
    End Sub

    Private Shared Sub Run(ParamArray lines As String())
        For Each line In lines
            Host.Execute(line)
        Next
    End Sub

    <Fact>
    Public Sub LoadWritesTheDefaultHotkeysAndAKeyChangedInTheIniWorks()
        Start()
        Assert.Contains("Powers Activate=F5", File.ReadAllLines(IniFile))
        Start("[HotKeys]", "Powers Activate=F6")
        Run("F5")
        Assert.DoesNotContain(World.Log, Function(l) l.Contains("Powers ON"))
        Run("F6")
        Assert.Contains(World.Log, Function(l) l.Contains("Powers ON"))
    End Sub
End Class
