' Runs one SourceSafe-driven build cycle for a configured project. GetLatestVersionAndBuild opens
' the database, takes the next number from LatestBuildEngine and labels the project. It then walks
' the project tree with GetItemsForBuild, which fetches files into the working folder and writes
' the number into AssemblyInfo files, and finally runs the external build command through Build.
' GetActivities walks the same tree with GetItemActivities, but only reports differences and
' fetches nothing. ProjectConfiguration must be set first, because Build, GetActivities and
' GetLatestVersionAndBuild all read it, and progress is reported as text through the Working
' event.
Imports System
Imports System.Reflection
Imports System.Collections
Imports System.Runtime.InteropServices

Imports SourceSafeTypeLib
Imports System.Xml.Serialization
Imports Hippo.Shared


Public Class Server

    ''' <summary>
    ''' Raised at each stage of GetLatestVersionAndBuild and for each changed or new file that
    ''' GetItemsForBuild finds.
    ''' </summary>
    Public Event Working As WorkingEventHandler

    ''' <summary>
    ''' GetLatestVersionAndBuild sets this to the number it has just issued, before the build
    ''' command starts.
    ''' </summary>
    Private _latestBuild As LatestBuild
    Private _projectConfiguration As ProjectConfiguration

    Public Property LatestBuild() As LatestBuild
        Get
            Return _latestBuild
        End Get
        Set(ByVal Value As LatestBuild)
            _latestBuild = Value
        End Set
    End Property

    Friend Property ProjectConfiguration() As ProjectConfiguration
        Get
            Return _projectConfiguration
        End Get
        Set(ByVal Value As ProjectConfiguration)
            _projectConfiguration = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Runs BuildCommand with BuildCommandArguments in WorkingFolder and captures standard output.
    ''' Exit code 0 counts as success and any other code as failure; the result always carries
    ''' currentBuild's number.
    ''' </summary>
    Public Function Build(ByVal currentBuild As LatestBuild) As BuildResult
        Dim buildProcess As New Process
        buildProcess.StartInfo.CreateNoWindow = True
        buildProcess.StartInfo.RedirectStandardOutput = True
        ' UseShellExecute has to be False for standard output to be redirected.
        buildProcess.StartInfo.UseShellExecute = False
        buildProcess.StartInfo.Arguments = ProjectConfiguration.BuildCommandArguments
        buildProcess.StartInfo.WorkingDirectory = ProjectConfiguration.WorkingFolder
        buildProcess.StartInfo.FileName = ProjectConfiguration.BuildCommand
        Dim output As String
        Try
            buildProcess.Start()
            ' Reading all output before WaitForExit stops the child process from blocking on a
            ' full output pipe. Only Start and this read are wrapped in ApplicationException.
            output = buildProcess.StandardOutput.ReadToEnd()
        Catch ex As Exception
            Throw New ApplicationException("Error while building.", ex)
        End Try
        buildProcess.WaitForExit()
        If buildProcess.ExitCode = 0 Then
            Return New BuildResult(True, output, currentBuild.Number)
        Else
            Return New BuildResult(False, output, currentBuild.Number)
        End If
    End Function

    ''' <summary>
    ''' Reports three kinds of file, without fetching anything: files that differ from their copy in
    ''' the working folder, files checked out to the user the database was opened as, and files
    ''' whose check raised a COMException.
    ''' </summary>
    Public Function GetActivities() As SourceSafeItemChange()
        Dim SS As VSSDatabaseClass
        Dim ini As String = ProjectConfiguration.SourceSafeINI
        Dim project As String = ProjectConfiguration.SourceSafeProject
        Dim username As String = ProjectConfiguration.SourceSafeUsername
        Dim password As String = ProjectConfiguration.SourceSafePassword
        Dim path As String = ProjectConfiguration.WorkingFolder
        SS = New VSSDatabaseClass()
        SS.Open(ini, username, password)
        Dim activities As ArrayList
        activities = New ArrayList()
        Dim Item As VSSItem
        ' Each direct child of the project starts with WorkingFolder as its base path, and names
        ' are joined to it without a separator, so WorkingFolder needs a trailing backslash.
        For Each Item In SS.VSSItem(project).Items(False)
            GetItemActivities(Item, path, activities)
        Next
        Return CType(activities.ToArray(GetType(SourceSafeItemChange)), SourceSafeItemChange())
    End Function


    Public Function GetLatestVersionAndBuild() As BuildInfo
        Dim SS As VSSDatabaseClass
        Dim ini As String = ProjectConfiguration.SourceSafeINI
        Dim project As String = ProjectConfiguration.SourceSafeProject
        Dim username As String = ProjectConfiguration.SourceSafeUsername
        Dim password As String = ProjectConfiguration.SourceSafePassword
        Dim path As String = ProjectConfiguration.WorkingFolder
        RaiseEvent Working(Me, New ServerWorkingEventArgs("GetLatestVersionAndBuild entered."))

        SS = New VSSDatabaseClass()
        RaiseEvent Working(Me, New ServerWorkingEventArgs("Opening database..."))
        SS.Open(ini, username, password)

        Dim newBuild As LatestBuild
        RaiseEvent Working(Me, New ServerWorkingEventArgs("Getting new buildnumber..."))
        ' GetNewBuild increments and saves the counter at once, so this number is used up even if
        ' a later step throws.
        newBuild = LatestBuildEngine.GetNewBuild(ProjectConfiguration.ProjectName)
        RaiseEvent Working(Me, New ServerWorkingEventArgs("New buildnumber " & newBuild.ToString()))

        Dim changes As ArrayList
        Dim Item As VSSItem
        RaiseEvent Working(Me, New ServerWorkingEventArgs("Entering loop..."))
        changes = New ArrayList()

        'Label between builds
        SS.VSSItem(project).Label("Build " & newBuild.Number.ToString(), "Labeled by SourceWatch. Build time " & newBuild.Date)

        ' The label set above is applied before this walk checks in any AssemblyInfo change. It
        ' therefore marks the project as it stood before this build's version update.
        For Each Item In SS.VSSItem(project).Items(False)
            GetItemsForBuild(Item, path, changes, newBuild)
        Next
        RaiseEvent Working(Me, New ServerWorkingEventArgs("Loop finished."))
        RaiseEvent Working(Me, New ServerWorkingEventArgs("Latest version fetched, and updating build numbers finished."))

        Me.LatestBuild = newBuild
        RaiseEvent Working(Me, New ServerWorkingEventArgs("Startin build..."))
        ' Build runs only after every file has been fetched and stamped, so the command sees the
        ' updated working folder.
        Dim result As BuildResult = Build(newBuild)
        RaiseEvent Working(Me, New ServerWorkingEventArgs("Build finished build..."))
        RaiseEvent Working(Me, New ServerWorkingEventArgs("GetLatestVersionAndBuild finished."))

        Dim info As New BuildInfo()
        info.BuildResult = result
        ' This date is taken after the build finishes, so it is later than newBuild.Date.
        info.Date = Now
        info.ItemChanges = CType(changes.ToArray(GetType(SourceSafeItemChange)), SourceSafeItemChange())
        Return info
    End Function

    ''' <summary>
    ''' Checks a file for differences and for checkout separately, so one file can produce two
    ''' entries. A folder recurses into its children with its own name and a backslash added to the
    ''' path.
    ''' </summary>
    Private Function GetItemActivities(ByVal item As VSSItem, ByVal path As String, ByVal activities As ArrayList) As Boolean
        If item.Type = VSSItemType.VSSITEM_FILE Then
            Try
                If item.IsDifferent(path & item.Name) Then
                    'Get change-description
                    Dim latestVersion As VSSVersion
                    Dim singleVersion As VSSVersion
                    For Each singleVersion In item.Versions(False)
                        ' Only the first version the enumeration returns is kept; its comment and
                        ' username are attached to the reported change.
                        If latestVersion Is Nothing Then
                            latestVersion = singleVersion
                        End If
                    Next
                    activities.Add(New SourceSafeItemChange(item.Name, "The item has changed since the latest build.", SourceSafeItemChange.SourceSafeItemChangeReason.Changed, latestVersion.Comment, latestVersion.Username))
                End If
                If item.IsCheckedOut = VSSFileStatus.VSSFILE_CHECKEDOUT_ME Then
                    Dim latestVersion As VSSVersion
                    Dim singleVersion As VSSVersion
                    For Each singleVersion In item.Versions(False)
                        If latestVersion Is Nothing Then
                            latestVersion = singleVersion
                        End If
                    Next
                    activities.Add(New SourceSafeItemChange(item.Name, "This item is checked out.", SourceSafeItemChange.SourceSafeItemChangeReason.UpdateAborted, latestVersion.Comment, latestVersion.Username))
                End If
            Catch ex As COMException
                Dim latestVersion As VSSVersion
                Dim singleVersion As VSSVersion
                For Each singleVersion In item.Versions(False)
                    If latestVersion Is Nothing Then
                        latestVersion = singleVersion
                    End If
                Next
                activities.Add(New SourceSafeItemChange(item.Name, "This item has not been builded.", SourceSafeItemChange.SourceSafeItemChangeReason.[New], latestVersion.Comment, latestVersion.Username))
            Catch ex As Exception
                Throw New ApplicationException("Error while checking IsDifferent.", ex)
            End Try
            Return False
        End If
        Dim subItem As VSSItem
        For Each subItem In item.Items(False)
            GetItemActivities(subItem, path & item.Name & "\", activities)
        Next
    End Function

    ''' <summary>
    ''' Fetches each file's latest version into path, except AssemblyInfo files that can be checked
    ''' out: those get their version rewritten and are checked back in. Changed and new files are
    ''' added to changes, with path passed as the second constructor argument.
    ''' </summary>
    Private Sub GetItemsForBuild(ByVal item As VSSItem, ByVal path As String, ByVal changes As ArrayList, ByVal currentBuild As LatestBuild)
        If item.Type = VSSItemType.VSSITEM_FILE Then
            Try
                ' IsDifferent compares the database version with the local file at path plus name.
                If item.IsDifferent(path & item.Name) Then
                    RaiseEvent Working(Me, New ServerWorkingEventArgs("Found difference: " & item.Name))
                    'Get change-description
                    Dim latestVersion As VSSVersion
                    Dim singleVersion As VSSVersion
                    For Each singleVersion In item.Versions(False)
                        If latestVersion Is Nothing Then
                            latestVersion = singleVersion
                        End If
                    Next
                    Dim change As New SourceSafeItemChange(item.Name, path, SourceSafeItemChange.SourceSafeItemChangeReason.Changed, latestVersion.Comment, latestVersion.Username)
                    changes.Add(change)
                End If
            Catch ex As COMException
                RaiseEvent Working(Me, New ServerWorkingEventArgs("Found new item: " & item.Name))
                'Item has not been checked in - is a new file
                Dim latestVersion As VSSVersion
                Dim singleVersion As VSSVersion
                For Each singleVersion In item.Versions(False)
                    If latestVersion Is Nothing Then
                        latestVersion = singleVersion
                    End If
                Next
                ' Any COMException in the block above, including one from IsDifferent, records the
                ' file as New.
                Dim change As New SourceSafeItemChange(item.Name, path, SourceSafeItemChange.SourceSafeItemChangeReason.[New], latestVersion.Comment, latestVersion.Username)
                changes.Add(change)
            Catch ex As Exception
                Throw New ApplicationException("Error while checking IsDifferent.", ex)
            End Try

            ' Matches any file whose name before its first dot is "assemblyinfo" in any letter
            ' case, such as AssemblyInfo.vb or assemblyinfo.cs.
            If LCase(item.Name).Split(".")(0) = "assemblyinfo" Then
                ' An AssemblyInfo file that is already checked out is only fetched with Get, so
                ' its version is left as it is.
                If item.IsCheckedOut = VSSFileStatus.VSSFILE_NOTCHECKEDOUT Then

                    'Checkout
                    item.Checkout("Checked out by SourceWatch for updating build number.", path & item.Name, 0)

                    'Get file (one time will do, as the build is working on disk)
                    Dim sr As New IO.StreamReader(path & item.Name)
                    Dim contents As String = sr.ReadToEnd()
                    sr.Close()

                    'Update the build
                    If contents.IndexOf("<Assembly: AssemblyVersion") >= 0 Then
                        ' The first line break after the attribute, or the file's end, marks the end
                        ' of its line. Only the VB attribute form is searched for.
                        Dim j As Integer = contents.IndexOf(vbLf, contents.IndexOf("<Assembly: AssemblyVersion"))
                        If j < 0 Then j = contents.Length - 1
                        Dim i As Integer
                        For i = j To 0 Step -1
                            If (contents.Substring(i, 1) = ".") Then
                                Dim dot As Integer = i
                                Dim endoftext As Integer = contents.IndexOf("""", dot)
                                contents = contents.Remove(dot + 1, endoftext - dot - 1)
                                contents = contents.Insert(dot + 1, currentBuild.Number.ToString())

                                'Write new contents
                                Dim sw As New IO.StreamWriter(path & item.Name)
                                sw.Write(contents)
                                sw.Close()

                                'Checkin
                                item.Checkin("Checked in by SourceWatch for updating build number.", path & item.Name, 0)
                                ' Stopping at the first dot found means only the last version
                                ' component is replaced.
                                Exit For
                            End If
                        Next
                    Else
                        ' When the file has no VB AssemblyVersion attribute it is checked in
                        ' unchanged, which releases the checkout taken above.
                        item.Checkin("Checked in by SourceWatch for updating build number.", path & item.Name, 0)
                    End If
                Else
                    item.Get(path & item.Name, 0)
                End If
            Else
                ' Every file that is not an AssemblyInfo file is simply fetched into the working
                ' folder.
                item.Get(path & item.Name, 0)
            End If
        Else
            Dim subItem As VSSItem
            For Each subItem In item.Items(False)
                ' Subfolders recurse with the same changes list and build, and the folder name
                ' plus a backslash is added to the local path.
                GetItemsForBuild(subItem, path & item.Name & "\", changes, currentBuild)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Signature for handlers of the Working event; e holds the progress text.
    ''' </summary>
    Public Delegate Sub WorkingEventHandler(ByVal sender As Object, ByVal e As ServerWorkingEventArgs)

End Class
''' <summary>
''' Carries the progress text that Server sends with each Working event.
''' </summary>
Public Class ServerWorkingEventArgs
    Inherits EventArgs

    Private _description As String

    Public Sub New(ByVal description As String)
        Me.Description = description
    End Sub

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property
End Class
