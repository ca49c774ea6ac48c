Imports System.IO
Imports System.Reflection
Imports Xunit

Public Class InstallerTests
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    ' What Start runs: the installer, or this assembly as its host (Driver.exe), which answers its message boxes.
    Private Host As String = "RalsaVia.exe"

    ' Starts a copy of the installer in Root\app (its log goes beside it) with SystemRoot at Root\windows.
    Private Function Start(ParamArray args() As String) As Process
        Directory.CreateDirectory(Path.Combine(Root, "app"))
        File.Copy(Assembly.Load("RalsaVia").Location, Path.Combine(Root, "app", "RalsaVia.exe"))
        File.Copy(Assembly.GetExecutingAssembly().Location, Path.Combine(Root, "app", "Driver.exe"))
        Dim psi As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(Root, "app", Host)}.Concat(args).Select(Function(a) """" & a & """"))) With {.UseShellExecute = False}
        psi.EnvironmentVariables("SystemRoot") = Path.Combine(Root, "windows")
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(psi)
    End Function

    Private Function Folder(ParamArray parts() As String) As String
        Folder = Path.Combine(Root, Path.Combine(parts))
        Directory.CreateDirectory(Folder)
    End Function

    Private ReadOnly Property Log As String
        Get
            Return Path.Combine(Root, "app", "JAB_Installation_Log.txt")
        End Get
    End Property

    <Fact>
    Public Sub QuietInstallWritesEveryResourceIntoEachRuntime()
        Folder("Java", "jre1", "lib", "ext")
        Folder("Java", "jdk1", "jre", "lib", "ext")
        Dim system32 = Folder("windows", "System32")
        Using p = Start(Path.Combine(Root, "Java"), "\q")
            Assert.True(p.WaitForExit(60000))
        End Using
        For Each libFolder In {Path.Combine(Root, "Java", "jre1", "lib"), Path.Combine(Root, "Java", "jdk1", "jre", "lib")}
            Assert.Equal("assistive_technologies=com.sun.java.accessibility.AccessBridge", File.ReadAllText(Path.Combine(libFolder, "accessibility.properties")).Trim())
            Assert.True(File.Exists(Path.Combine(libFolder, "ext", "access-bridge.jar")))
            Assert.True(File.Exists(Path.Combine(libFolder, "ext", "jaccess.jar")))
        Next
        Assert.True(File.Exists(Path.Combine(system32, "JavaAccessBridge.dll")))
        Assert.True(File.Exists(Path.Combine(system32, "WindowsAccessBridge.dll")))
        Assert.Contains("10 files installed, 0 errors.", File.ReadAllText(Log))
    End Sub

    <Fact>
    Public Sub InteractiveInstallWithErrorsLogsThenWaitsOnDialog()
        Folder("java", "jre1", "lib", "ext")
        Using p = Start(Path.Combine(Root, "java"))
            For i = 1 To 300
                If File.Exists(Log) OrElse p.HasExited Then Exit For
                Threading.Thread.Sleep(200)
            Next
            Try
                ' No System32 folder: both DLLs fail, and the program stays on its dialogs.
                Assert.False(p.WaitForExit(2000))
                Assert.Contains("3 files installed, 2 errors.", File.ReadAllText(Log))
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RollbackPutsBackThePropertiesFileThatWasThere()
        Dim ext = Folder("java", "jre1", "lib", "ext")
        File.WriteAllText(Path.Combine(Root, "java", "jre1", "lib", "accessibility.properties"), "screen_magnifier_present=true")
        Host = "Driver.exe"
        ' No System32 folder: both DLLs fail, and the rollback is answered Yes.
        Using p = Start(Path.Combine(Root, "java"))
            Assert.True(p.WaitForExit(60000))
        End Using
        Assert.Contains("Rollback complete, 3 files uninstalled, 0 errors.", File.ReadAllText(Log))
        Assert.Equal("screen_magnifier_present=true", File.ReadAllText(Path.Combine(Root, "java", "jre1", "lib", "accessibility.properties")))
        Assert.False(File.Exists(Path.Combine(ext, "jaccess.jar")))
    End Sub

    <Fact>
    Public Sub QuietWithMissingFolderInstallsNothing()
        Using p = Start(Path.Combine(Root, "nojava"), "\q")
            Assert.True(p.WaitForExit(60000))
        End Using
        Assert.False(File.Exists(Log))
    End Sub
End Class
