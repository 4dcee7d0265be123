' Orders BuildInfo objects ascending by BuildResult.Number, returning -1, 0 or 1 for use with
' non-generic sorting that takes an IComparer.
Imports System.Collections
Imports Hippo.Shared

Public Class BuildInfoComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

        ' Both arguments must be BuildInfo; any other type makes CType throw.
        Dim BuildInfo1 As BuildInfo = CType(x, BuildInfo)
        Dim BuildInfo2 As BuildInfo = CType(y, BuildInfo)

        If BuildInfo1.BuildResult.Number = BuildInfo2.BuildResult.Number Then
            Return 0
        ElseIf BuildInfo1.BuildResult.Number < BuildInfo2.BuildResult.Number Then
            Return -1
        Else
            Return 1
        End If

    End Function

End Class
