Imports Hippo.Client
Imports Hippo.Shared
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp

''' <summary>
''' Asks a running server for a build of the project named on the command line, then lists that
''' project's builds by ascending number.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        ChannelServices.RegisterChannel(New TcpChannel(), False)
        Dim remoteControl As IRemoteControl = CType(Activator.GetObject(GetType(IRemoteControl), _
         "tcp://localhost:8085/Hippo.Server.RemoteControl/" & args(0)), IRemoteControl)

        remoteControl.GetLatestVersionAndBuild()

        Dim builds As BuildInfo() = remoteControl.Builds
        Array.Sort(builds, New BuildInfoComparer)
        For Each build As BuildInfo In builds
            Console.WriteLine("Build " & build.BuildResult.Number & vbTab & build.Date & vbTab & _
             IIf(build.BuildResult.BuildSucceeded, "succeeded", "failed"))
        Next
    End Sub

End Module
