' Stand-in for Visual SourceSafe's COM type library, which needs SourceSafe and COM; neither is
' on these machines. It holds only the members that Hippo's server calls, and keeps a database
' as plain files that a person can lay out by hand:
'   the folder of the ini file   the database; Open fails when the ini file is missing
'   data\                        $/: a folder is a project, a file holds that file's latest content
'   history.txt                  one version a line, oldest first: spec, user, comment (tab-separated);
'                                every file has at least the line that added it
'   checkouts.txt                one checked-out file a line: spec, user (tab-separated)
' Local paths are used as they arrive; under MONO_IOMAP=all Mono maps their backslashes.
Imports System.IO
Imports System.Runtime.InteropServices

Public Enum VSSItemType
    VSSITEM_PROJECT = 0
    VSSITEM_FILE = 1
End Enum

Public Enum VSSFileStatus
    VSSFILE_NOTCHECKEDOUT = 0
    VSSFILE_CHECKEDOUT = 1
    VSSFILE_CHECKEDOUT_ME = 2
End Enum

Public Class VSSDatabaseClass

    Private _folder As String
    Private _username As String

    Public Sub Open(ByVal ini As String, ByVal username As String, ByVal password As String)
        If Not File.Exists(ini) Then Throw New COMException("No SourceSafe database at " & ini & ".")
        _folder = Path.GetDirectoryName(Path.GetFullPath(ini))
        _username = username
    End Sub

    ''' <summary>
    ''' The file or project at spec, such as $/Demo or $/Demo/Lib/Class1.vb.
    ''' </summary>
    Public ReadOnly Property VSSItem(ByVal spec As String) As VSSItem
        Get
            Dim item As New VSSItem(Me, spec)
            If Not File.Exists(item.DataPath) AndAlso Not Directory.Exists(item.DataPath) Then
                Throw New COMException("No SourceSafe item " & spec & ".")
            End If
            Return item
        End Get
    End Property

    Friend ReadOnly Property Folder() As String
        Get
            Return _folder
        End Get
    End Property

    Friend ReadOnly Property Username() As String
        Get
            Return _username
        End Get
    End Property

    ''' <summary>
    ''' The tab-separated fields of each line of history.txt or checkouts.txt; none when it is missing.
    ''' </summary>
    Friend Function ReadRecords(ByVal name As String) As String()()
        If Not File.Exists(Path.Combine(_folder, name)) Then Return New String()() {}
        Return File.ReadAllLines(Path.Combine(_folder, name)).Select(Function(line) line.Split(ControlChars.Tab)).ToArray()
    End Function

    Friend Sub WriteRecords(ByVal name As String, ByVal records As IEnumerable(Of String()))
        File.WriteAllLines(Path.Combine(_folder, name), records.Select(Function(fields) String.Join(ControlChars.Tab, fields)))
    End Sub

    Friend Sub AddRecord(ByVal name As String, ByVal ParamArray fields As String())
        WriteRecords(name, ReadRecords(name).Concat({fields}))
    End Sub

End Class

Public Class VSSItem

    Private _database As VSSDatabaseClass
    Private _spec As String

    Friend Sub New(ByVal database As VSSDatabaseClass, ByVal spec As String)
        _database = database
        _spec = spec
    End Sub

    Friend ReadOnly Property DataPath() As String
        Get
            Return Path.Combine(_database.Folder, "data", _spec.Substring(2))
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _spec.Substring(_spec.LastIndexOf("/"c) + 1)
        End Get
    End Property

    Public ReadOnly Property Type() As VSSItemType
        Get
            If Directory.Exists(DataPath) Then Return VSSItemType.VSSITEM_PROJECT
            Return VSSItemType.VSSITEM_FILE
        End Get
    End Property

    ''' <summary>
    ''' The files and subprojects of this project, by name. Nothing is ever deleted here, so
    ''' includeDeleted adds none.
    ''' </summary>
    Public ReadOnly Property Items(ByVal includeDeleted As Boolean) As VSSItem()
        Get
            Dim entries As String() = Directory.GetFileSystemEntries(DataPath)
            Array.Sort(entries, StringComparer.Ordinal)
            Return entries.Select(Function(entry) New VSSItem(_database, _spec & "/" & Path.GetFileName(entry))).ToArray()
        End Get
    End Property

    ''' <summary>
    ''' This item's versions, newest first.
    ''' </summary>
    Public ReadOnly Property Versions(ByVal flags As Integer) As VSSVersion()
        Get
            Return _database.ReadRecords("history.txt").Where(Function(fields) fields(0) = _spec) _
             .Select(Function(fields) New VSSVersion(fields(1), fields(2))).Reverse().ToArray()
        End Get
    End Property

    Public ReadOnly Property IsCheckedOut() As VSSFileStatus
        Get
            For Each fields As String() In _database.ReadRecords("checkouts.txt")
                If fields(0) = _spec Then
                    If fields(1) = _database.Username Then Return VSSFileStatus.VSSFILE_CHECKEDOUT_ME
                    Return VSSFileStatus.VSSFILE_CHECKEDOUT
                End If
            Next
            Return VSSFileStatus.VSSFILE_NOTCHECKEDOUT
        End Get
    End Property

    ''' <summary>
    ''' Compares the local file with the latest content; throws COMException when there is no local file.
    ''' </summary>
    Public Function IsDifferent(ByVal localPath As String) As Boolean
        Dim local As Byte()
        Try
            ' Read rather than File.Exists, which Mono's path mapping passes by for relative paths.
            local = File.ReadAllBytes(localPath)
        Catch ex As IOException
            Throw New COMException("No local copy of " & _spec & " at " & localPath & ".")
        End Try
        Return Not local.SequenceEqual(File.ReadAllBytes(DataPath))
    End Function

    Public Sub [Get](ByVal localPath As String, ByVal flags As Integer)
        Directory.CreateDirectory(Path.GetDirectoryName(localPath))
        File.Copy(DataPath, localPath, True)
    End Sub

    Public Sub Checkout(ByVal comment As String, ByVal localPath As String, ByVal flags As Integer)
        If IsCheckedOut <> VSSFileStatus.VSSFILE_NOTCHECKEDOUT Then Throw New COMException(_spec & " is checked out already.")
        _database.AddRecord("checkouts.txt", _spec, _database.Username)
        [Get](localPath, flags)
    End Sub

    Public Sub Checkin(ByVal comment As String, ByVal localPath As String, ByVal flags As Integer)
        File.Copy(localPath, DataPath, True)
        _database.AddRecord("history.txt", _spec, _database.Username, comment)
        _database.WriteRecords("checkouts.txt", _database.ReadRecords("checkouts.txt").Where(Function(fields) fields(0) <> _spec))
    End Sub

    Public Sub Label(ByVal label As String, ByVal comment As String)
        _database.AddRecord("history.txt", _spec, _database.Username, "Label " & label & ": " & comment)
    End Sub

End Class

Public Class VSSVersion

    Private _username As String
    Private _comment As String

    Friend Sub New(ByVal username As String, ByVal comment As String)
        _username = username
        _comment = comment
    End Sub

    Public ReadOnly Property Username() As String
        Get
            Return _username
        End Get
    End Property

    Public ReadOnly Property Comment() As String
        Get
            Return _comment
        End Get
    End Property

End Class
