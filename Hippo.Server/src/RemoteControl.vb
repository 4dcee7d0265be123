Imports Hippo.Shared
Imports System.Xml.Serialization
Imports System.IO

'----------------------------------------------------------------------
' 
'
Public Class RemoteControl
    Inherits MarshalByRefObject
    Implements IRemoteControl

    ''' <summary>
    ''' Raised with a text description on state changes, ServerTime reads and build start, finish or
    ''' error; handlers run synchronously on the caller's thread.
    ''' </summary>
    Public Event Action(ByVal sender As Object, ByVal e As RemoteControlActionEventArgs)

    ' The latest build.
    Private _latestBuild As BuildInfo

    ' Identifying information for this project (similar to path ... which will be shared).
    Public ReadOnly Property ProjectName() As String Implements IRemoteControl.ProjectName
        Get
            Return Server.ProjectConfiguration.ProjectName
        End Get
    End Property

    ' All builds.
    Dim _builds As ArrayList

    ''' <summary>
    ''' Returning Nothing gives the remoted singleton an unlimited lease, so its builds and
    ''' notifications survive idle periods instead of being collected.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds _builds from the BuildInfo XML files next to the executable and picks _latestBuild
    ''' as the one with the highest BuildResult.Number.
    ''' </summary>
    Public Sub Initialize()
        Dim exePath As String = Path.GetDirectoryName( _
         Reflection.Assembly.GetExecutingAssembly().Location)
        Dim fileName As String
        _builds = New ArrayList

        ' Read the build info files and add to _builds.
        Dim buildInfoSS As New XmlSerializer(GetType(BuildInfo))

        ' ProjectName reads Server.ProjectConfiguration, so a configuration must be set before
        ' this runs.
        For Each fileName In Directory.GetFiles(exePath, "BuildInfo" + ProjectName + "*.xml")
            Dim info As BuildInfo
            Dim buildInfoReader As StreamReader = _
             New StreamReader(fileName)
            ' Finally closes the file even when deserializing fails; the exception then leaves
            ' Initialize with _builds holding only the files read so far.
            Try
                info = CType(buildInfoSS.Deserialize(buildInfoReader), BuildInfo)
            Finally
                buildInfoReader.Close()
            End Try
            _builds.Add(info)
            If _latestBuild Is Nothing Then
                _latestBuild = info
            Else
                ' Because of <=, ties go to the later file: numbers 3, 5, 5 in that order select
                ' the second 5.
                If _latestBuild.BuildResult.Number <= info.BuildResult.Number Then
                    _latestBuild = info
                End If
            End If
        Next
    End Sub

    '----------------------------------------------------------------------
    ' ProjectConfiguration.
    '
    Private WithEvents _server As Server
    '
    Public Sub SetProjectConfiguration(ByVal conf As ProjectConfiguration)
        ' The configuration is set before Initialize because Initialize uses ProjectName to find
        ' this project's files.
        Me.Server.ProjectConfiguration = conf
        Initialize()
    End Sub
    '
    '----------------------------------------------------------------------

    Private Shared _serverState As ServerState

    Private _notifications As New ArrayList
    Public ReadOnly Property Notifications() As Notification() Implements IRemoteControl.Notifications
        Get
            ' This uses its own lock on the list, separate from the type lock that guards builds
            ' and server state.
            SyncLock _notifications
                Return _notifications.ToArray(GetType(Notification))
            End SyncLock
        End Get
    End Property
    Private Sub CreateNotification(ByVal title As String, ByVal text As String, ByVal icon As Notification.IconStyleEnum)
        SyncLock _notifications
            _notificationNumber += 1
            _notifications.Add(New Notification(_notificationNumber, title, text, icon))
            ' Caps the list at 100 while numbers keep rising: after the 101st notification it
            ' holds numbers 2 to 101, so clients can compare against LastNotificationNumber.
            If _notifications.Count > 100 Then
                _notifications.RemoveAt(0)
            End If
        End SyncLock
    End Sub

    Private _notificationNumber As Int64
    Public ReadOnly Property LastNotificationNumber() As Int64 Implements IRemoteControl.LastNotificationNumber
        Get
            Return _notificationNumber
        End Get
    End Property

    Public ReadOnly Property Builds() As BuildInfo() Implements IRemoteControl.Builds
        Get
            ' The type-object lock is shared with SetServerState and the Add in
            ' GetLatestVersionAndBuild.
            SyncLock GetType(RemoteControl)
                Return _builds.ToArray(GetType(BuildInfo))
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property LatestBuildNumber() As Long Implements IRemoteControl.LatestBuildNumber
        Get
            ' Reports 0 when no build has been loaded or run yet.
            If LatestBuild Is Nothing Then
                Return 0
            End If
            Return LatestBuild.BuildResult.Number
        End Get
    End Property

    Private ReadOnly Property Server() As Server
        Get
            ' Creates the Server on first use without locking.
            If _server Is Nothing Then _server = New Server
            Return _server
        End Get
    End Property

    ''' <summary>
    ''' _serverState is Shared, so every project's RemoteControl reports the same state, and a
    ''' running build in one project makes the others busy.
    ''' </summary>
    Public ReadOnly Property ServerState() As ServerState Implements IRemoteControl.ServerState
        Get
            Return _serverState
        End Get
    End Property

    ''' <summary>
    ''' Idle is always accepted; the busy states are accepted only from Idle, otherwise
    ''' ServerBusyException; any other value throws ApplicationException. Holding the type lock
    ''' makes check-and-set one step across all instances.
    ''' </summary>
    Private Sub SetServerState(ByVal newState As ServerState)
        SyncLock GetType(RemoteControl)
            Select Case newState
                Case Hippo.Shared.ServerState.Idle
                    ' Okay
                Case Hippo.Shared.ServerState.Building, _
                 Hippo.Shared.ServerState.GettingLatestVersion, _
                 Hippo.Shared.ServerState.Testing
                    If _serverState <> Hippo.Shared.ServerState.Idle _
                     Then Throw New ServerBusyException(ServerState)
                Case Else
                    ' It had better not be Deleted.
                    Throw New System.ApplicationException("Unexpected server state " + newState.ToString + ".")
            End Select
            _serverState = newState
            ' The event is raised while the lock is still held.
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("Server state set to: " + newState.ToString()))
        End SyncLock
    End Sub

    Public ReadOnly Property ServerTime() As System.DateTime Implements IRemoteControl.ServerTime
        Get
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("ServerTime requested."))
            Return Now()
        End Get
    End Property

    ''' <summary>
    ''' Claims the shared state, runs the build, records it in memory, writes it to a file, returns
    ''' to Idle, then posts a notification.
    ''' </summary>
    Public Function GetLatestVersionAndBuild() As BuildInfo Implements IRemoteControl.GetLatestVersionAndBuild
        Try
            SetServerState(Hippo.Shared.ServerState.GettingLatestVersion)
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("GetLatestVersionAndBuild requested..."))
            Dim newBuild As BuildInfo = Server.GetLatestVersionAndBuild
            _latestBuild = newBuild
            SyncLock GetType(RemoteControl)
                _builds.Add(_latestBuild)
            End SyncLock
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("GetLatestVersionAndBuild finished!"))

            ' Get path to this .exe file.
            Dim exePath As String = Path.GetDirectoryName( _
             Reflection.Assembly.GetExecutingAssembly.Location)

            ' Serialize the new build to file.
            Dim ss As New XmlSerializer(GetType(BuildInfo))
            ' The name follows the BuildInfo + ProjectName + number pattern that Initialize reads
            ' back, taking the number from Server.LatestBuild.
            Dim writer As StreamWriter = _
             New StreamWriter(exePath + "\BuildInfo" + ProjectName + Server.LatestBuild.Number.ToString() + ".xml")
            Try
                ss.Serialize(writer, newBuild)
            Finally
                writer.Close()
            End Try

            ' Idle comes only after the file is written; if the write throws, the general Catch
            ' resets the state.
            SetServerState(Hippo.Shared.ServerState.Idle)
            With newBuild
                If .BuildResult.BuildSucceeded Then
                    CreateNotification(ProjectName + " Build " + _
                     .BuildResult.Number.ToString(), "Build succeeded!", _
                     Notification.IconStyleEnum.Information)
                Else
                    CreateNotification(ProjectName + " Build " + _
                     .BuildResult.Number.ToString(), "WARNING: Build failed!", _
                     Notification.IconStyleEnum.Warning)
                End If
            End With
            Return newBuild
        Catch busy As ServerBusyException
            ' Refused: the running build keeps its state.
            Throw
        Catch err As Exception
            RaiseEvent Action(Me, New RemoteControlActionEventArgs("Unexpected error whil getting latest version and building: " + err.ToString()))
            ' Resets to Idle so later requests are not refused, then wraps the original error as
            ' the inner exception.
            SetServerState(Hippo.Shared.ServerState.Idle)
            Throw New ApplicationException("Unexpected error while getting latest version.", err)
        End Try
    End Function

    Public Function LatestBuild() As BuildInfo Implements IRemoteControl.LatestBuild
        ' Returns the field without locking.
        Return _latestBuild
    End Function

    Public Function GetActivities() As SourceSafeItemChange() Implements Hippo.Shared.IRemoteControl.GetActivities
        Return Server.GetActivities()
    End Function

End Class
'
'----------------------------------------------------------------------
