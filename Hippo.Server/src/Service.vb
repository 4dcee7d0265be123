Imports Hippo.Shared
Imports System.IO
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp

Public Class Service
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    'Required by the Component Designer 
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        ' 
        ' Service
        ' 
        Me.ServiceName = "Hippo"

    End Sub

    ' Dispose overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' As NT services often run from within a different directory than the 
        ' application executable, it is important to ensure that you use  
        ' the full path to any configuration, resource or related application  
        ' files that are to be loaded.

        ' To run more than one service you have to add them here
        ' To add more than one, use ',' as divider
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    '----------------------------------------------------------------------
    ' Project remote controls.
    '
    Private _projectRemoteControls As ArrayList
    '
    '----------------------------------------------------------------------

    '----------------------------------------------------------------------
    ' OnStart
    '
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Get path to this .exe file.
        Dim exePath As String = Path.GetDirectoryName( _
         Reflection.Assembly.GetExecutingAssembly().Location)

        ' Open projects.xml and load projects info
        Dim projectSs As New System.Xml.Serialization.XmlSerializer( _
         GetType(ProjectConfiguration()))
        Dim projectFileReader As StreamReader = _
         New StreamReader(exePath + "\projects.xml")
        Dim projectConfigurations As ProjectConfiguration()
        Try
            projectConfigurations = CType(projectSs.Deserialize(projectFileReader), ProjectConfiguration())
        Finally
            projectFileReader.Close()
        End Try

        ' Open the channel to which client applications will be bound.
        Dim channel As TcpChannel = New TcpChannel(8085)
        ChannelServices.RegisterChannel(channel)

        ' Register the server object 
        _projectRemoteControls = New ArrayList

        For Each config As ProjectConfiguration In projectConfigurations

            ' Register the server object 
            RemotingConfiguration.RegisterWellKnownServiceType( _
             GetType(RemoteControl), _
             "Hippo.Server.RemoteControl/" + config.ProjectName, _
             WellKnownObjectMode.Singleton)

            ' Create an instance of the remote object
            Dim remUri As String = "tcp://localhost:8085" + "/" + _
             "Hippo.Server.RemoteControl/" + config.ProjectName
            Dim Obj As RemoteControl = CType(Activator.GetObject(GetType(IRemoteControl), remUri), RemoteControl)

            ' Initialize object...
            Obj.SetProjectConfiguration(config)

            _projectRemoteControls.Add(Obj)

        Next

    End Sub
    '
    '----------------------------------------------------------------------

End Class
