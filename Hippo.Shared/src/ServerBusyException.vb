Imports System.Runtime.Serialization

''' <summary>
''' Thrown to a client that asks for a build while another one runs.
''' </summary>
<Serializable()> _
Public Class ServerBusyException
    Inherits ApplicationException

    Public Sub New(ByVal state As ServerState)
        MyBase.New("The server is busy (" & state.ToString() & ").")
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

End Class
