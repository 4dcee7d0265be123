''' <summary>
''' What the server is doing; anything but Idle refuses a new build.
''' </summary>
Public Enum ServerState
    Idle
    GettingLatestVersion
    Building
    Testing
End Enum
