''' <summary>
''' What a client reaches over remoting at tcp://host:8085/Hippo.Server.RemoteControl/&lt;ProjectName&gt;.
''' </summary>
Public Interface IRemoteControl

    ReadOnly Property ProjectName() As String
    ReadOnly Property ServerTime() As DateTime
    ReadOnly Property ServerState() As ServerState
    ReadOnly Property Builds() As BuildInfo()
    ''' <summary>
    ''' The tests take this plus one as the number that the next GetLatestVersionAndBuild gives.
    ''' </summary>
    ReadOnly Property LatestBuildNumber() As Long
    ReadOnly Property Notifications() As Notification()
    ''' <summary>
    ''' Equals the Number of the last entry in Notifications.
    ''' </summary>
    ReadOnly Property LastNotificationNumber() As Int64

    Function GetLatestVersionAndBuild() As BuildInfo
    Function LatestBuild() As BuildInfo
    Function GetActivities() As SourceSafeItemChange()

End Interface
