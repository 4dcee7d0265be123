Imports System.IO
Imports System.Xml.Serialization
Imports Hippo.Server
Imports Hippo.Shared

''' <summary>
''' The real service, started once through its OnStart: projects.xml beside the exe names one
''' project a test, each with its own database in the SourceSafe stand-in's format.
''' </summary>
Public Class RunningServer
    Inherits Service

    ''' <summary>
    ''' A fresh temp folder for each fixture, holding every project's database and working folder;
    ''' Dispose deletes it.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "HippoTests" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The server reads projects.xml from this folder, and the tests look for its saved build files
    ''' here too.
    ''' </summary>
    Public ReadOnly ExeFolder As String = Path.GetDirectoryName(GetType(Service).Assembly.Location)
    Public ReadOnly Projects As New Dictionary(Of String, ProjectConfiguration)

    Public Sub New()
        ' Removes the BuildInfo and LatestBuild files of earlier runs, so numbering restarts at 1
        ' and Builds_AreKeptAndReloadedAtStart sees only builds 1 and 2.
        For Each saved As String In Directory.GetFiles(ExeFolder, "*Build*.xml")
            File.Delete(saved)
        Next
        Dim assemblyInfo As String = "Imports System.Reflection" & vbCrLf & "<Assembly: AssemblyVersion(""1.2.3.4"")>" & vbCrLf
        AddProject("Build", "-c ""grep Version AssemblyInfo.vb; echo built""", "AssemblyInfo.vb", assemblyInfo, "build.sh", "", "Lib/Class1.vb", "Class1")
        ' Broken's command exits 3 so the build fails; Busy's sleeps two seconds so that a second
        ' request arrives while one runs.
        AddProject("Broken", "-c ""exit 3""", "a.txt", "a")
        AddProject("Saved", "-c true", "a.txt", "a")
        AddProject("Activities", "-c true", "Lib/Changed.vb", "new", "Missing.vb", "missing", "Out.vb", "out", "Same.vb", "same")
        AddProject("Busy", "-c ""sleep 2""", "a.txt", "a")
        ' AssemblyInfo.vb variants: a 1.0.* version, one that its test checks out to another user,
        ' LF endings without and with a trailing line, and one with no version attribute.
        AddProject("Stamp", "-c true", "Lib/AssemblyInfo.vb", "<Assembly: AssemblyVersion(""1.0.*"")>" & vbCrLf, "Other/AssemblyInfo.vb", assemblyInfo, _
         "Last/AssemblyInfo.vb", "Imports System.Reflection" & vbLf & "<Assembly: AssemblyVersion(""1.0.0.0"")>", _
         "Unix/AssemblyInfo.vb", "<Assembly: AssemblyVersion(""1.0.0.0"")>" & vbLf & "<Assembly: AssemblyFileVersion(""2.0"")>" & vbLf, _
         "Plain/AssemblyInfo.vb", "Imports System.Reflection" & vbCrLf)

        ' projects.xml has to be written and closed before OnStart, which reads it.
        Dim writer As New StreamWriter(Path.Combine(ExeFolder, "projects.xml"))
        Call New XmlSerializer(GetType(ProjectConfiguration())).Serialize(writer, Projects.Values.ToArray())
        writer.Close()
        OnStart(New String() {})
    End Sub

    ''' <summary>
    ''' The project as a client reaches it.
    ''' </summary>
    Public Function Connect(ByVal name As String) As IRemoteControl
        Return CType(Activator.GetObject(GetType(IRemoteControl), "tcp://localhost:8085/Hippo.Server.RemoteControl/" & name), IRemoteControl)
    End Function

    Public Function DatabaseFile(ByVal project As String, ByVal name As String) As String
        Return Path.Combine(Root, project, name)
    End Function

    Public Function WorkingFile(ByVal project As String, ByVal name As String) As String
        Return Path.Combine(Projects(project).WorkingFolder, name)
    End Function

    ''' <summary>
    ''' files holds pairs of a path below $/&lt;name&gt; and its content; each gets one version by admin.
    ''' </summary>
    Private Sub AddProject(ByVal name As String, ByVal buildArguments As String, ByVal ParamArray files As String())
        Dim database As String = Path.Combine(Root, name)
        Directory.CreateDirectory(Path.Combine(database, "work"))
        File.WriteAllText(Path.Combine(database, "srcsafe.ini"), "")
        ' files must come in name and content pairs; an odd count runs past the end at files(i +
        ' 1).
        For i As Integer = 0 To files.Length - 1 Step 2
            ' Mirrors the spec: Lib/Class1.vb of project Build goes to
            ' Root/Build/data/Build/Lib/Class1.vb.
            Dim data As String = Path.Combine(database, "data", name, files(i))
            Directory.CreateDirectory(Path.GetDirectoryName(data))
            File.WriteAllText(data, files(i + 1))
            File.AppendAllText(Path.Combine(database, "history.txt"), "$/" & name & "/" & files(i) & vbTab & "admin" & vbTab & "Added " & files(i) & vbLf)
        Next

        Dim config As New ProjectConfiguration
        config.ProjectName = name
        config.SourceSafeINI = Path.Combine(database, "srcsafe.ini")
        config.SourceSafeProject = "$/" & name
        config.SourceSafeUsername = "hippo"
        ' The trailing slash is needed because ServerTests appends Lib\ straight onto this folder.
        config.WorkingFolder = Path.Combine(database, "work") & "/"
        config.BuildCommand = "/bin/sh"
        config.BuildCommandArguments = buildArguments
        Projects.Add(name, config)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Deletes every database and working folder before the service is disposed.
        Directory.Delete(Root, True)
        MyBase.Dispose(disposing)
    End Sub

End Class
