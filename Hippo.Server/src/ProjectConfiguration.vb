''' <summary>
''' Holds one project's settings as plain strings: SourceSafe connection details, the working
''' folder, the build command with its arguments, and the project name. Each property only stores or
''' returns its backing field, with no checks, so Nothing or empty text is kept as given. A public
''' parameterless constructor and public read/write properties let XmlSerializer build an array of
''' these from projects.xml when the service starts. Each RemoteControl then keeps one instance as
''' its configuration.
''' </summary>
<Serializable()> _
Public Class ProjectConfiguration

    Private _sourceSafeINI As String
    Private _SourceSafeProject As String
    Private _sourceSafeUsername As String
    Private _sourceSafePassword As String
    Private _workingFolder As String
    Private _buildCommand As String
    Private _buildCommandArguments As String
    Private _projectName As String

    ''' <summary>
    ''' ProjectName forms each project's remoting URI in Service, and the BuildInfo file pattern and
    ''' notification titles in RemoteControl.
    ''' </summary>
    Public Property ProjectName() As String
        Get
            Return _projectName
        End Get
        Set(ByVal Value As String)
            _projectName = Value
        End Set
    End Property

    Public Property SourceSafeINI() As String
        Get
            Return _sourceSafeINI
        End Get
        Set(ByVal Value As String)
            _sourceSafeINI = Value
        End Set
    End Property

    Public Property SourceSafeProject() As String
        Get
            Return _SourceSafeProject
        End Get
        Set(ByVal Value As String)
            _SourceSafeProject = Value
        End Set
    End Property

    Public Property SourceSafeUsername() As String
        Get
            Return _sourceSafeUsername
        End Get
        Set(ByVal Value As String)
            _sourceSafeUsername = Value
        End Set
    End Property

    Public Property SourceSafePassword() As String
        Get
            Return _sourceSafePassword
        End Get
        Set(ByVal Value As String)
            _sourceSafePassword = Value
        End Set
    End Property

    Public Property WorkingFolder() As String
        Get
            Return _workingFolder
        End Get
        Set(ByVal Value As String)
            _workingFolder = Value
        End Set
    End Property

    Public Property BuildCommand() As String
        Get
            Return _buildCommand
        End Get
        Set(ByVal Value As String)
            _buildCommand = Value
        End Set
    End Property

    Public Property BuildCommandArguments() As String
        Get
            Return _buildCommandArguments
        End Get
        Set(ByVal Value As String)
            _buildCommandArguments = Value
        End Set
    End Property

End Class
