''' <summary>
''' Carries a free-text Description for RemoteControl's Action event; the constructor stores it, and
''' it stays writable.
''' </summary>
Public Class RemoteControlActionEventArgs
    Inherits EventArgs

    Private _description As String
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

    Public Sub New(ByVal descriptionText As String)
        Me.Description = descriptionText
    End Sub

End Class
