Imports System.IO
Imports System.Threading
Imports Hippo.Server
Imports Hippo.Shared
Imports Xunit

''' <summary>
''' The server's jobs, reached over remoting as a client reaches them. The build state is one for
''' the whole server, so these run one after another.
''' </summary>
Public Class ServerTests
    Implements IClassFixture(Of RunningServer)

    ''' <summary>
    ''' One RunningServer is shared by every test here, so builds, notifications and numbers carry
    ''' over between tests.
    ''' </summary>
    Private _server As RunningServer

    Public Sub New(ByVal server As RunningServer)
        _server = server
    End Sub

    <Fact()> _
    Public Sub ProjectNameAndServerTime()
        Dim remote As IRemoteControl = _server.Connect("Build")

        Assert.Equal("Build", remote.ProjectName)
        ' The server runs in this process, so its clock is the local one, give or take a minute.
        Assert.InRange(remote.ServerTime, Now.AddMinutes(-1), Now.AddMinutes(1))
    End Sub

    <Fact()> _
    Public Sub GetLatestVersionAndBuild_FetchesStampsAndBuilds()
        Dim remote As IRemoteControl = _server.Connect("Build")
        Directory.CreateDirectory(_server.WorkingFile("Build", "Lib"))
        ' Stale content, so Class1.vb is reported Changed and then replaced.
        File.WriteAllText(_server.WorkingFile("Build", "Lib/Class1.vb"), "an older Class1")
        ' Same empty content as the database, so build.sh is not reported; AssemblyInfo.vb is
        ' missing and comes back as New.
        File.WriteAllText(_server.WorkingFile("Build", "build.sh"), "")
        ' Earlier tests may have built this project, so the expected number is one past the
        ' latest.
        Dim number As Long = remote.LatestBuildNumber + 1

        Dim info As BuildInfo = remote.GetLatestVersionAndBuild()

        Assert.Equal(number, info.BuildResult.Number)
        Assert.True(info.BuildResult.BuildSucceeded)
        Dim stamped As String = "<Assembly: AssemblyVersion(""1.2.3." & number & """)>"
        Assert.Equal(stamped & vbCrLf & "built" & vbLf, info.BuildResult.Output)
        Dim changes As String() = info.ItemChanges.Select(Function(change) change.Name & " " & change.Reason.ToString() & " " & change.Text & " " & change.Comment).ToArray()
        ' Text is the working folder for a file at the project root and adds Lib\ for one in Lib;
        ' Comment is that of the file's adding version.
        Assert.Equal(New String() { _
         "AssemblyInfo.vb New " & _server.Projects("Build").WorkingFolder & " Added AssemblyInfo.vb", _
         "Class1.vb Changed " & _server.Projects("Build").WorkingFolder & "Lib\ Added Lib/Class1.vb"}, changes)
        Assert.Equal("Class1", File.ReadAllText(_server.WorkingFile("Build", "Lib/Class1.vb")))
        Assert.Contains(stamped, File.ReadAllText(_server.DatabaseFile("Build", "data/Build/AssemblyInfo.vb")))
        ' The stamped file is checked in as hippo, and its checkout is then gone from
        ' checkouts.txt.
        Assert.EndsWith("$/Build/AssemblyInfo.vb" & vbTab & "hippo" & vbTab & "Checked in by SourceWatch for updating build number.", File.ReadAllText(_server.DatabaseFile("Build", "history.txt")).TrimEnd())
        Assert.Equal("", File.ReadAllText(_server.DatabaseFile("Build", "checkouts.txt")))
        ' Saved beside the server, such as BuildInfoBuild7.xml for build 7.
        Assert.True(File.Exists(Path.Combine(_server.ExeFolder, "BuildInfoBuild" & number & ".xml")))
    End Sub

    <Fact()> _
    Public Sub FailedBuild_IsNotifiedAsWarning()
        Dim remote As IRemoteControl = _server.Connect("Broken")
        ' Other tests notify too, so counts are taken relative to the number before this build.
        Dim lastNumber As Long = remote.LastNotificationNumber

        Dim info As BuildInfo = remote.GetLatestVersionAndBuild()

        Assert.False(info.BuildResult.BuildSucceeded)
        Assert.Equal(lastNumber + 1, remote.LastNotificationNumber)
        Dim notification As Notification = remote.Notifications.Last()
        Assert.Equal(lastNumber + 1, notification.Number)
        Assert.Equal("Broken Build " & info.BuildResult.Number, notification.Title)
        Assert.Equal(Notification.IconStyleEnum.Warning, notification.Icon)
    End Sub

    <Fact()> _
    Public Sub Builds_AreKeptAndReloadedAtStart()
        Dim remote As IRemoteControl = _server.Connect("Saved")
        ' These are builds 1 and 2, since RunningServer deleted the files saved by earlier runs.
        remote.GetLatestVersionAndBuild()
        Dim latest As BuildInfo = remote.GetLatestVersionAndBuild()

        ' A second RemoteControl on the same configuration reads the saved builds, as the server
        ' would after a restart.
        Dim restarted As New RemoteControl
        restarted.SetProjectConfiguration(_server.Projects("Saved"))

        For Each control As IRemoteControl In New IRemoteControl() {remote, restarted}
            Assert.Equal(New Long() {1, 2}, control.Builds.Select(Function(build) build.BuildResult.Number).OrderBy(Function(number) number))
            Assert.Equal(2L, control.LatestBuildNumber)
            Assert.Equal(latest.Date, control.LatestBuild().Date)
        Next
        ' Item changes survive the XML round trip; build 1 fetched only a.txt.
        Assert.Equal("a.txt", restarted.Builds.Single(Function(build) build.BuildResult.Number = 1).ItemChanges.Single().Name)
    End Sub

    <Fact()> _
    Public Sub GetActivities_ReportsChangedNeverFetchedAndCheckedOut()
        Dim remote As IRemoteControl = _server.Connect("Activities")
        Directory.CreateDirectory(_server.WorkingFile("Activities", "Lib"))
        ' Changed.vb differs, Missing.vb is never fetched, Out.vb is checked out by hippo itself,
        ' and Same.vb matches, so it is left out.
        File.WriteAllText(_server.WorkingFile("Activities", "Lib/Changed.vb"), "old")
        File.WriteAllText(_server.WorkingFile("Activities", "Out.vb"), "out")
        File.WriteAllText(_server.WorkingFile("Activities", "Same.vb"), "same")
        File.WriteAllText(_server.DatabaseFile("Activities", "checkouts.txt"), "$/Activities/Out.vb" & vbTab & "hippo" & vbLf)

        Dim activities As String() = remote.GetActivities().Select(Function(change) change.Name & " " & change.Reason.ToString() & " " & change.Username).ToArray()

        Assert.Equal(New String() {"Changed.vb Changed admin", "Missing.vb New admin", "Out.vb UpdateAborted admin"}, activities)
    End Sub

    <Fact()> _
    Public Sub ServerState_RefusesASecondBuildWhileOneRuns()
        Dim remote As IRemoteControl = _server.Connect("Busy")
        Assert.Equal(ServerState.Idle, remote.ServerState)

        ' Runs the first build on another thread and waits up to ten seconds for the state to
        ' leave Idle.
        Dim first As Task(Of BuildInfo) = Task.Run(Function() remote.GetLatestVersionAndBuild())
        SpinWait.SpinUntil(Function() remote.ServerState <> ServerState.Idle, 10000)

        Assert.Throws(Of ServerBusyException)(Function() remote.GetLatestVersionAndBuild())
        ' The test expects GettingLatestVersion here, not Building or Testing.
        Assert.Equal(ServerState.GettingLatestVersion, remote.ServerState)
        ' Result waits for the first build to finish; only after that does the state return to
        ' Idle.
        Assert.True(first.Result.BuildResult.BuildSucceeded)
        Assert.Equal(ServerState.Idle, remote.ServerState)
    End Sub

    <Fact()> _
    Public Sub AssemblyInfo_LastVersionPartIsStampedUnlessCheckedOutByAnother()
        Dim remote As IRemoteControl = _server.Connect("Stamp")
        ' Checked out by someone else, so the server must leave this file unstamped in the
        ' database.
        File.WriteAllText(_server.DatabaseFile("Stamp", "checkouts.txt"), "$/Stamp/Other/AssemblyInfo.vb" & vbTab & "someone" & vbLf)

        Dim number As Long = remote.GetLatestVersionAndBuild().BuildResult.Number

        ' 1.0.* becomes 1.0.<number>: the last part is replaced, whether it is a star or digits,
        ' and CRLF is kept.
        Dim stamped As String = "<Assembly: AssemblyVersion(""1.0." & number & """)>" & vbCrLf
        Assert.Equal(stamped, File.ReadAllText(_server.WorkingFile("Stamp", "Lib/AssemblyInfo.vb")))
        Assert.Equal(stamped, File.ReadAllText(_server.DatabaseFile("Stamp", "data/Stamp/Lib/AssemblyInfo.vb")))
        ' LF endings and the missing final newline are kept.
        Assert.Equal("Imports System.Reflection" & vbLf & "<Assembly: AssemblyVersion(""1.0.0." & number & """)>", File.ReadAllText(_server.DatabaseFile("Stamp", "data/Stamp/Last/AssemblyInfo.vb")))
        ' Only AssemblyVersion changes; AssemblyFileVersion stays 2.0.
        Assert.Equal("<Assembly: AssemblyVersion(""1.0.0." & number & """)>" & vbLf & "<Assembly: AssemblyFileVersion(""2.0"")>" & vbLf, File.ReadAllText(_server.DatabaseFile("Stamp", "data/Stamp/Unix/AssemblyInfo.vb")))
        Assert.Equal(File.ReadAllText(_server.DatabaseFile("Stamp", "data/Stamp/Other/AssemblyInfo.vb")), File.ReadAllText(_server.WorkingFile("Stamp", "Other/AssemblyInfo.vb")))
        Assert.Contains("1.2.3.4", File.ReadAllText(_server.WorkingFile("Stamp", "Other/AssemblyInfo.vb")))
        Assert.Equal("$/Stamp/Other/AssemblyInfo.vb" & vbTab & "someone", File.ReadAllText(_server.DatabaseFile("Stamp", "checkouts.txt")).Trim())
    End Sub

    <Fact()> _
    Public Sub Install_RunsProjectInstaller()
        ' Runs Mono's installutil on HippoServer.exe in the test output folder.
        Dim start As New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe HippoServer.exe")
        start.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
        start.UseShellExecute = False
        start.RedirectStandardOutput = True

        Dim installUtil As Process = Process.Start(start)
        ' Reads all output before WaitForExit, so a full pipe cannot stall the child process.
        Dim output As String = installUtil.StandardOutput.ReadToEnd()
        installUtil.WaitForExit()

        ' OnCommitted in the output shows that the installer's commit step ran.
        Assert.Contains("OnCommitted", output)
    End Sub

    <Fact()> _
    Public Sub LatestBuildEngine_CountsOnFromTheSavedNumberAndRestartsWhenUnreadable()
        ' An unreadable saved latest build for project Numbering.
        File.WriteAllText(Path.Combine(_server.ExeFolder, "LatestBuildNumbering.xml"), "not a saved build")

        ' With the file unreadable, numbering starts again at 1, and each GetNewBuild adds one.
        Assert.Equal(1L, LatestBuildEngine.GetNewBuild("Numbering").Number)
        Assert.Equal(2L, LatestBuildEngine.GetNewBuild("Numbering").Number)
        ' GetLatestBuild returns the last number issued without advancing it.
        Assert.Equal(2L, LatestBuildEngine.GetLatestBuild("Numbering").Number)
    End Sub

End Class
