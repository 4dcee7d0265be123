''' <summary>
''' Client-side project type holding only a name.
''' </summary>
Public Class Project
#Region "PRIVATES"
#Region "Private Members"
  ''' <summary>
  ''' Class-level Dim is Private; starts as Nothing.
  ''' </summary>
  Dim _name As String
#End Region
#End Region

End Class
