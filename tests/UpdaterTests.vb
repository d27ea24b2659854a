Imports System.IO
Imports System.IO.Compression
Imports Xunit

Public Class UpdaterTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own fresh temporary
    ''' directory.
    ''' </summary>
    Private ReadOnly work As String = Directory.CreateTempSubdirectory().FullName
    ''' <summary>
    ''' The updater writes its log next to the test binaries, and all tests share that file.
    ''' </summary>
    Private ReadOnly logPath As String = Path.Combine(AppContext.BaseDirectory, "updater.log")
    Private ReadOnly marker As String = Path.Combine(work, "started")
    Private ReadOnly mainApp As String = Path.Combine(work, "mainapp")
    Private ReadOnly zipPath As String = Path.Combine(work, "update.zip")

    Public Sub New()
        ' Run with an argument, the script sleeps that many seconds; run with none, it creates the
        ' marker file, which shows that the app was relaunched.
        File.WriteAllText(mainApp, $"#!/bin/sh{vbLf}if [ -n ""$1"" ]; then sleep ""$1""; else touch '{marker}'; fi{vbLf}")
        ' The script needs the execute bit to be started directly, so these tests assume a Unix
        ' file system.
        File.SetUnixFileMode(mainApp, UnixFileMode.UserRead Or UnixFileMode.UserWrite Or UnixFileMode.UserExecute)
        ' This clears the previous test's log so that asserts only see output from this run.
        File.Delete(logPath)
    End Sub

    Private Function RunAndReadLog(ParamArray args As String()) As String
        Global.Updater.Updater.Main(args)
        Return File.ReadAllText(logPath)
    End Function

    <Fact>
    Public Sub AppliesUpdate()
        Dim src As String = Path.Combine(work, "src")
        Dim app As String = Path.Combine(work, "app")
        Directory.CreateDirectory(Path.Combine(src, "sub"))
        Directory.CreateDirectory(app)
        File.WriteAllText(Path.Combine(src, "main.txt"), "new")
        File.WriteAllText(Path.Combine(src, "sub", "data.txt"), "data")
        File.WriteAllText(Path.Combine(src, "Updater.exe"), "exe")
        File.WriteAllText(Path.Combine(src, "Updater.dll"), "dll")
        File.WriteAllText(Path.Combine(app, "main.txt"), "old")
        ZipFile.CreateFromDirectory(src, zipPath)
        ' The app is still sleeping when the updater starts, and the test asserts afterwards that
        ' it has exited.
        Dim running As Process = Process.Start(mainApp, "7")

        Dim log As String = RunAndReadLog(mainApp, zipPath, app)

        Assert.True(running.HasExited)
        Assert.Equal("new", File.ReadAllText(Path.Combine(app, "main.txt")))
        Assert.Equal("data", File.ReadAllText(Path.Combine(app, "sub", "data.txt")))
        ' The updater's own binaries are not overwritten in place; they land under the .newexe and
        ' .newdll names.
        Assert.Equal("exe", File.ReadAllText(Path.Combine(app, "Updater.newexe")))
        Assert.Equal("dll", File.ReadAllText(Path.Combine(app, "Updater.newdll")))
        Assert.False(File.Exists(Path.Combine(app, "Updater.exe")) OrElse File.Exists(Path.Combine(app, "Updater.dll")))
        Assert.False(File.Exists(zipPath))
        Assert.False(Directory.Exists(Path.Combine(Path.GetTempPath(), "GrooveUpdate")))
        Assert.EndsWith("Updater process completed." & Environment.NewLine, log)
        ' The relaunch runs separately, so this polls for the marker for up to five seconds.
        Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(marker), 5000))
    End Sub

    <Fact>
    Public Sub RefusesTooFewArguments()
        ' The empty zip still exists afterwards, which proves the argument check rejects the call
        ' before the archive is touched.
        File.WriteAllText(zipPath, "")
        Dim log As String = RunAndReadLog(mainApp, zipPath)
        Assert.Contains("Invalid arguments", log)
        Assert.DoesNotContain("Error during update:", log)
        Assert.True(File.Exists(zipPath))
    End Sub

    <Fact>
    Public Sub LogsFailedUpdate()
        ' No zip was ever written here, so the update fails, and the missing marker shows the app
        ' was not relaunched.
        Dim log As String = RunAndReadLog(mainApp, zipPath, Path.Combine(work, "app"))
        Assert.Contains("Error during update:", log)
        Assert.DoesNotContain("Updater process completed.", log)
        Assert.False(File.Exists(marker))
    End Sub
End Class
