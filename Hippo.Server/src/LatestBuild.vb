' Holds one build's sequence number and timestamp. LatestBuildEngine stores it as XML with
' XmlSerializer, which needs both properties to be public and read/write.
Imports System.Xml.Serialization

<Serializable()> Public Class LatestBuild

    Private _number As Long
    Private _date As DateTime

    Public Overrides Function ToString() As String
        ' Concatenation formats the date with the current culture's default format, for example
        ' "42 (date)".
        Return Number.ToString() & " (" & Me.Date & ")"
    End Function

    Public Property Number() As Long
        Get
            Return _number
        End Get
        Set(ByVal Value As Long)
            _number = Value
        End Set
    End Property
    ''' <summary>
    ''' The brackets let the reserved word Date be used as the property name.
    ''' </summary>
    Public Property [Date]() As DateTime
        Get
            Return _date
        End Get
        Set(ByVal Value As DateTime)
            _date = Value
        End Set
    End Property
End Class
