Imports System.IO
Imports Xunit

' Runs the built launcher with mono, as a drawing's Open command starts it, each test with a registry of its own.
Public Class LauncherTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets a fresh temporary folder for
    ''' its drawings and its registry.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName
    Private Shared ReadOnly Exe As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Debug/net48/CAD2006forwin7.exe"))

    Private Function Start(ParamArray drawings As String()) As Process
        ' Arguments are the launcher followed by each drawing; relative drawing names resolve
        ' against Folder, the working directory.
        Dim info As New ProcessStartInfo("mono", {Exe}.Concat(drawings)) With {.RedirectStandardOutput = True, .WorkingDirectory = Folder}
        ' Points Mono's registry at this test's folder, so keys written by RegisterServer reach
        ' only this launcher.
        info.Environment("MONO_REGISTRY_PATH") = Path.Combine(Folder, "registry")
        Return Process.Start(info)
    End Function

    Private Function Run(ParamArray drawings As String()) As String
        Using launcher = Start(drawings)
            ' Reading all output before WaitForExit keeps a full pipe from stalling the child
            ' process.
            Dim output = launcher.StandardOutput.ReadToEnd()
            launcher.WaitForExit()
            ' Every test using Run needs exit code 0, even when a drawing can't be opened.
            Assert.Equal(0, launcher.ExitCode)
            Return output
        End Using
    End Function

    ' Names the AutoCAD server's command line the way Mono keeps HKEY_CLASSES_ROOT: a folder a key.
    Private Sub RegisterServer(commandLine As String)
        WriteDefaultValue("autocad.application/clsid", "{ABC}")
        ' The key is named after the CLSID written above, in lower case.
        WriteDefaultValue("wow6432node/clsid/{abc}/localserver32", commandLine)
    End Sub

    Private Sub WriteDefaultValue(key As String, value As String)
        Dim keyFolder = Directory.CreateDirectory(Path.Combine(Folder, "registry/ClassesRoot", key)).FullName
        File.WriteAllText(Path.Combine(keyFolder, "values.xml"), $"<values><value name="""" type=""string"">{value}</value></values>")
    End Sub

    <Fact>
    Sub OpensEachDrawingAndShowsAutoCAD()
        File.WriteAllText(Path.Combine(Folder, "one.dwg"), "first")
        File.WriteAllText(Path.Combine(Folder, "two.dwg"), "second drawing")
        Dim output = Run("one.dwg", "two.dwg")
        ' Sizes 5 and 14 are the lengths of "first" and "second drawing"; full paths show names
        ' resolved against Folder.
        Assert.Contains($"opened {Folder}/one.dwg (5 bytes)", output)
        Assert.Contains($"opened {Folder}/two.dwg (14 bytes)", output)
        Assert.Contains("AutoCAD visible: True", output)
    End Sub

    <Fact>
    Sub StartsAutoCADButOpensNothingWithoutADrawing()
        Dim output = Run()
        Assert.Contains("AutoCAD started", output)
        Assert.DoesNotContain("opened", output)
    End Sub

    <Fact>
    Sub GivesUpAfter180RetriesWhenADrawingCantBeOpened()
        Dim clock = Stopwatch.StartNew()
        Assert.DoesNotContain("opened", Run("missing.dwg"))
        ' At least 180 seconds must pass before the launcher exits.
        Assert.InRange(clock.Elapsed.TotalSeconds, 180, 240)
    End Sub

    <Fact>
    Sub StartsTheServerThatTheRegistryNames()
        Dim marker = Path.Combine(Folder, "started")
        ' When the registered command runs, touch creates the marker file.
        RegisterServer("touch " & marker)
        Using launcher = Start("one.dwg")
            Dim clock = Stopwatch.StartNew()
            ' Polls for up to 30 seconds, then kills the launcher either way; the assertion below
            ' decides the result.
            While Not File.Exists(marker) AndAlso clock.Elapsed.TotalSeconds < 30
                Threading.Thread.Sleep(100)
            End While
            launcher.Kill()
        End Using
        Assert.True(File.Exists(marker))
    End Sub

    <Fact>
    Sub QuitsAtOnceWhenTheRegisteredServerIsMissing()
        ' No file is ever made at this path, so the registered server is missing.
        RegisterServer(Path.Combine(Folder, "acad.exe"))
        ' Not even "AutoCAD started" may appear.
        Assert.DoesNotContain("AutoCAD", Run("one.dwg"))
    End Sub
End Class
