Imports Hippo.Client
Imports Hippo.Shared
Imports Xunit

Public Class BuildInfoComparerTests

    <Fact()> _
    Public Sub SortsBuildsByAscendingNumber()
        ' Including 12 checks that numbers are compared as numbers; compared as text, it would
        ' sort before 2.
        Dim builds As BuildInfo() = {MakeBuild(3), MakeBuild(1), MakeBuild(12), MakeBuild(2)}

        Array.Sort(builds, New BuildInfoComparer)

        Assert.Equal(New Long() {1, 2, 3, 12}, builds.Select(Function(build) build.BuildResult.Number))
    End Sub

    ''' <summary>
    ''' Only the build number is set; Date and ItemChanges stay Nothing.
    ''' </summary>
    Private Shared Function MakeBuild(ByVal number As Long) As BuildInfo
        Dim build As New BuildInfo
        build.BuildResult = New BuildResult(True, "", number)
        Return build
    End Function

End Class
