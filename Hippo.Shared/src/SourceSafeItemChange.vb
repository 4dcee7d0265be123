''' <summary>
''' One file that differs between SourceSafe and the working folder, with the comment and user of
''' its latest version. Text is a description, or the local folder of a fetched file.
''' </summary>
<Serializable()> _
Public Class SourceSafeItemChange

    ''' <summary>
    ''' Changed means the local file differs from SourceSafe, New means there is no local copy, and
    ''' UpdateAborted means the file is checked out, even by the server's own user.
    ''' </summary>
    Public Enum SourceSafeItemChangeReason
        Changed
        [New]
        UpdateAborted
    End Enum

    Private _name As String
    ''' <summary>
    ''' For a fetched file, this is the working folder plus its folder below the project with a
    ''' backslash, such as work/Lib\ for $/Build/Lib/Class1.vb, and just the working folder at the
    ''' project root.
    ''' </summary>
    Private _text As String
    Private _reason As SourceSafeItemChangeReason
    ''' <summary>
    ''' Comment and Username come from the newest version, such as "Added Lib/Class1.vb" by admin.
    ''' </summary>
    Private _comment As String
    Private _username As String

    ''' <summary>
    ''' Needed by XmlSerializer, which reads ItemChanges back with a saved BuildInfo.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal name As String, ByVal text As String, ByVal reason As SourceSafeItemChangeReason, ByVal comment As String, ByVal username As String)
        _name = name
        _text = text
        _reason = reason
        _comment = comment
        _username = username
    End Sub

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal Value As String)
            _text = Value
        End Set
    End Property

    Public Property Reason() As SourceSafeItemChangeReason
        Get
            Return _reason
        End Get
        Set(ByVal Value As SourceSafeItemChangeReason)
            _reason = Value
        End Set
    End Property

    Public Property Comment() As String
        Get
            Return _comment
        End Get
        Set(ByVal Value As String)
            _comment = Value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return _username
        End Get
        Set(ByVal Value As String)
            _username = Value
        End Set
    End Property

End Class
