''' <summary>
''' A message about a finished build, numbered in the order the server made it.
''' </summary>
<Serializable()> _
Public Class Notification

    ''' <summary>
    ''' A failed build is notified with Warning.
    ''' </summary>
    Public Enum IconStyleEnum
        Information
        Warning
    End Enum

    ''' <summary>
    ''' Rises by one for each new notification; LastNotificationNumber gives the latest.
    ''' </summary>
    Private _number As Int64
    Private _title As String
    Private _text As String
    Private _icon As IconStyleEnum

    ''' <summary>
    ''' Set once here; every property is read-only afterwards.
    ''' </summary>
    Public Sub New(ByVal number As Int64, ByVal title As String, ByVal text As String, ByVal icon As IconStyleEnum)
        _number = number
        _title = title
        _text = text
        _icon = icon
    End Sub

    Public ReadOnly Property Number() As Int64
        Get
            Return _number
        End Get
    End Property

    ''' <summary>
    ''' For a build, this is the project name, "Build" and the number, such as "Broken Build 5".
    ''' </summary>
    Public ReadOnly Property Title() As String
        Get
            Return _title
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return _text
        End Get
    End Property

    Public ReadOnly Property Icon() As IconStyleEnum
        Get
            Return _icon
        End Get
    End Property

End Class
