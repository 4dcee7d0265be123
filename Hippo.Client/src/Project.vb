''' <summary>
''' Client-side project type holding only a name.
''' </summary>
Public Class Project
#Region "PRIVATES"
#Region "Private Members"
  ''' <summary>
  ''' The project's name.
  ''' </summary>
  Dim _name As String
#End Region
#End Region

End Class
