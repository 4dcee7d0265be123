''' <summary>
''' One build: its result, when it finished and the files it found changed or new.
''' Saved with XmlSerializer as BuildInfo&lt;ProjectName&gt;&lt;Number&gt;.xml.
''' </summary>
<Serializable()> _
Public Class BuildInfo

    Private _buildResult As BuildResult
    Private _date As DateTime
    Private _itemChanges As SourceSafeItemChange()

    Public Property BuildResult() As BuildResult
        Get
            Return _buildResult
        End Get
        Set(ByVal Value As BuildResult)
            _buildResult = Value
        End Set
    End Property

    Public Property [Date]() As DateTime
        Get
            Return _date
        End Get
        Set(ByVal Value As DateTime)
            _date = Value
        End Set
    End Property

    Public Property ItemChanges() As SourceSafeItemChange()
        Get
            Return _itemChanges
        End Get
        Set(ByVal Value As SourceSafeItemChange())
            _itemChanges = Value
        End Set
    End Property

End Class
