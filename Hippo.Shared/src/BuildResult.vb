''' <summary>
''' The outcome of one run of a project's build command.
''' </summary>
<Serializable()> _
Public Class BuildResult

    Private _buildSucceeded As Boolean
    Private _output As String
    Private _number As Long

    ''' <summary>
    ''' Parameterless constructor that XmlSerializer needs in order to read a saved BuildInfo back.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal buildSucceeded As Boolean, ByVal output As String, ByVal number As Long)
        _buildSucceeded = buildSucceeded
        _output = output
        _number = number
    End Sub

    ''' <summary>
    ''' False for a command that exits non-zero, as the Broken test project's exit 3 shows.
    ''' </summary>
    Public Property BuildSucceeded() As Boolean
        Get
            Return _buildSucceeded
        End Get
        Set(ByVal Value As Boolean)
            _buildSucceeded = Value
        End Set
    End Property

    Public Property Output() As String
        Get
            Return _output
        End Get
        Set(ByVal Value As String)
            _output = Value
        End Set
    End Property

    ''' <summary>
    ''' Build number; BuildInfoComparer sorts by it as a number, so 12 comes after 2.
    ''' </summary>
    Public Property Number() As Long
        Get
            Return _number
        End Get
        Set(ByVal Value As Long)
            _number = Value
        End Set
    End Property

End Class
