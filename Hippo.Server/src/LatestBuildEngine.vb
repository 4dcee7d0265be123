' Keeps a build counter for each project in an XML file next to the executing assembly, named
' LatestBuild followed by the project name and ".xml". GetLatestBuild only reads the stored
' record. GetNewBuild reads it, increments it, stamps it with the current time and writes it back,
' so every call to GetNewBuild uses up one number.
Imports System
Imports System.IO
Imports System.Reflection
Imports System.Xml.Serialization

Public Class LatestBuildEngine
    ''' <summary>
    ''' The private constructor stops instances from being created; only the shared functions are
    ''' meant to be called.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function GetLatestBuild(ByVal projectName As String) As LatestBuild
        Dim serializer As New XmlSerializer(GetType(LatestBuild))
        Dim serverApplicationsFolder As String = Path.GetDirectoryName([Assembly].GetExecutingAssembly().Location)

        ' Nothing here handles a missing or malformed file, so the exception from the reader or
        ' the deserializer goes to the caller.
        Dim reader As New StreamReader(serverApplicationsFolder & "\LatestBuild" & projectName & ".xml")
        Dim build As LatestBuild
        Try
            build = CType(serializer.Deserialize(reader), LatestBuild)
        Finally
            reader.Close()
        End Try
        Return build
    End Function

    Public Shared Function GetNewBuild(ByVal projectName As String) As LatestBuild
        Dim serializer As New XmlSerializer(GetType(LatestBuild))
        Dim serverApplicationsFolder As String = Path.GetDirectoryName([Assembly].GetExecutingAssembly().Location)
        Dim writer As StreamWriter
        Dim reader As StreamReader
        Dim build As LatestBuild

        Try
            reader = New StreamReader(serverApplicationsFolder & "\LatestBuild" & projectName & ".xml")
            build = CType(serializer.Deserialize(reader), LatestBuild)
            build.Number += 1
            reader.Close()
        Catch ex As Exception
            If Not reader Is Nothing Then reader.Close()
            build = New LatestBuild()
            build.Number = 1
        End Try


        ' The stored date is when the number was issued, not when the build later runs.
        build.Date = Now
        ' Passing False overwrites the file instead of appending to it, so the file always holds
        ' exactly one record.
        writer = New StreamWriter(serverApplicationsFolder & "\LatestBuild" & projectName & ".xml", False)
        Try
            serializer.Serialize(writer, build)
        Finally
            writer.Close()
        End Try
        Return build
    End Function
End Class
